Namespace My.Resources
    ''' <summary>The program's resources (My Project\Resources.resx).</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("ELROREX.CyroVan.Notificator.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property CyroVan_Trans() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("CyroVan_Trans"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
