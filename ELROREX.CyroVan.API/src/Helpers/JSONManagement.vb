Imports Newtonsoft.Json

Namespace Helpers
    Public Class JSONManagement
        ''' <summary>The object as indented JSON, written with settings when given.</summary>
        Public Shared Function ToJSON(value As Object, Optional settings As JsonSerializerSettings = Nothing) As String
            Return JsonConvert.SerializeObject(value, Formatting.Indented, settings)
        End Function
    End Class
End Namespace
