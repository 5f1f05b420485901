' Stand-in for the Logitech G15 keyboard's LCD (a device that can't be had here): a plain
' replacement, not the device's library. It keeps what the LCD would show as lines of text and
' writes each new screen to the trace. Only the members the Notificator calls.
Imports ELROREX.CyroVan.API.Objects.Live
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports ELROREX.CyroVan.API.Objects.Users

Public Class G15
    ''' <summary>A text field of the LCD, such as the running date and time.</summary>
    Public Class LcdText
        Public Property Text As String = ""
    End Class

    ''' <summary>A group of fields of the LCD that can be hidden together.</summary>
    Public Class LcdCollection
        Public Property Visible As Boolean
        Public Property Lines As New List(Of String)
    End Class

    ''' <summary>Raised when the LCD's configure button is pressed.</summary>
    Public Event Configure()

    Public ReadOnly Property Name As String
    Public marq_time As New LcdText
    Public coll_task As New LcdCollection
    Public ReadOnly Property Screen As New List(Of String)

    Public Sub New(name As String, autostart As Boolean)
        Me.Name = name
    End Sub

    Public Sub Clear()
        Screen.Clear()
    End Sub

    Private Sub Show(ParamArray lines() As String)
        Screen.Clear()
        Screen.AddRange(lines)
        Trace.WriteLine("[G15] " & String.Join(" | ", lines))
    End Sub

    Public Sub DrawCyroVan(text As String)
        Show("ELROREX CyroVan", text)
    End Sub

    Public Sub DrawMsgBox(title As String, text As String)
        Show(title, text)
    End Sub

    Public Sub DrawUserNameAndTime(whoami As WhoAmI)
        Show(whoami?.User?.FormatName, marq_time.Text)
    End Sub

    Public Sub DrawLiveData(info As DriverInfo)
        Show(String.Join(", ", info.Values.Select(Function(v) v.Key & ": " & v.Value)))
    End Sub

    Public Sub DrawTask(tasks As ActiveUserTasks, info As DriverInfo)
        Dim task = tasks?.ActTask
        coll_task.Lines = New List(Of String) From {If(task Is Nothing, "Kein Auftrag", task.VisibleID & " " & task.Freight?.Name), info.State.ToString}
        coll_task.Visible = True
        Show(coll_task.Lines.ToArray)
    End Sub

    Public Sub UnshowCollection(collection As LcdCollection)
        collection.Visible = False
    End Sub
End Class
