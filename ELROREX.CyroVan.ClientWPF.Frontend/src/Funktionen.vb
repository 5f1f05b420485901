Imports System.IO
Imports System.Windows.Threading
Imports DiscordRPC
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports ELROREX.CyroVan.ClientWPF.Frontend
Imports Newtonsoft.Json

Namespace Global.ELROREX.CyroVan.API.Helpers
    ''' <summary>Helpers of the client's pages and controls.</summary>
    Public Module Funktionen
        Private texts As Dictionary(Of String, String)

        ''' <summary>The German text of key from Locale\de.json, with {0}, {1}, … filled from values; the key itself when it has none.</summary>
        Public Function GetLocale(key As String, ParamArray values() As Object) As String
            If texts Is Nothing Then texts = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Locale", "de.json")))
            Dim text As String = Nothing
            Return String.Format(If(texts.TryGetValue(key, text), text, key), values)
        End Function

        ''' <summary>The answer to a server order; when the request fails, Nothing, after the failure is logged and shown.</summary>
        Public Async Function Answered(Of T)(par As MainWindow, order As Task(Of Answer(Of T))) As Task(Of Answer(Of T))
            Try
                Return Await order
            Catch ex As Exception
                NLog.LogManager.GetCurrentClassLogger().Error(ex, "Error carrying out an order")
                par.tvm.ShowError(GetLocale("spedition.failed", ex.Message))
                Return Nothing
            End Try
        End Function

        ''' <summary>Disables the control while action runs.</summary>
        Public Function RunAndDisable(control As UIElement, action As Func(Of Task)) As Task
            control.IsEnabled = False
            Return action().ContinueWith(Sub(done) control.IsEnabled = True, TaskScheduler.FromCurrentSynchronizationContext)
        End Function

        Public Function RunAndDisable(control As UIElement, action As Action) As Task
            Return RunAndDisable(control, Function()
                                              action()
                                              Return Task.CompletedTask
                                          End Function)
        End Function

        ''' <summary>Whether Plus, the paid subscription, is active: only the server grants it, as the right "plus".</summary>
        Public Function PlusActive(rights As Rights) As Boolean
            Return rights IsNot Nothing AndAlso rights.HasRight("plus")
        End Function

        ''' <summary>Shows what the user does in the Discord client, when there is one.</summary>
        Public Sub updateRichPresence(client As DiscordRpcClient, details As String, state As String, startTime As Date?, endTime As Date?, smallImageKey As String, smallImageText As String, largeImageKey As String, largeImageText As String)
            client?.SetPresence(New RichPresence With {
                .Details = details, .State = state,
                .Timestamps = If(startTime.HasValue, New Timestamps(startTime.Value.ToUniversalTime, endTime?.ToUniversalTime), Nothing),
                .Assets = New Assets With {.SmallImageKey = smallImageKey, .SmallImageText = smallImageText, .LargeImageKey = largeImageKey, .LargeImageText = largeImageText}})
        End Sub

        ''' <summary>
        ''' Shows a message in the colour at the top of the main window until it is clicked or, when
        ''' seconds is above 0, for that long; a modal one is a message box.
        ''' </summary>
        Public Sub AddMsgBox(par As MainWindow, text As String, colour As Color, Optional title As String = Nothing, Optional style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional seconds As Integer = 0, Optional modal As Boolean = False)
            If modal Then
                MsgBox(text, style, If(title, "ELROREX CyroVan"))
                Return
            End If
            Dim box As New TextBlock With {.Text = If(title Is Nothing, text, title & ": " & text), .Background = New SolidColorBrush(colour), .Foreground = Brushes.White, .Padding = New Thickness(5), .TextWrapping = TextWrapping.Wrap}
            AddHandler box.MouseDown, Sub() par.SP_messages.Children.Remove(box)
            par.SP_messages.Children.Add(box)
            If seconds <= 0 Then Return
            Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(seconds)}
            AddHandler timer.Tick, Sub()
                                       timer.Stop()
                                       par.SP_messages.Children.Remove(box)
                                   End Sub
            timer.Start()
        End Sub
    End Module
End Namespace
