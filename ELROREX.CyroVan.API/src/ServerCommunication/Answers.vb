Imports ELROREX.CyroVan.API.Enums

Namespace ServerCommunication.Answers
    ''' <summary>The server's answer to a request: its state and, when successful, the result.</summary>
    Public Class Answer(Of T)
        Public Property State As GenericState
        Public Property Result As T
    End Class

    Public Class ListAnswer(Of T)
        Inherits Answer(Of List(Of T))
    End Class
End Namespace
