Imports System.IO
Imports Microsoft.Win32

''' <summary>Installs and removes the game plugins that ship with the program (folder Plugins).</summary>
Public Module PluginSetup
    Private ReadOnly Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    ''' <summary>The Plugins keys of ETS2 and ATS that the games (and CheckSCSState) read.</summary>
    Public ReadOnly SCSPluginKeys As String() = {"SOFTWARE\SCS Software\Euro Truck Simulator 2\Plugins", "SOFTWARE\SCS Software\American Truck Simulator\Plugins"}
    ''' <summary>The folder of the program and its Plugins folder.</summary>
    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(PluginSetup).Assembly.Location)
    Public ReadOnly SCSPluginDLL As String = Path.Combine(ProgramFolder, "Plugins", "scs-telemetry.dll")

    Public Sub Run(args As IEnumerable(Of String))
        For Each arg In args
            Log.Info("Argument " & arg)
            Select Case arg.ToLowerInvariant
                Case "-scsreinstall" : InstallSCS()
                Case "-scsuninstall" : UninstallSCS()
                Case "-omsireinstall"
                    Using dialog As New FolderBrowserDialog With {.Description = "Bitte den OMSI-Ordner auswählen.", .SelectedPath = My.Settings.LastOMSIPath}
                        If dialog.ShowDialog() = DialogResult.OK AndAlso dialog.SelectedPath <> "" Then InstallOMSI(dialog.SelectedPath)
                    End Using
                Case "-omsiuninstall" : UninstallOMSI()
            End Select
        Next
    End Sub

    Public Sub InstallSCS()
        For Each key In SCSPluginKeys
            Using plugins = Registry.LocalMachine.CreateSubKey(key)
                plugins.SetValue("ELROREXTelemetry", SCSPluginDLL)
            End Using
        Next
    End Sub

    Public Sub UninstallSCS()
        For Each key In SCSPluginKeys
            Using plugins = Registry.LocalMachine.OpenSubKey(key, True)
                plugins?.DeleteValue("ELROREXTelemetry", False)
            End Using
        Next
    End Sub

    ''' <summary>Copies the OMSI plugin into omsiFolder\plugins and keeps the folder in My.Settings.LastOMSIPath.</summary>
    Public Sub InstallOMSI(omsiFolder As String)
        Dim target = Path.Combine(omsiFolder, "plugins")
        Directory.CreateDirectory(target)
        For Each file In OMSIPluginFiles()
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)), True)
        Next
        My.Settings.LastOMSIPath = omsiFolder
        My.Settings.Save()
    End Sub

    Public Sub UninstallOMSI()
        If My.Settings.LastOMSIPath <> "" Then
            For Each file In OMSIPluginFiles()
                IO.File.Delete(Path.Combine(My.Settings.LastOMSIPath, "plugins", Path.GetFileName(file)))
            Next
        End If
        My.Settings.LastOMSIPath = ""
        My.Settings.Save()
    End Sub

    ''' <summary>The shipped .opl file and the files it names (the lines of its sections, such as [dll]).</summary>
    Private Function OMSIPluginFiles() As List(Of String)
        Dim folder = Path.GetDirectoryName(My.Application.OMSIPathOPL)
        Dim files As New List(Of String) From {My.Application.OMSIPathOPL}
        For Each line In File.ReadAllLines(My.Application.OMSIPathOPL).Select(Function(l) l.Trim)
            If line <> "" AndAlso Not line.StartsWith("[") AndAlso File.Exists(Path.Combine(folder, line)) Then files.Add(Path.Combine(folder, line))
        Next
        Return files
    End Function
End Module
