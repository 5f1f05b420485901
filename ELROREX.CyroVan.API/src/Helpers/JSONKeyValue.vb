Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Helpers
    ''' <summary>A key-value store kept as one JSON object, such as the programs' Settings.json.</summary>
    Public Class JSONKeyValue
        Private ReadOnly values As JObject

        Public Sub New(json As String)
            values = JObject.Parse(json)
        End Sub

        ''' <summary>
        ''' The value stored under key, or defaultValue when there is none. With storeDefault the
        ''' default is stored under the key when it was missing; serializer, when given, reads the value.
        ''' </summary>
        Public Function GetValue(Of T)(key As String, defaultValue As T, Optional storeDefault As Boolean = False, Optional serializer As JsonSerializer = Nothing) As T
            Dim token As JToken = Nothing
            If values.TryGetValue(key, token) Then Return If(serializer Is Nothing, token.ToObject(Of T)(), token.ToObject(Of T)(serializer))
            If storeDefault Then SetValue(key, defaultValue)
            Return defaultValue
        End Function

        Public Sub SetValue(Of T)(key As String, value As T)
            values(key) = If(value Is Nothing, JValue.CreateNull(), JToken.FromObject(value))
        End Sub

        Public Function ToJson() As String
            Return values.ToString()
        End Function
    End Class
End Namespace
