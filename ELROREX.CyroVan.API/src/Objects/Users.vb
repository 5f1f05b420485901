' User shapes from the server: a user, its short form, the rights list and the WhoAmI answer that
' joins user, company and rights.
Imports ELROREX.CyroVan.API.Objects.Speditions

Namespace Objects.Users
    Public Class User
        Public Property ID As Integer
        Public Property UserName As String

        Public ReadOnly Property FormatName As String
            Get
                Return UserName
            End Get
        End Property
    End Class

    Public Class UserLiteInfo
        Public Property ID As Integer
        Public Property UserName As String

        Public Overrides Function ToString() As String
            Return UserName
        End Function
    End Class

    ''' <summary>The rights the server grants the user, by name (e.g. tourcheck.view).</summary>
    Public Class Rights
        Public Property Names As New List(Of String)

        Public Function HasRight(name As String) As Boolean
            ' Exact, case-sensitive match: "tourcheck.view" does not grant "TourCheck.View", and
            ' an empty list grants nothing.
            Return Names.Contains(name)
        End Function
    End Class

    Public Class WhoAmI
        Public Property User As User
        Public Property Spedition As Spedition
        ''' <summary>
        ''' Starts empty, so HasRight answers False until rights arrive.
        ''' </summary>
        Public Property Rights As New Rights
    End Class
End Namespace
