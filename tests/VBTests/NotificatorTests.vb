' Tests the Notificator's StartUp, whose members are shared static state, partly through its
' public calls and partly by reading private fields and calling a private handler through
' reflection. Each test writes the user's real settings file under My Documents, so its content is
' captured when the instance is built and put back, or the file deleted, in Dispose. The login
' test starts its own server from the data file that APIConnectionTests uses.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ELROREX.CyroVan.API.Helpers
Imports ELROREX.CyroVan.API.Objects.Live
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports ELROREX.CyroVan.Notificator

''' <summary>The Notificator through StartUp. Its settings file is the user's own: kept and put back.</summary>
Public Class NotificatorTests
    Implements IDisposable

    Private ReadOnly settingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyroVan", "Settings.json")
    ''' <summary>
    ''' Read in a field initializer, so before any test runs; Nothing marks a file that did not
    ''' exist.
    ''' </summary>
    Private ReadOnly kept As String = If(File.Exists(settingsFile), File.ReadAllText(settingsFile), Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        If kept Is Nothing Then File.Delete(settingsFile) Else File.WriteAllText(settingsFile, kept)
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndLoadedBack()
        ' Settings is replaced with an empty set before loading, so the assertion can only pass if
        ' the key came back from the file.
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
        ' The tray icon is the private static field ni, read afresh each time in case it is
        ' replaced.
        Dim trayIcon = Function() CType(GetType(StartUp).GetField("ni", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), NotifyIcon)
        ' With empty settings the first menu entry starts checked.
        Assert.True(trayIcon().ContextMenu.MenuItems(0).Checked)

        ' One click unchecks the entry and writes the setting to the file at once, as the next two
        ' assertions show.
        trayIcon().ContextMenu.MenuItems(0).PerformClick()

        Assert.False(trayIcon().ContextMenu.MenuItems(0).Checked)
        Assert.False(New JSONKeyValue(File.ReadAllText(settingsFile)).GetValue(Of Boolean)("notificator.windows", True))
        ' Counting open forms shows whether openNotification showed a window: none while disabled,
        ' one once enabled.
        Dim forms = Application.OpenForms.Count
        StartUp.openNotification("Titel", "Text")
        Assert.Equal(forms, Application.OpenForms.Count)
        StartUp.Settings.SetValue("notificator.windows", True)
        StartUp.openNotification("Titel", "Text")
        Assert.Equal(forms + 1, Application.OpenForms.Count)
        ' Hides the tray icon so that it does not remain after the test.
        trayIcon().Visible = False
    End Sub

    Private Shared Function Field(name As String) As FieldInfo
        Return GetType(StartUp).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

    <Fact>
    Public Async Function UserDataIsAskedForOnlyAfterALogin() As Task
        Dim server As New CyroVanServer.Server(APIConnectionTests.dataFile, 0)
        server.Start()
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        StartUp.Settings = New JSONKeyValue("{}")
        StartUp.Settings.SetValue("server.ip", "127.0.0.1")
        StartUp.Settings.SetValue("server.apiport", server.Port)
        Try
            StartUp.Settings.SetValue("notificator.apikey", "no-such-key")
            ' ConnecttoServer returns before the login finishes, so the test waits one second and
            ' then checks that whoami is still empty after a wrong key.
            StartUp.ConnecttoServer()
            Await Task.Delay(1000)
            Assert.Null(Field("whoami").GetValue(Nothing))

            StartUp.Settings.SetValue("notificator.apikey", "key-anna")
            StartUp.ConnecttoServer()
            ' Polls at most 50 × 100 ms, so about five seconds, for the user data to arrive.
            For tries = 1 To 50
                If Field("whoami").GetValue(Nothing) IsNot Nothing Then Exit For
                Await Task.Delay(100)
            Next
            Assert.Equal("anna", CType(Field("whoami").GetValue(Nothing), Answer(Of WhoAmI)).Result.User.UserName)
        Finally
            CType(Field("_conn").GetValue(Nothing), APIConnection).ExitConnectionAsync().Wait()
            server.Stop()
        End Try
    End Function

    <Fact>
    Public Sub ConvoyUpdateBeforeTheDriverInfoIsLeftToTheFullInfo()
        ' cim is cleared first, then the private update handler is invoked with one part; cim
        ' staying Nothing shows the handler builds no DriverInfo on its own.
        Field("cim").SetValue(Nothing, Nothing)
        GetType(StartUp).GetMethod("Conn_ConvoyInfoUpdated", BindingFlags.NonPublic Or BindingFlags.Static).
            Invoke(Nothing, {New List(Of ConvoyInfoPart) From {New ConvoyInfoPart With {.Name = "SCS_DamageFreight", .Value = "3.5"}}})
        Assert.Null(Field("cim").GetValue(Nothing))
    End Sub
End Class
