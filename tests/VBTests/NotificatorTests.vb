Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ELROREX.CyroVan.API.Helpers
Imports ELROREX.CyroVan.Notificator

''' <summary>The Notificator through StartUp. Its settings file is the user's own: kept and put back.</summary>
Public Class NotificatorTests
    Implements IDisposable

    Private ReadOnly settingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan", "Settings.json")
    Private ReadOnly kept As String = If(File.Exists(settingsFile), File.ReadAllText(settingsFile), Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        If kept Is Nothing Then File.Delete(settingsFile) Else File.WriteAllText(settingsFile, kept)
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndLoadedBack()
        StartUp.Settings = New JSONKeyValue("{}")
        StartUp.Settings.SetValue(Of String)("notificator.apikey", "key-test")
        StartUp.SaveSettings()
        StartUp.Settings = New JSONKeyValue("{}")

        StartUp.LoadSettings()

        Assert.Equal("key-test", StartUp.Settings.GetValue(Of String)("notificator.apikey", ""))
    End Sub

    <Fact>
    Public Sub WindowsNotificationMenuEntryTogglesSavesAndIsHonoured()
        StartUp.Settings = New JSONKeyValue("{}")
        StartUp.CreateNI()
        Dim trayIcon = Function() CType(GetType(StartUp).GetField("ni", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), NotifyIcon)
        Assert.True(trayIcon().ContextMenu.MenuItems(0).Checked)

        trayIcon().ContextMenu.MenuItems(0).PerformClick()

        Assert.False(trayIcon().ContextMenu.MenuItems(0).Checked)
        Assert.False(New JSONKeyValue(File.ReadAllText(settingsFile)).GetValue(Of Boolean)("notificator.windows", True))
        Dim forms = Application.OpenForms.Count
        StartUp.openNotification("Titel", "Text")
        Assert.Equal(forms, Application.OpenForms.Count)
        StartUp.Settings.SetValue("notificator.windows", True)
        StartUp.openNotification("Titel", "Text")
        Assert.Equal(forms + 1, Application.OpenForms.Count)
        trayIcon().Visible = False
    End Sub
End Class
