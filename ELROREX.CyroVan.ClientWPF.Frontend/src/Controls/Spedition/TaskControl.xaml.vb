' Fills a text block with a task's details once, at construction, and turns its buttons into
' events that carry the task. The control itself sends nothing to the server.
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports Microsoft.Win32

Namespace Controls.Spedition
    ''' <summary>Shows a task's details; accepting and rejecting it are enabled by canCheck.</summary>
    Public Class TaskControl
        Public Event TaskAccepted(t As Task)
        Public Event TaskRejected(t As Task, reason As String)
        Public Event ScreenshotUpload(t As Task, path As String)
        Private ReadOnly task As Task

        Public Sub New(t As Task, canCheck As Boolean)
            InitializeComponent()
            task = t
            CMD_accept.IsEnabled = canCheck
            CMD_reject.IsEnabled = canCheck
            TXT_reason.IsEnabled = canCheck
            ' The null-conditionals keep a missing user, city, country or freight from throwing;
            ' the distance passed is Endkm minus Startkm.
            TB_details.Text = GetLocale("tasks.details", t.VisibleID, t.User?.FormatName, t.StartCity?.Name, t.StartCity?.Country?.Name, t.DestCity?.Name, t.DestCity?.Country?.Name,
                                        t.Freight?.Name, t.Freightweight, t.State, t.Starttime, t.Endtime, t.Endkm - t.Startkm, t.Income, t.Currency, t.TruckType, t.Damage, t.FailReason)
        End Sub

        Private Sub CMD_accept_Click(sender As Object, e As RoutedEventArgs) Handles CMD_accept.Click
            RaiseEvent TaskAccepted(task)
        End Sub

        Private Sub CMD_reject_Click(sender As Object, e As RoutedEventArgs) Handles CMD_reject.Click
            ' A reason that is empty or only whitespace raises nothing; the reason goes out
            ' trimmed.
            If TXT_reason.Text.Trim <> "" Then RaiseEvent TaskRejected(task, TXT_reason.Text.Trim)
        End Sub

        Private Sub CMD_screenshot_Click(sender As Object, e As RoutedEventArgs) Handles CMD_screenshot.Click
            Dim d As New OpenFileDialog With {.Filter = "Bilder|*.png;*.jpg;*.jpeg;*.bmp"}
            ' ShowDialog returns a nullable Boolean; cancelling or closing gives False and raises
            ' no event.
            If d.ShowDialog() Then RaiseEvent ScreenshotUpload(task, d.FileName)
        End Sub
    End Class
End Namespace
