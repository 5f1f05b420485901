Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' The telemetry server on port 25552. The game plugins POST their latest telemetry (JSON) to
''' /scs (ETS2/ATS), /omsi or /msfs; clients GET the latest telemetry of a game at the same path, or
''' of all games at /.
''' </summary>
Public Class Server
    Public Const Port As Integer = 25552
    ''' <summary>How long a game's plugin counts as connected after its last telemetry.</summary>
    Public Shared ConnectionTimeout As TimeSpan = TimeSpan.FromSeconds(5)
    Private Shared ReadOnly Games As String() = {"scs", "omsi", "msfs"}
    Private Shared ReadOnly Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Private ReadOnly listener As New HttpListener
    Private ReadOnly latest As New Concurrent.ConcurrentDictionary(Of String, String)
    Private ReadOnly lastSeen As New Concurrent.ConcurrentDictionary(Of String, Date)

    Public ReadOnly Property ConnectedETS As Boolean
        Get
            Return Connected("scs")
        End Get
    End Property

    Public ReadOnly Property ConnectedOMSI As Boolean
        Get
            Return Connected("omsi")
        End Get
    End Property

    Public ReadOnly Property ConnectedFS As Boolean
        Get
            Return Connected("msfs")
        End Get
    End Property

    Private Function Connected(game As String) As Boolean
        Dim seen As Date
        Return lastSeen.TryGetValue(game, seen) AndAlso Now - seen < ConnectionTimeout
    End Function

    ''' <summary>Starts listening; throws HttpListenerException when the right to do so is missing.</summary>
    Public Sub Start()
        listener.Prefixes.Add($"http://+:{Port}/")
        listener.Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Public Sub Stopp()
        listener.Stop() ' under Mono, Close alone leaves IsListening True and Serve looping
        listener.Close()
    End Sub

    Private Sub Serve()
        Do While listener.IsListening
            Try
                Answer(listener.GetContext())
            Catch ex As Exception When listener.IsListening
                Log.Warn(ex, "Error answering a request")
            Catch
                Exit Do
            End Try
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim game = context.Request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant
        Dim body As String = Nothing
        If context.Request.HttpMethod = "POST" AndAlso Games.Contains(game) Then
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                latest(game) = reader.ReadToEnd
            End Using
            lastSeen(game) = Now
            context.Response.StatusCode = 204
        ElseIf Games.Contains(game) Then
            body = Telemetry(game)
        ElseIf game = "" Then
            body = "{" & String.Join(",", Games.Select(Function(g) $"""{g}"":{Telemetry(g)}")) & "}"
        Else
            context.Response.StatusCode = 404
        End If
        If body IsNot Nothing Then
            Dim bytes = Encoding.UTF8.GetBytes(body)
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        context.Response.Close()
    End Sub

    Private Function Telemetry(game As String) As String
        Dim value As String = Nothing
        Return If(latest.TryGetValue(game, value), value, "null")
    End Function
End Class
