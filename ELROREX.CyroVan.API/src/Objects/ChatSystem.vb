' Chat and message shapes that the NewChatMessage event carries, filled from the server's JSON.
Imports ELROREX.CyroVan.API.Objects.Users

Namespace Objects.ChatSystem
    Public Class Chat
        Public Property ID As Integer
        Public Property Subject As String
    End Class

    Public Class ChatMessage
        Public Property Sender As User
        Public Property Message As String
    End Class
End Namespace
