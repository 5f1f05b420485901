Namespace My.Resources
    ''' <summary>The program's resources (My Project\Resources.resx): its icon and its German texts.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("ELROREX.Telemetry.Server4.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Telemetry_neu() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Telemetry_neu"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property State_NotInstalled() As String
            Get
                Return ResourceManager.GetString("State_NotInstalled")
            End Get
        End Property

        Friend ReadOnly Property State_Connected() As String
            Get
                Return ResourceManager.GetString("State_Connected")
            End Get
        End Property

        Friend ReadOnly Property State_Connected_NoGame() As String
            Get
                Return ResourceManager.GetString("State_Connected_NoGame")
            End Get
        End Property

        Friend ReadOnly Property State_NoGame() As String
            Get
                Return ResourceManager.GetString("State_NoGame")
            End Get
        End Property

        Friend ReadOnly Property State_Error() As String
            Get
                Return ResourceManager.GetString("State_Error")
            End Get
        End Property

        Friend ReadOnly Property OMSI_PluginOutdated() As String
            Get
                Return ResourceManager.GetString("OMSI_PluginOutdated")
            End Get
        End Property

        Friend ReadOnly Property OMSI_PluginOutdated_MsgBox() As String
            Get
                Return ResourceManager.GetString("OMSI_PluginOutdated_MsgBox")
            End Get
        End Property

        Friend ReadOnly Property Server_Error_Reinstall() As String
            Get
                Return ResourceManager.GetString("Server_Error_Reinstall")
            End Get
        End Property

        Friend ReadOnly Property AdministratorRightsNeeded() As String
            Get
                Return ResourceManager.GetString("AdministratorRightsNeeded")
            End Get
        End Property
    End Module
End Namespace
