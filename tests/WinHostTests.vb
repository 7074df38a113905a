Imports System.Reflection
Imports System.Windows.Forms
Imports DormeZo.Samples.WinHost

Public Class WinHostTests

    ''' <summary>
    ''' Asserts the tray's text, the enabled Start and Stop items, and the service's answer.
    ''' </summary>
    Private Shared Sub AssertState(ByVal tray As NotifyIcon, ByVal text As String, ByVal running As Boolean)
        Assert.Equal(text, tray.Text)
        Assert.Equal({Not running, running}, {tray.ContextMenu.MenuItems(0).Enabled, tray.ContextMenu.MenuItems(1).Enabled})
        Assert.Equal(If(running, HttpStatusCode.OK, CType(Nothing, HttpStatusCode?)), StatusOf("comics"))
    End Sub

    <Fact>
    Public Sub StartsRunningAndTheTrayMenuStopsStartsAndExits()
        Dim comics As String = ComicsFolder.Root
        Dim form As New MainForm()
        Dim tray As NotifyIcon = CType(GetType(MainForm).GetField("serviceTrayIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), NotifyIcon)
        Dim menu As Menu.MenuItemCollection = tray.ContextMenu.MenuItems

        form.Show()
        AssertState(tray, "Service is running", True)

        menu(1).PerformClick()
        AssertState(tray, "Service is stopped", False)

        menu(0).PerformClick()
        AssertState(tray, "Service is running", True)

        menu(3).PerformClick()
        Assert.True(form.IsDisposed)
        Assert.Null(StatusOf("comics"))
    End Sub

    ''' <summary>
    ''' Runs action, closing each message box that it shows; returns how many it showed.
    ''' </summary>
    Private Shared Function MessageBoxesShownBy(ByVal action As Action) As Integer
        Dim shown As Integer = 0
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
        Dim portInUse As New Sockets.TcpListener(IPAddress.Any, New Uri(BaseUrl).Port)
        portInUse.Start()
        Dim form As New MainForm()
        Dim tray As NotifyIcon = CType(GetType(MainForm).GetField("serviceTrayIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), NotifyIcon)
        Dim menu As Menu.MenuItemCollection = tray.ContextMenu.MenuItems

        Assert.Equal(1, MessageBoxesShownBy(Sub() form.Show()))
        Assert.Equal({"Service is stopped", "True", "False"}, {tray.Text, menu(0).Enabled.ToString(), menu(1).Enabled.ToString()})

        Assert.Equal(1, MessageBoxesShownBy(Sub() menu(0).PerformClick()))
        Assert.Equal({"Service is stopped", "True", "False"}, {tray.Text, menu(0).Enabled.ToString(), menu(1).Enabled.ToString()})

        portInUse.Stop()
        menu(0).PerformClick()
        AssertState(tray, "Service is running", True)

        menu(3).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

End Class
