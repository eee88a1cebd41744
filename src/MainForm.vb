Imports System.IO
Imports System.Reflection

Public Class MainForm

    Public Sub New()
        MyBase.New()

        ' Used to work around form designer screwup
        Form1 = Me

        ' Required for Windows Form Designer support
        InitializeComponent()

        ' Don't show the form
        Me.Hide()

        ' Initialize the tray icon & start proxy
        InitializeNotifyIcon()
        Proxy.StartProxy()

    End Sub

    Private WithEvents Form1 As System.Windows.Forms.Form

    Private Sub InitializeNotifyIcon()

        ' Set the doodad icon
        Dim executingAssembly As Assembly = GetType(MainForm).Assembly
        Dim iconStream As Stream = executingAssembly.GetManifestResourceStream( _
            "wIntegrate_Proxy.WinSock.ico")

        If (Not iconStream Is Nothing) Then
            notifyicon.Icon = New System.Drawing.Icon(iconStream)
        End If

        ' Initialize the menu
        Dim menus(2) As MenuItem
        menus(0) = New MenuItem("Connection Properties...", _
            New System.EventHandler(AddressOf ShowProperties))
        menus(0).DefaultItem = True
        menus(1) = New MenuItem("-")
        menus(2) = New MenuItem("Exit", New System.EventHandler(AddressOf ExitSelect))

        Dim menu As ContextMenu = New ContextMenu(menus)
        notifyicon.ContextMenu = menu

    End Sub

    Public Sub ShowProperties(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim newDialog As SettingsForm = New SettingsForm()
        newDialog.ShowDialog()
    End Sub

    Public Sub ExitSelect(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Remove the icon
        notifyicon.Visible = False

        ' Stop the accepting thread and exit the form
        Proxy.StopListener()
        Application.Exit()

    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(MainForm)
    End Sub

End Class
