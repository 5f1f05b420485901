' Loads the settings store at startup and writes it back on SaveSettings, both under SettingsPath.
Imports System.IO

Class Application
    ''' <summary>The folder of Settings.json, shared with the Notificator: My Documents\CyroVan.</summary>
    Public ReadOnly Property SettingsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan")
    Public Property Settings As New JSONKeyValue("{}")

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim file = Path.Combine(SettingsPath, "Settings.json")
        ' Without the file the empty store stays, and GetValue falls back to its defaults.
        If IO.File.Exists(file) Then Settings = New JSONKeyValue(IO.File.ReadAllText(file))
    End Sub

    Public Sub SaveSettings()
        ' WriteAllText needs the folder to exist; creating it does nothing when it already does.
        Directory.CreateDirectory(SettingsPath)
        File.WriteAllText(Path.Combine(SettingsPath, "Settings.json"), Settings.ToJson)
    End Sub
End Class
