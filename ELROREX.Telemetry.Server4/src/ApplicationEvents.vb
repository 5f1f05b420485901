Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Friend Class MyApplication
        ''' <summary>Whether Initialize has run.</summary>
        Public ReadOnly Property Initialized As Boolean

        ''' <summary>The OMSI plugin file that ships with the program.</summary>
        Public ReadOnly Property OMSIPathOPL As String = Path.Combine(PluginSetup.ProgramFolder, "Plugins", "omsi2-plugin.opl")

        ''' <summary>
        ''' One-time set-up: carries out the install argument that the window's buttons start the
        ''' program with (-scsreinstall, -scsuninstall, -omsireinstall, -omsiuninstall).
        ''' </summary>
        Public Sub Initialize()
            _Initialized = True
            PluginSetup.Run(CommandLineArgs)
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            Initialize()
        End Sub
    End Class
End Namespace
