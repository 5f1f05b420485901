Imports DiscordRPC
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports MahApps.Metro.Controls.Dialogs

''' <summary>The main window: logs in to the server at start and hosts the pages Aufträge, Spedition and FS19.</summary>
Class MainWindow
    Public Shared Instance As MainWindow
    ''' <summary>The Discord client for the rich presence; Nothing while no discord.appid is set.</summary>
    Public Shared DiscordRP As DiscordRpcClient
    Public Conn As APIConnection
    Public WhoAmI As Answer(Of WhoAmI)
    Public ReadOnly tvm As New ToastViewModel(Me)

    Public ReadOnly Property MyRights As Rights
        Get
            Return WhoAmI.Result.Rights
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        Instance = Me
        Dim appId = My.Application.Settings.GetValue(Of String)("discord.appid", "")
        If appId <> "" Then
            DiscordRP = New DiscordRpcClient(appId)
            DiscordRP.Initialize()
        End If
    End Sub

    ''' <summary>Connects and logs in with the stored API key, asking for it when none is stored or it was refused.</summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim settings = My.Application.Settings
        Do
            Dim key = settings.GetValue(Of String)("client.apikey", "")
            If key = "" Then key = Await Me.ShowInputAsync("ELROREX CyroVan", GetLocale("login.apikey"))
            If String.IsNullOrEmpty(key) Then
                Close()
                Return
            End If
            Conn = New APIConnection(key, Function() Me.ShowInputAsync("ELROREX CyroVan", GetLocale("login.otp")), settings.GetValue(Of String)("server.ip", "client.server.example"), settings.GetValue(Of Integer)("server.apiport", 45349))
            UpdateProcess(True, GetLocale("login.connecting"))
            Try
                Await Conn.ConnectAsync()
                Dim answer = Await Conn.Login()
                settings.SetValue(Of String)("client.apikey", If(answer = LoginKeyAnswer.Successful, key, ""))
                My.Application.SaveSettings()
                If answer = LoginKeyAnswer.Successful Then Exit Do
                tvm.ShowError(GetLocale("login.failed", answer))
                Await Conn.ExitConnectionAsync()
            Catch ex As Exception
                UpdateProcess(False, "")
                tvm.ShowError(GetLocale("login.noserver", ex.Message))
                Return
            End Try
        Loop
        WhoAmI = Await Conn.GetWhoAmI()
        UpdateProcess(False, "")
        TI_auftrage.Content = New Pages.Auftrage(Me)
        TI_spedition.Content = New Pages.Spedition(Me)
        TI_fs19.Content = New Pages.FS19(Me)
        TC_pages.IsEnabled = True
        Await CType(TI_auftrage.Content, IPage).LoadData()
    End Sub

    Private Async Sub TC_pages_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TC_pages.SelectionChanged
        Dim page = TryCast(CType(TC_pages.SelectedItem, TabItem).Content, IPage)
        If e.OriginalSource Is TC_pages AndAlso page IsNot Nothing Then Await page.LoadData()
    End Sub

    ''' <summary>Shows or hides the progress bar in the status bar, with its text.</summary>
    Public Sub UpdateProcess(active As Boolean, text As String)
        PB_process.Visibility = If(active, Visibility.Visible, Visibility.Collapsed)
        TB_process.Text = text
    End Sub
End Class

''' <summary>Shows short error and success messages at the top of the main window.</summary>
Public Class ToastViewModel
    Private ReadOnly window As MainWindow

    Public Sub New(window As MainWindow)
        Me.window = window
    End Sub

    Public Sub ShowError(message As String, Optional options As Object = Nothing)
        Funktionen.AddMsgBox(window, message, Colors.Firebrick, Nothing, MsgBoxStyle.OkOnly, 8, False)
    End Sub

    Public Sub ShowSuccess(message As String, Optional options As Object = Nothing)
        Funktionen.AddMsgBox(window, message, Colors.ForestGreen, Nothing, MsgBoxStyle.OkOnly, 5, False)
    End Sub
End Class
