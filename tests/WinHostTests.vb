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

End Class
