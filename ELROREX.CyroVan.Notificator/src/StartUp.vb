' Runs a tray-resident notifier. Main works out install paths and a start type, may hand off to a
' freshly downloaded launcher, loads settings from JSON, creates the tray icon, and then either
' asks for an API key or connects before entering the message loop. ConnecttoServer and SetAPIKey
' call each other: an empty key after input ends the process, and a "key currently active" login
' answer asks for the key again. Server events on conn become balloon tips and, when a g15 object
' exists, draws on it. cim and actTask are filled by ShowUserData and then updated by later convoy
' and task events.
Imports ELROREX.CyroVan.API.Objects.Live
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication
Imports ELROREX.CyroVan.API.ServerCommunication.Helper
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports ELROREX.CyroVan.API.Objects.ChatSystem
Imports System.IO
Imports System.Windows.Forms

Module StartUp
    ''' <summary>
    ''' Created in Main only when a process named "LCore" is running at startup; every use except
    ''' Thread_time checks it for Nothing, and that thread is only started once it exists.
    ''' </summary>
    WithEvents g15 As G15
    ''' <summary>
    ''' Holds the last full convoy info; partial updates are merged into it, and they are ignored
    ''' while it is still Nothing.
    ''' </summary>
    Private cim As DriverInfo
    WithEvents conn As APIConnection
    Private actTask As ActiveUserTasks
    Private whoami As Answer(Of WhoAmI)
    Private ni As NotifyIcon
    Public SettingsPath As String
    Public FilePath As String
    Public ExecutionPath As String
    Public StartType As StartTypeEnum
    ''' <summary>
    ''' Main appends "Alpha/" or "Client/" once, depending on StartType, and Conn_KickedFromServer
    ''' reuses the result; in a debug start the base is left as is.
    ''' </summary>
    Public UpdateURL As String = "https://updates.example/Updates/CyroVan/"
    ''' <summary>
    ''' Starts as an empty JSON object, so every GetValue falls back to its default if LoadSettings
    ''' cannot read the file.
    ''' </summary>
    Public Settings As New API.Helpers.JSONKeyValue("{}")


    Private timethread As New Threading.Thread(AddressOf Thread_time)

    ''' <summary>
    ''' Rewrites the g15 clock text once a second and never returns.
    ''' </summary>
    Private Sub Thread_time()
        While True
            If g15.marq_time IsNot Nothing Then g15.marq_time.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    ''' <summary>
    ''' Rebuilds the tray icon from scratch; the old icon is hidden and disposed first so that two
    ''' icons never show at once. changeNotificationSettings calls this again so the check mark
    ''' reflects the new value.
    ''' </summary>
    Public Sub CreateNI()
        If ni IsNot Nothing Then
            ni.Visible = False
            ni.Dispose()
        End If
        ni = New NotifyIcon() With {
            .Icon = My.Resources.CyroVan_Trans,
            .Text = "CyroVan Notificator"
        }

        Dim menu As New ContextMenu
        ' The check mark mirrors the stored setting, which defaults to on when the key is absent.
        Dim mi As New MenuItem("Windows-Benachrichtigungen", AddressOf changeNotificationSettings) With {
            .Checked = Settings.GetValue(Of Boolean)("notificator.windows", True)
        }
        ni.ContextMenu = menu
        menu.MenuItems.Add(mi)
        menu.MenuItems.Add(New MenuItem("CyroVan starten", AddressOf openCyroVan))
        ' Lambdas wrap these calls because ConnecttoServer, SetAPIKey and Close do not take the
        ' sender and e arguments of a menu handler.
        menu.MenuItems.Add(New MenuItem("Verbindung wiederherstellen", Sub() ConnecttoServer()))
        menu.MenuItems.Add(New MenuItem("API-Key festlegen", Sub() SetAPIKey))
        menu.MenuItems.Add(New MenuItem("Notificator beenden", Sub() Close()))

        AddHandler ni.DoubleClick, AddressOf openCyroVan
        AddHandler ni.BalloonTipClicked, AddressOf openCyroVan
        ni.Visible = True
    End Sub

    Private Sub changeNotificationSettings(sender As Object, e As EventArgs)
        ' Reads with a default of True, so the first click with fresh settings stores False.
        Settings.SetValue("notificator.windows", Not Settings.GetValue(Of Boolean)("notificator.windows", True))
        SaveSettings()
        CreateNI()
    End Sub

    Private Sub openCyroVan(sender As Object, e As EventArgs)
        ' The loop returns on its first pass, so only the first matching process is activated; a
        ' new one is started only when none is running.
        Dim proc() As Process = Process.GetProcessesByName("ELROREX CyroVan")
        For i As Integer = 0 To proc.Length - 1
            AppActivate(proc(i).Id)
            Return
        Next
        ' Removing "\Notificator" turns a base folder like "C:\Apps\X\Notificator\" into
        ' "C:\Apps\X\", where the main executable is expected.
        Process.Start(IO.Path.Combine(ExecutionPath.Replace("\Notificator", ""), "ELROREX CyroVan.exe"))
    End Sub

    Public Sub openNotification(title As String, text As String)
        ' The balloon depends on the setting, but the g15 message box is drawn regardless of it.
        If Settings.GetValue(Of Boolean)("notificator.windows", True) Then ni.ShowBalloonTip(5000, title, text, ToolTipIcon.Info)
        If g15 IsNot Nothing Then g15.DrawMsgBox(title, text)
    End Sub

    ''' <summary>
    ''' Waits synchronously for the connection to close and ignores any failure, including conn
    ''' still being Nothing. End then terminates the process, so the Task is never returned.
    ''' </summary>
    Private Function Close() As Threading.Tasks.Task
        ni.Visible = False
        Try
            conn.ExitConnectionAsync().Wait()
        Catch : End Try
        End
    End Function

    Sub Main()
        Try
            SettingsPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan")
            FilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CyroVan")
            ExecutionPath = AppDomain.CurrentDomain.BaseDirectory
            ' When run from a "steamapps" folder, FilePath becomes the execution folder with
            ' "Notificator" removed instead of the local app data folder.
            If ExecutionPath.Contains("steamapps") Then FilePath = ExecutionPath.Replace("Notificator", "")

            ' Order decides ties: a debug build ignores alpha.ini, and alpha.ini wins over a
            ' "steamapps" path.
            If ExecutionPath.Contains("Debug\") Then
                StartType = StartTypeEnum.Debug
            ElseIf File.Exists(Path.Combine(FilePath, "alpha.ini")) Then
                StartType = StartTypeEnum.Alpha
            ElseIf ExecutionPath.Contains("steamapps") Then
                StartType = StartTypeEnum.Steam
            Else
                StartType = StartTypeEnum.Normal
            End If
        Catch ex As Exception
        End Try

        'Update
        Try
            ' A debug start skips the update check entirely.
            If StartType <> StartTypeEnum.Debug Then
                If StartType = StartTypeEnum.Alpha Then
                    UpdateURL = UpdateURL & "Alpha/"
                ElseIf StartType = StartTypeEnum.Normal OrElse StartType = StartTypeEnum.Steam Then
                    UpdateURL = UpdateURL & "Client/"
                End If
                ' On an update, any old Launcher.exe is deleted, the new one is downloaded, and it
                ' is started with the channel URL as its argument. End then stops this process at
                ' once.
                If Checking.UpdateAvailable(FilePath, UpdateURL) Then
                    If IO.File.Exists(IO.Path.Combine(FilePath, "Launcher.exe")) Then IO.File.Delete(IO.Path.Combine(FilePath, "Launcher.exe"))
                    My.Computer.Network.DownloadFile(UpdateURL & "Launcher.exe", IO.Path.Combine(FilePath, "Launcher.exe"))
                    Process.Start(IO.Path.Combine(FilePath, "Launcher.exe"), UpdateURL)
                    End
                End If
            End If
        Catch we As Net.WebException
            ' WebException is caught before the general Exception clause, which would otherwise
            ' take it.
            MsgBox("Fehler beim Überprüfen auf Updates. Ist eine Internetverbindung vorhanden?" & vbNewLine & we.Message & vbNewLine & we.StackTrace)
        Catch ex As Exception
            MsgBox("Fehler beim Überprüfen auf Updates. Sind möglicherweise Admin-Rechte erforderlich?" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
        End Try

        ' Runs after the update check; if reading fails, Settings stays the empty object.
        LoadSettings()

        If Process.GetProcessesByName("LCore").Count > 0 Then
            g15 = New G15("ELROREX CyroVan Notificator", StartType <> StartTypeEnum.Debug)
            timethread.Start()
        End If

        ' The tray icon must exist before connecting, because openNotification uses ni without a
        ' Nothing check.
        CreateNI()

        If Settings.GetValue(Of String)("notificator.apikey", "") = "" Then
            SetAPIKey()
        Else
            ConnecttoServer()
        End If

        ' Runs a message loop with no form, keeping the tray icon alive; the process only leaves
        ' through the End statements.
        Application.Run()
    End Sub

    ''' <summary>
    ''' Replaces cim wholesale rather than merging.
    ''' </summary>
    Private Sub Conn_ConvoyInfoChanged(changed As ConvoyInfo) Handles conn.OwnConvoyInfoChanged
        cim = New DriverInfo(changed)
    End Sub

    Private Sub Conn_ConvoyInfoUpdated(changed As List(Of ConvoyInfoPart)) Handles conn.OwnConvoyInfoUpdated
        If cim Is Nothing Then Return ' the full info that ShowUserData fetches is still to come
        ' Freight damage is rounded to one decimal before and after the merge. A message is drawn
        ' only if the two differ by more than 0.1; for example, 12.3 to 12.6 triggers it. Because
        ' of Math.Abs, a drop triggers it too.
        Dim fd As Double = Math.Round(cim.SCS_DamageFreight, 1)
        cim.RefreshData(changed)
        ' With no job, the task area is drawn with a Nothing task instead of live data.
        If cim.State <> ConvoyInfoDriveState.KeinAuftrag Then
            If Math.Abs(fd - Math.Round(cim.SCS_DamageFreight, 1)) > 0.1 And g15 IsNot Nothing Then
                g15.DrawMsgBox("Anhängerschaden!", "Erhöhung des Anhängerschadens auf " & cim.SCS_DamageFreight)
            End If
            If g15 IsNot Nothing Then g15.DrawLiveData(cim)
        Else
            If g15 IsNot Nothing Then g15.DrawTask(Nothing, cim)
        End If
    End Sub

    Private Sub Conn_FerryUsed(from As String, too As String, value As Integer, currency As String, company As String) Handles conn.FerryUsed
        openNotification(from & " -> " & too, "Fähre benutzt. - " & value & " " & currency & " - " & company)
    End Sub

    Private Sub Conn_NewDeduct(task As Task) Handles conn.NewDeduct
        openNotification("Neue Abrechnung (" & task.VisibleID & ")",
                         task.Freightweight & " kg " & task.Freight.Name & " von " & task.StartCity.Name & " nach " & task.DestCity.Name & ", gefahren von " & task.User.FormatName)
    End Sub

    Private Sub Conn_NewPM(chat As Chat, msg As ChatMessage) Handles conn.NewChatMessage
        openNotification("Neue Nachricht in " & chat.Subject, msg.Sender.FormatName & ": " & msg.Message)
    End Sub

    Private Sub Conn_OwnTourDeducted(usr As User, task As Task) Handles conn.OwnTourDeducted
        openNotification("Tour abgerechnet",
                         task.Freightweight & " kg " & task.Freight.Name & " von " & task.StartCity.Name & " nach " & task.DestCity.Name)
    End Sub

    Private Sub Conn_connectionStatusChanged(newState As ConnectionState) Handles conn.ConnectionStatusChanged
        ' Only lost and reconnecting states are drawn; any other state is ignored here.
        Select Case newState
            Case ConnectionState.ConnectionLost
                If g15 IsNot Nothing Then g15.DrawCyroVan("Verbindung unterbrochen.")
            Case ConnectionState.Reconnecting
                If g15 IsNot Nothing Then g15.DrawCyroVan("Verbindung wird wiederhergestellt...")
        End Select
    End Sub

    ''' <summary>
    ''' Creates the folder if needed and overwrites Settings.json (append is False). Write errors
    ''' are swallowed, so a change may then live only in memory.
    ''' </summary>
    Public Sub SaveSettings()
        If Not My.Computer.FileSystem.DirectoryExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan")) Then
            My.Computer.FileSystem.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan"))
        End If
        Try
            My.Computer.FileSystem.WriteAllText(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan", "Settings.json"), Settings.ToJson, False)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' A missing or unreadable file leaves Settings unchanged.
    ''' </summary>
    Public Sub LoadSettings()
        Try
            Settings = New API.Helpers.JSONKeyValue(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan", "Settings.json")))
        Catch : End Try
    End Sub

    Private Sub Conn_KickedFromServer(reason As String) Handles conn.KickedFromServer
        openNotification("Vom Server gekickt", reason)
        ' Repeats Main's update hand-off, with the debug test based on the folder name rather than
        ' StartType.
        If Not AppDomain.CurrentDomain.BaseDirectory.Contains("Debug") AndAlso Checking.UpdateAvailable(FilePath, UpdateURL) Then
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(FilePath, "Launcher.exe")) Then My.Computer.FileSystem.DeleteFile(IO.Path.Combine(FilePath, "Launcher.exe"))
            My.Computer.Network.DownloadFile(UpdateURL & "Launcher.exe", IO.Path.Combine(FilePath, "Launcher.exe"))
            Process.Start(IO.Path.Combine(FilePath, "Launcher.exe"), UpdateURL)
            End
        End If
    End Sub

    ''' <summary>
    ''' Also runs on g15.Configure. The input box is prefilled with the current key; Cancel returns
    ''' an empty string, which is saved and then ends the process through Close.
    ''' </summary>
    Private Async Sub SetAPIKey() Handles g15.Configure
        If g15 IsNot Nothing Then g15.DrawCyroVan("Konfiguration ...")
        Settings.SetValue(Of String)("notificator.apikey", InputBox("Bitte geben Sie den API-Key ein.", "ELROREX CyroVan Notificator", Settings.GetValue(Of String)("notificator.apikey", "")))
        SaveSettings()
        If Settings.GetValue(Of String)("notificator.apikey", "") = "" Then
            Await Close()
        Else
            ConnecttoServer()
        End If

    End Sub

    Public Async Sub ConnecttoServer()
        If g15 IsNot Nothing Then g15.DrawCyroVan("Erstelle Verbindung ...")
        ' The previous connection is closed first, so reconnecting never leaves two connections
        ' open.
        If conn IsNot Nothing Then Await conn.ExitConnectionAsync()
        ' The callback prompts for a one-time password when the connection asks for one; host and
        ' port come from settings, with defaults.
        conn = New APIConnection(Settings.GetValue(Of String)("notificator.apikey", ""), Function() Threading.Tasks.Task.FromResult(InputBox("Bitte gebe dein OneTimePassword ein.")), Settings.GetValue(Of String)("server.ip", "client.server.example"), Settings.GetValue(Of Integer)("server.apiport", 45349))
        If g15 IsNot Nothing Then g15.DrawCyroVan("Verbinde zum Server ...")
        Await conn.ConnectAsync
        If g15 IsNot Nothing Then g15.DrawCyroVan("Melde an ...")
        ' Answers other than the two handled below leave g15 showing "Melde an ...".
        Dim r = Await conn.Login
        If r = LoginKeyAnswer.KeyIsCurrentlyActive Then
            SetAPIKey()
        ElseIf r = LoginKeyAnswer.Successful Then
            ShowUserData()
        End If
    End Sub
    ''' <summary>
    ''' The three requests run one after another. Setting cim here is what lets
    ''' Conn_ConvoyInfoUpdated start applying partial updates.
    ''' </summary>
    Public Async Sub ShowUserData()
        If g15 IsNot Nothing Then g15.DrawCyroVan("Rufe Daten ab ...")
        actTask = (Await conn.GetActiveUserTasks).Result
        whoami = Await conn.GetWhoAmI
        cim = New DriverInfo((Await conn.GetFullConvInfo).Result)
        If g15 IsNot Nothing Then
            g15.Clear()
            g15.DrawUserNameAndTime(whoami.Result)
            g15.DrawLiveData(cim)
            If actTask.ActTask IsNot Nothing Then g15.DrawTask(actTask, cim) Else g15.UnshowCollection(g15.coll_task)
        End If
    End Sub

    ''' <summary>
    ''' The task argument is ignored: the active tasks are fetched again. cim may still be Nothing
    ''' if this runs before ShowUserData finishes.
    ''' </summary>
    Private Async Sub Conn_TaskChanged(task As Task) Handles conn.TaskChanged
        actTask = (Await conn.GetActiveUserTasks).Result
        If g15 IsNot Nothing Then
            If actTask.ActTask IsNot Nothing Then g15.DrawTask(actTask, cim) Else g15.UnshowCollection(g15.coll_task)
        End If
    End Sub


    ''' <summary>
    ''' Set once in Main: Alpha selects "Alpha/", Normal and Steam select "Client/", and Debug skips
    ''' updates.
    ''' </summary>
    Public Enum StartTypeEnum
        Normal = 0
        Alpha = 1
        Debug = 2
        Steam = 3
    End Enum
End Module
