Imports System.Reflection
Imports System.Windows.Forms
Imports DormeZo.Samples.WinHost

Public Class WinHostTests

    ''' <summary>
    ''' Asserts the tray's text and the enabled Start and Stop items.
    ''' </summary>
    Private Shared Sub AssertTray(ByVal tray As NotifyIcon, ByVal text As String, ByVal running As Boolean)
        ' Menu item 0 is Start and item 1 is Stop; exactly one of them is enabled, matching the
        ' state.
        Assert.Equal(text, tray.Text)
        Assert.Equal({Not running, running}, {tray.ContextMenu.MenuItems(0).Enabled, tray.ContextMenu.MenuItems(1).Enabled})
    End Sub

    ''' <summary>
    ''' Asserts the tray as AssertTray does, and the service's answer.
    ''' </summary>
    Private Shared Sub AssertState(ByVal tray As NotifyIcon, ByVal text As String, ByVal running As Boolean)
        AssertTray(tray, text, running)
        ' A running service answers 200. A stopped one refuses the connection, for which StatusOf
        ' gives Nothing.
        Assert.Equal(If(running, HttpStatusCode.OK, CType(Nothing, HttpStatusCode?)), StatusOf("comics"))
    End Sub

    <Fact>
    Public Sub StartsRunningAndTheTrayMenuStopsStartsAndExits()
        ' Reading Root creates the comics folder before the service reads its configuration.
        Dim comics As String = ComicsFolder.Root
        Dim form As New MainForm()
        ' The tray icon is in a private field, so it is read through reflection.
        Dim tray As NotifyIcon = CType(GetType(MainForm).GetField("serviceTrayIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), NotifyIcon)
        Dim menu As Menu.MenuItemCollection = tray.ContextMenu.MenuItems

        ' Showing the form starts the service at once.
        form.Show()
        AssertState(tray, "Service is running", True)

        menu(1).PerformClick()
        AssertState(tray, "Service is stopped", False)

        menu(0).PerformClick()
        AssertState(tray, "Service is running", True)

        ' Item 3 exits; the form is disposed, and the service no longer accepts connections.
        menu(3).PerformClick()
        Assert.True(form.IsDisposed)
        Assert.Null(StatusOf("comics"))
    End Sub

    ''' <summary>
    ''' Runs action, closing each message box that it shows; returns how many it showed.
    ''' </summary>
    Private Shared Function MessageBoxesShownBy(ByVal action As Action) As Integer
        Dim shown As Integer = 0
        ' A Windows Forms timer ticks on this thread, so ticks arrive only while messages are
        ' pumped, as during a modal dialog shown by action.
        Using timer As New Timer() With {.Interval = 100, .Enabled = True}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                           shown += 1
                                           box.Close()
                                       Next
                                   End Sub
            action()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub AnOpenThatFailsIsReportedAndStartCanBeTriedAgain()
        Dim comics As String = ComicsFolder.Root
        ' Holding the service's port makes every open of the host fail until the listener stops.
        Dim portInUse As New Sockets.TcpListener(IPAddress.Any, New Uri(BaseUrl).Port)
        portInUse.Start()
        Dim form As New MainForm()
        Dim tray As NotifyIcon = CType(GetType(MainForm).GetField("serviceTrayIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), NotifyIcon)
        Dim menu As Menu.MenuItemCollection = tray.ContextMenu.MenuItems

        ' The failed open at Show is reported in exactly one message box, and the tray shows
        ' stopped.
        Assert.Equal(1, MessageBoxesShownBy(Sub() form.Show()))
        AssertTray(tray, "Service is stopped", False)

        ' Start while the port is still held reports again and leaves Start enabled.
        Assert.Equal(1, MessageBoxesShownBy(Sub() menu(0).PerformClick()))
        AssertTray(tray, "Service is stopped", False)

        portInUse.Stop()
        ' With the port freed, the same Start item now opens the service.
        menu(0).PerformClick()
        AssertState(tray, "Service is running", True)

        menu(3).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

End Class
