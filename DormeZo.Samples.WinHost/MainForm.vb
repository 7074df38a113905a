Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Collections.Generic

Public Partial Class MainForm
    ''' <summary>
    ''' The host's state handlers write to startMenu and stopMenu, so the host must not open before
    ''' InitializeContextMenu has run; opening waits for Load.
    ''' </summary>
    Public Sub New()
        ' Initialize the windows form component(s)
        InitializeComponent()

        ' Initialize the WCF ServiceHost
        InitializeServiceHost()

        ' Initialize the tray icon Context Menu
        InitializeContextMenu()
    End Sub

    ''' <summary>
    ''' Closing the host raises Closed, which updates the menu and tray icon before the form closes.
    ''' A faulted host cannot be closed, only aborted.
    ''' </summary>
    Private Sub exitMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Close the host if it isn't closed already...
        If host.State = System.ServiceModel.CommunicationState.Faulted Then
            host.Abort()
        ElseIf host.State <> System.ServiceModel.CommunicationState.Closed Then
            host.Close()
        End If

        ' Close the form...
        Me.Close()
    End Sub

    Private Sub InitializeContextMenu()
        ' Create the start, stop and exit menu-items
        Dim exitItem As MenuItem
        Dim itemList As List(Of MenuItem) = New List(Of MenuItem)
        Me.startMenu = New MenuItem("Start service")
        AddHandler Me.startMenu.Click, New System.EventHandler(AddressOf Me.startMenu_Click)
        Me.stopMenu = New MenuItem("Stop service")
        AddHandler Me.stopMenu.Click, New System.EventHandler(AddressOf Me.stopMenu_Click)
        ' The ampersand makes X the access key.
        exitItem = New MenuItem("E&xit")
        AddHandler exitItem.Click, New System.EventHandler(AddressOf Me.exitMenu_Click)

        'Create a list of menu items for the tray icon.
        'Add the start, stop and exit menu items to the list...
        itemList.Add(startMenu)
        itemList.Add(stopMenu)
        ' A caption of "-" is drawn as a separator line.
        itemList.Add(New MenuItem("-"))
        itemList.Add(exitItem)

        'Convert the list to an array and create a ContextMenu
        Me.serviceTrayIcon.ContextMenu = New ContextMenu(itemList.ToArray)
    End Sub

    ''' <summary>
    ''' Handlers are attached before any Open call so that the Opening event is not missed.
    ''' </summary>
    Private Sub InitializeServiceHost()
        ' Create a web service host to host the comic service
        Me.host = New ServiceHost(GetType(Samples.ComicSyndication.ComicService))

        ' Hook up handlers to react to the state of the comic provider
        AddHandler Me.host.Opened, New System.EventHandler(AddressOf Me.OnServiceHostOpened)
        AddHandler Me.host.Opening, New System.EventHandler(AddressOf Me.OnServiceHostOpening)
        AddHandler Me.host.Closed, New System.EventHandler(AddressOf Me.OnServiceHostClosed)
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Open the WCF host
            Me.host.Open()
        Catch ex As Exception
            ' A host that failed to open is aborted, which raises Closed and enables Start again
            Me.host.Abort()

            ' Operator notification
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub OnServiceHostClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Update context menu
        Me.startMenu.Enabled = True
        Me.stopMenu.Enabled = False

        ' Notify operator
        Me.serviceTrayIcon.Text = "Service is stopped"
        Me.serviceTrayIcon.ShowBalloonTip(3, "WinHost", Me.serviceTrayIcon.Text, ToolTipIcon.Info)

        ' Update tray icon
        Me.serviceTrayIcon.Icon = My.Resources.servicestopped
    End Sub

    Private Sub OnServiceHostOpened(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Update context menu
        Me.startMenu.Enabled = False
        Me.stopMenu.Enabled = True

        ' Notify operator
        Me.serviceTrayIcon.Text = "Service is running"
        Me.serviceTrayIcon.ShowBalloonTip(3, "WinHost", Me.serviceTrayIcon.Text, ToolTipIcon.Info)

        ' Update tray icon
        Me.serviceTrayIcon.Icon = My.Resources.servicerunning
    End Sub

    Private Sub OnServiceHostOpening(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Update context menu
        Me.startMenu.Enabled = False
        ' Both items stay disabled while opening, so neither a start nor a stop can begin
        ' mid-transition.
        Me.stopMenu.Enabled = False

        ' Notify operator
        Me.serviceTrayIcon.Text = "Service is opening"
        Me.serviceTrayIcon.ShowBalloonTip(3, "WinHost", Me.serviceTrayIcon.Text, ToolTipIcon.Info)

        ' Update tray icon
        Me.serviceTrayIcon.Icon = My.Resources.serviceunknown
    End Sub

    ''' <summary>
    ''' A closed ServiceHost cannot be reopened, so each start builds a new host, with fresh state
    ''' handlers, before opening it.
    ''' </summary>
    Private Sub startMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Re-initialize the service host
            InitializeServiceHost()

            ' Open the host
            Me.host.Open()
        Catch ex As Exception
            ' A host that failed to open is aborted, which raises Closed and enables Start again
            Me.host.Abort()

            ' Operator notification
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub stopMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Me.host.Close()
        Catch ex As Exception
            ' Operator notification
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaced on every start. It is Nothing only until InitializeServiceHost first runs.
    ''' </summary>
    Private host As ServiceHost = Nothing
    Private startMenu As MenuItem
    Private stopMenu As MenuItem
End Class
