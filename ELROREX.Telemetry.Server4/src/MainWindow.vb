' Runs the tray-resident main window of a telemetry server. On load it starts a Server, lists the
' machine's IPv4 addresses with the server port, and starts a timer that keeps refreshing three
' status boxes. Each refresh reads a registry value, running process names, a plugin file hash and
' the Server's connection flags. Closing the window only hides it, while the close button stops
' the Server and ends the process. The install and uninstall buttons relaunch this executable
' elevated with a command-line switch and end the current instance.
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation

Public Class MainWindow
    ''' <summary>
    ''' The logger
    ''' </summary>
    Shared ReadOnly Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Set in MainWindow_Load; if the Server constructor throws, it stays Nothing, which
    ''' CMD_close_Click guards against with ?.
    ''' </summary>
    Private Server As Server

    ''' <summary>
    ''' Form Load
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles Me.Load


        ' Checked before any other setup; End terminates the application at once, so nothing below
        ' runs on another platform.
        If Not RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
            Log.Error("Only runs on Windows")
            MsgBox("Dieses Programm läuft nur unter Windows", MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
            End
        End If
        If Not My.Application.Initialized Then My.Application.Initialize()
        Me.Icon = My.Resources.Telemetry_neu
        Me.NI_telemetry.Icon = My.Resources.Telemetry_neu
        Log.Info("Starting Server")
        ' An HttpListenerException means the listener could not be started, so the user is told to
        ' reinstall. Any other exception is only logged, and loading continues without a running
        ' server.
        Try
            Server = New Server
            Server.Start()
        Catch ex As HttpListenerException
            Log.Warn("Not enough Rights to start the Telemetry Server!")
            MsgBox(My.Resources.Server_Error_Reinstall, MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
        Catch ex As Exception
            Log.Error(ex, "Error starting Server!")
        End Try

        Log.Info("Starting Timer")
        TIM_refresh.Start()

        Log.Info("Reading IPs")
        ' Keyed by address text, so an address reported by several interfaces is listed once, with
        ' the first interface name as its tooltip.
        Dim dict As New Dictionary(Of String, String)
        For Each ni In NetworkInterface.GetAllNetworkInterfaces
            If ni.OperationalStatus = OperationalStatus.Up Then
                Dim ipProps = ni.GetIPProperties()
                For Each uni In ipProps.UnicastAddresses
                    ' Only IPv4 addresses are collected; IPv6 unicast addresses are skipped.
                    If uni.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not dict.ContainsKey(uni.Address.ToString) Then
                        dict.Add(uni.Address.ToString, ni.Name)
                    End If
                Next
            End If
        Next


        For Each entry In dict
            Dim IP$ = ""
            For Each parts In entry.Key.Split("."c)
                IP = IP & If(IP = "", "", ".") & If(parts.Length = 1, " " & parts & " ", If(parts.Length = 2, " " & parts, parts))
            Next
            LV_IPs.Items.Add(New ListViewItem With {.Text = IP & ":" & Server.Port, .ToolTipText = entry.Value})
        Next

        ' SetStyle applies only to the form itself, so the three group boxes get double buffering
        ' separately through enableDoubleBuff.
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        enableDoubleBuff(GB_SCS)
        enableDoubleBuff(GB_OMSI)
        enableDoubleBuff(GB_MSFS)

        Log.Info("Showing Icon")
        NI_telemetry.Visible = True
        Log.Info("Updating State")
        ' Runs the checks once right away so the boxes show a real state before the first timer
        ' tick.
        checkState()
    End Sub

    ''' <summary>
    ''' Each check catches its own exceptions, so a failure in one box still lets the other two
    ''' update.
    ''' </summary>
    Private Sub checkState()
        CheckSCSState()
        CheckOMSIState()
        CheckMSFSState()
    End Sub

    Private Sub CheckSCSState()
        Try
            Dim installed As Boolean
            ' OpenSubKey returns Nothing when the key is missing, so the null-conditional call
            ' below yields Nothing, and If(..., False) turns that into not installed.
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\SCS Software\Euro Truck Simulator 2\Plugins")
                installed = If(key?.GetValueNames.Contains("ELROREXTelemetry"), False)
            End Using
            ' Outcomes in order: plugin value missing, first game process running, second game
            ' process running, or neither running. Each property is assigned only when it differs,
            ' so repeated ticks leave unchanged properties alone.
            If Not installed Then
                If GB_SCS.ForeColor <> Color.DarkRed Then GB_SCS.ForeColor = Color.DarkRed
                If GB_SCS.Text <> "SCS (ETS2/ATS)" Then GB_SCS.Text = "SCS (ETS2/ATS)"
                If LBL_scs_status.Text <> My.Resources.State_NotInstalled Then LBL_scs_status.Text = My.Resources.State_NotInstalled
            ElseIf Process.GetProcessesByName("eurotrucks2").Count > 0 Then
                If GB_SCS.Text <> "SCS (ETS2)" Then GB_SCS.Text = "SCS (ETS2)"
                If Server.ConnectedETS Then
                    If LBL_scs_status.Text <> My.Resources.State_Connected Then LBL_scs_status.Text = My.Resources.State_Connected
                    If GB_SCS.ForeColor <> Color.Lime Then GB_SCS.ForeColor = Color.Lime
                Else
                    If LBL_scs_status.Text <> My.Resources.State_Connected_NoGame Then LBL_scs_status.Text = My.Resources.State_Connected_NoGame
                    If GB_SCS.ForeColor <> Color.DarkOrange Then GB_SCS.ForeColor = Color.DarkOrange
                End If
            ElseIf Process.GetProcessesByName("amtrucks").Count > 0 Then
                If GB_SCS.Text <> "SCS (ATS)" Then GB_SCS.Text = "SCS (ATS)"

                If Server.ConnectedETS Then
                    If LBL_scs_status.Text <> My.Resources.State_Connected Then LBL_scs_status.Text = My.Resources.State_Connected
                    If GB_SCS.ForeColor <> Color.Lime Then GB_SCS.ForeColor = Color.Lime
                Else
                    If LBL_scs_status.Text <> My.Resources.State_Connected_NoGame Then LBL_scs_status.Text = My.Resources.State_Connected_NoGame
                    If GB_SCS.ForeColor <> Color.DarkOrange Then GB_SCS.ForeColor = Color.DarkOrange
                End If
            Else
                If GB_SCS.ForeColor <> Color.Red Then GB_SCS.ForeColor = Color.Red
                If GB_SCS.Text <> "SCS (ETS2/ATS)" Then GB_SCS.Text = "SCS (ETS2/ATS)"
                If LBL_scs_status.Text <> My.Resources.State_NoGame Then LBL_scs_status.Text = My.Resources.State_NoGame
            End If
        Catch ex As Exception
            Log.Error(ex, "Error updating SCS State!")
            LBL_scs_status.Text = My.Resources.State_Error
            GB_SCS.ForeColor = Color.DarkRed
        End Try
    End Sub

    ''' <summary>
    ''' Tri-state flag: Nothing means not yet checked. Once a hash comparison has run it keeps its
    ''' result, so the file check and the outdated message box happen only once per run.
    ''' </summary>
    Dim OMSIPluginVersionUpToDate As Boolean? = Nothing
    Private Sub CheckOMSIState()
        Try
            If OMSIPluginVersionUpToDate Is Nothing Then
                Log.Info("Checking OMSI-Plugin-Version ...")
                ' With no recorded plugin path, the flag stays Nothing, so this branch is entered
                ' and logged again on every tick.
                If My.Settings.LastOMSIPath = "" Then
                    Log.Info("OMSI-Plugin not installed")
                Else
                    ' Compares the MD5 of the plugin file shipped with the application against the
                    ' copy under the plugins folder of the recorded path. Equal digests count as
                    ' up to date.
                    Dim shippedHash$ = Hash_generator(HashType.MD5, My.Application.OMSIPathOPL)
                    Dim installedHash$ = Hash_generator(HashType.MD5, Path.Combine(My.Settings.LastOMSIPath, "plugins", "omsi2-plugin.opl"))
                    OMSIPluginVersionUpToDate = shippedHash = installedHash
                    Log.Info("OMSI-Plugin is " & If(OMSIPluginVersionUpToDate, "", "not") & " up to date.")
                    If Not OMSIPluginVersionUpToDate Then
                        MsgBox(My.Resources.OMSI_PluginOutdated_MsgBox, MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
                    End If
                End If
            End If
            GB_OMSI.Text = "OMSI"
            ' When the flag is Nothing, Not Nothing is also Nothing, and If treats it as False.
            ' Execution then falls through to the process check, and later to the not-installed
            ' state because the path is empty.
            If Not OMSIPluginVersionUpToDate Then
                If GB_OMSI.ForeColor <> Color.DarkRed Then GB_OMSI.ForeColor = Color.DarkRed
                If LBL_omsi_state.Text <> My.Resources.OMSI_PluginOutdated Then LBL_omsi_state.Text = My.Resources.OMSI_PluginOutdated
            ElseIf Process.GetProcessesByName("Omsi").Count > 0 Then
                If Server.ConnectedOMSI Then
                    If LBL_omsi_state.Text <> My.Resources.State_Connected Then LBL_omsi_state.Text = My.Resources.State_Connected
                    If GB_OMSI.ForeColor <> Color.Lime Then GB_OMSI.ForeColor = Color.Lime
                Else
                    If LBL_omsi_state.Text <> My.Resources.State_Connected_NoGame Then LBL_omsi_state.Text = My.Resources.State_Connected_NoGame
                    If GB_OMSI.ForeColor <> Color.DarkOrange Then GB_OMSI.ForeColor = Color.DarkOrange
                End If
            Else
                If My.Settings.LastOMSIPath = "" Then
                    If GB_OMSI.ForeColor <> Color.DarkRed Then GB_OMSI.ForeColor = Color.DarkRed
                    If LBL_omsi_state.Text <> My.Resources.State_NotInstalled Then LBL_omsi_state.Text = My.Resources.State_NotInstalled
                Else
                    If GB_OMSI.ForeColor <> Color.Red Then GB_OMSI.ForeColor = Color.Red
                    If LBL_omsi_state.Text <> My.Resources.State_NoGame Then LBL_omsi_state.Text = My.Resources.State_NoGame
                End If
            End If
        Catch ex As Exception
            Log.Error(ex, "Error updating OMSI State!")
            LBL_omsi_state.Text = My.Resources.State_Error
            GB_OMSI.ForeColor = Color.DarkRed
        End Try
    End Sub

    Private Sub CheckMSFSState()
        Try
            GB_MSFS.Text = "MSFS"
            ' Presence of the process decides between connected states (lime or orange) and the
            ' no-game state (red); there is no installation check for this box.
            If Process.GetProcessesByName("FlightSimulator").Count > 0 Then

                If Server.ConnectedFS Then
                    If LBL_MSFS_state.Text <> My.Resources.State_Connected Then LBL_MSFS_state.Text = My.Resources.State_Connected
                    If GB_MSFS.ForeColor <> Color.Lime Then GB_MSFS.ForeColor = Color.Lime
                Else
                    If LBL_MSFS_state.Text <> My.Resources.State_Connected_NoGame Then LBL_MSFS_state.Text = My.Resources.State_Connected_NoGame
                    If GB_MSFS.ForeColor <> Color.DarkOrange Then GB_MSFS.ForeColor = Color.DarkOrange
                End If
            Else
                If GB_MSFS.ForeColor <> Color.Red Then GB_MSFS.ForeColor = Color.Red
                If LBL_MSFS_state.Text <> My.Resources.State_NoGame Then LBL_MSFS_state.Text = My.Resources.State_NoGame
            End If
        Catch ex As Exception
            Log.Error(ex, "Error updating MSFS State!")
            LBL_MSFS_state.Text = My.Resources.State_Error
            GB_MSFS.ForeColor = Color.DarkRed
        End Try
    End Sub

    Private Sub MainWindow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Lets a system shutdown close the window normally. Every other close request is cancelled
        ' and the window is only hidden, so the tray icon and server keep running.
        If e.CloseReason = CloseReason.WindowsShutDown Then Return
        Log.Info("Minimize to Tray")
        Me.Visible = False
        e.Cancel = True
    End Sub

    Private Sub CMD_close_Click(sender As Object, e As EventArgs) Handles CMD_close.Click
        Log.Info("Closing")
        ' Stops the server and shuts NLog down so pending log entries are flushed before
        ' Environment.Exit ends the process.
        Server?.Stopp()
        NLog.LogManager.Shutdown()
        Environment.Exit(0)
    End Sub

    Private Sub CMD_scs_reinstall_Click(sender As Object, e As EventArgs) Handles CMD_scs_reinstall.Click
        NI_telemetry.Visible = False
        ' UseShellExecute with the runas verb starts this executable again with elevation and
        ' passes a switch that selects the action. If the elevation prompt is refused,
        ' Process.Start throws and the catch block restores the tray icon.
        Dim procInfo As New ProcessStartInfo(Application.ExecutablePath, "-scsreinstall")
        procInfo.UseShellExecute = True
        procInfo.Verb = "runas"
        ' On success, End terminates this instance right after the elevated one starts, so the
        ' tray icon is hidden first.
        Try
            Process.Start(procInfo)
            End
        Catch ex As Exception
            Log.Error(ex, "Error on Reinstall Click!")
            NI_telemetry.Visible = True
            MsgBox(My.Resources.AdministratorRightsNeeded, MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
        End Try


    End Sub

    Private Sub CMD_scs_uninstall_Click(sender As Object, e As EventArgs) Handles CMD_scs_uninstall.Click
        NI_telemetry.Visible = False
        Dim procInfo As New ProcessStartInfo(Application.ExecutablePath, "-scsuninstall")
        procInfo.UseShellExecute = True
        procInfo.Verb = "runas"
        Try
            Process.Start(procInfo)
            End
        Catch ex As Exception
            Log.Error(ex, "Error on Uninstall Click!")
            NI_telemetry.Visible = True
            MsgBox(My.Resources.AdministratorRightsNeeded, MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
        End Try
    End Sub


    Private Sub CMD_omsi_reinstall_Click(sender As Object, e As EventArgs) Handles CMD_omsi_reinstall.Click
        NI_telemetry.Visible = False
        Dim procInfo As New ProcessStartInfo(Application.ExecutablePath, "-omsireinstall")
        procInfo.UseShellExecute = True
        procInfo.Verb = "runas"
        Try
            Process.Start(procInfo)
            End
        Catch ex As Exception
            Log.Error(ex, "Error on OMSI-Install Click!")
            NI_telemetry.Visible = True
            MsgBox(My.Resources.AdministratorRightsNeeded, MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
        End Try
    End Sub

    Private Sub CMD_omsi_uninstall_Click(sender As Object, e As EventArgs) Handles CMD_omsi_uninstall.Click
        NI_telemetry.Visible = False
        Dim procInfo As New ProcessStartInfo(Application.ExecutablePath, "-omsiuninstall")
        procInfo.UseShellExecute = True
        procInfo.Verb = "runas"
        Try
            Process.Start(procInfo)
            End
        Catch ex As Exception
            Log.Error(ex, "Error on OMSI-Uninstall Click!")
            NI_telemetry.Visible = True
            MsgBox(My.Resources.AdministratorRightsNeeded, MsgBoxStyle.ApplicationModal, "ELROREX TelemetryServer")
        End Try
    End Sub

    Private Sub TIM_refresh_Tick(sender As Object, e As EventArgs) Handles TIM_refresh.Tick
        checkState()
    End Sub

    Private Sub LV_IPs_Click(sender As Object, e As EventArgs) Handles LV_IPs.Click
        ' SelectedItems.Count is used as a Boolean, so any nonzero count opens the first selected
        ' entry. The selection is then cleared so clicking the same entry again still works.
        If LV_IPs.SelectedItems.Count Then
            Process.Start(New ProcessStartInfo With {.FileName = $"http://{LV_IPs.SelectedItems.Item(0).Text.Replace(" ", "")}", .UseShellExecute = True})
            LV_IPs.SelectedItems.Clear()
        End If
    End Sub
    Private Sub NI_telemetry_Click(sender As Object, e As EventArgs) Handles NI_telemetry.Click
        Me.Visible = True
    End Sub

    Public Enum HashType
        MD5
        SHA1
        SHA256
        SHA384
        SHA512
    End Enum

    ''' <summary>
    ''' Returns the file's digest as lowercase hex, for example 32 characters for MD5. Both the
    ''' algorithm and the file stream are disposed even when hashing throws; an unknown hash type
    ''' throws ArgumentException.
    ''' </summary>
    Public Shared Function Hash_generator(hash_type As HashType, file_name$) As String
        Dim do_hash As HashAlgorithm
        Select Case hash_type
            Case HashType.MD5 : do_hash = MD5.Create()
            Case HashType.SHA1 : do_hash = SHA1.Create()
            Case HashType.SHA256 : do_hash = SHA256.Create()
            Case HashType.SHA384 : do_hash = SHA384.Create()
            Case HashType.SHA512 : do_hash = SHA512.Create()
            Case Else : Throw New ArgumentException()
        End Select
        Dim result$
        Using do_hash
            Using my_file = File.OpenRead(file_name)
                ' The stream comes fresh from OpenRead, so the hash is computed over the whole
                ' file from its start.
                my_file.Position = 0
                Dim hash_byte = do_hash.ComputeHash(my_file)
                result = PrintByteArray(hash_byte)
            End Using
        End Using

        Return result
    End Function

    Private Shared Function PrintByteArray(array As Byte()) As String
        Dim result$ = ""
        For i As Integer = 0 To array.Length - 1

            ' X2 writes each byte as two uppercase hex digits, which are lowercased at the end;
            ' for example the byte 10 becomes "0A" and then "0a".
            result &= array(i).ToString("X2")
        Next i
        Return result.ToLower
    End Function


    ''' <summary>
    ''' Enables double buffering on the given control
    ''' </summary>
    ''' <param name="cont"></param>
    Public Shared Sub enableDoubleBuff(cont As Control)
        ' DoubleBuffered is a protected property of Control, so it is set through reflection on
        ' the given control.
        GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(cont, True, Nothing)
    End Sub
End Class
