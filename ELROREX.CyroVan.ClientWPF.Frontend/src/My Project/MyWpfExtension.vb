' Gives the My namespace a typed Application, cast from the running WPF Application.Current, and
' one Computer instance created once and returned on every call.
Namespace My
    ''' <summary>My.Application (this program's Application) and My.Computer for the WPF program.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Private ReadOnly computerObject As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application As Global.ELROREX.CyroVan.ClientWPF.Frontend.Application
            Get
                ' The cast throws if Application.Current is of another type and yields Nothing
                ' when there is no current application.
                Return CType(Global.System.Windows.Application.Current, Global.ELROREX.CyroVan.ClientWPF.Frontend.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return computerObject
            End Get
        End Property
    End Module
End Namespace
