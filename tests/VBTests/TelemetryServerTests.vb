' Exercises the telemetry server and the plugin setup through their public entry points. The
' server test feeds data over HTTP, reads it back, waits out the connection timeout, then checks
' that stopping the server logs no warnings and frees its port. The setup tests install and
' uninstall the SCS registry values and the OMSI plugin files, and the hash test checks the digest
' helper against fixed outputs.
Imports System.IO
Imports ELROREX.Telemetry.Server4
Imports Microsoft.Win32
Imports TelemetryApp = ELROREX.Telemetry.Server4.My.MyProject

Public Class TelemetryServerTests
    <Fact>
    Public Sub ServerAnswersClientsWithThePluginsTelemetryWhileItFeeds()
        ' The timeout is shared and set before the server is built, so the 700 ms sleep below is
        ' enough for the feed to count as lost.
        Server.ConnectionTimeout = TimeSpan.FromMilliseconds(500)
        Dim telemetry As New Server
        telemetry.Start()
        Try
            Using client As New Net.WebClient
                ' Uploading to /scs feeds the ETS source only, so OMSI must stay disconnected.
                client.UploadString("http://127.0.0.1:25552/scs", "{""speed"":81}")
                Assert.True(telemetry.ConnectedETS)
                Assert.False(telemetry.ConnectedOMSI)
                Assert.Equal("{""speed"":81}", client.DownloadString("http://127.0.0.1:25552/scs"))
                ' The root path merges all sources, and sources that were never fed come back as
                ' null.
                Assert.Equal("{""scs"":{""speed"":81},""omsi"":null,""msfs"":null}", client.DownloadString("http://127.0.0.1:25552/"))
            End Using
            Threading.Thread.Sleep(700)
            Assert.False(telemetry.ConnectedETS)
        Finally
            telemetry.Stopp()
        End Try
        ' Capturing Warn to Fatal for a second after Stopp makes any late warning from shutdown
        ' fail the test.
        Dim warnings As New NLog.Targets.MemoryTarget
        Dim config As New NLog.Config.LoggingConfiguration
        config.AddRule(NLog.LogLevel.Warn, NLog.LogLevel.Fatal, warnings)
        NLog.LogManager.Configuration = config
        Threading.Thread.Sleep(1000)
        Assert.Empty(warnings.Logs)
        ' Start throws if the server still holds the port.
        Dim freed As New Net.Sockets.TcpListener(Net.IPAddress.Any, Server.Port)
        freed.Start()
        freed.Stop()
    End Sub

    <Fact>
    Public Sub SCSArgumentsAddAndRemoveThePluginValue()
        ' A missing key yields Nothing from OpenSubKey, which the If turns into False.
        Dim installed = Function() PluginSetup.SCSPluginKeys.All(Function(key) If(Registry.LocalMachine.OpenSubKey(key)?.GetValueNames.Contains("ELROREXTelemetry"), False))

        PluginSetup.Run({"-scsreinstall"})
        Assert.True(installed())
        PluginSetup.Run({"-scsuninstall"})
        Assert.False(installed())
    End Sub

    <Fact>
    Public Sub OMSIInstallCopiesThePluginAndUninstallRemovesIt()
        ' A fresh GUID-named folder keeps runs from colliding.
        Dim omsi = Path.Combine(Path.GetTempPath(), "OMSI " & Guid.NewGuid.ToString("N"))
        Dim installedOPL = Path.Combine(omsi, "plugins", "omsi2-plugin.opl")

        PluginSetup.InstallOMSI(omsi)
        Assert.Equal(omsi, ELROREX.Telemetry.Server4.My.MySettings.Default.LastOMSIPath)
        ' Equal MD5 digests show the bundled OPL was copied unchanged.
        Assert.Equal(MainWindow.Hash_generator(MainWindow.HashType.MD5, TelemetryApp.Application.OMSIPathOPL),
                     MainWindow.Hash_generator(MainWindow.HashType.MD5, Path.Combine(ELROREX.Telemetry.Server4.My.MySettings.Default.LastOMSIPath, "plugins", "omsi2-plugin.opl")))
        Assert.True(File.Exists(Path.Combine(omsi, "plugins", "omsi2-plugin.dll")))

        PluginSetup.Run({"-omsiuninstall"})
        Assert.False(File.Exists(installedOPL))
        Assert.Equal("", ELROREX.Telemetry.Server4.My.MySettings.Default.LastOMSIPath)
        Directory.Delete(omsi, True)
    End Sub

    <Fact>
    Public Sub HashGeneratorGivesKnownDigests()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "abc")
        ' These are the standard MD5, SHA-1 and SHA-256 digests of "abc", in lowercase hex.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", MainWindow.Hash_generator(MainWindow.HashType.MD5, file))
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", MainWindow.Hash_generator(MainWindow.HashType.SHA1, file))
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", MainWindow.Hash_generator(MainWindow.HashType.SHA256, file))
        IO.File.Delete(file)
    End Sub
End Class
