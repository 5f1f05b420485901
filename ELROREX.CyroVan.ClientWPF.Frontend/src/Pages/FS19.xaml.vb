' Fetches a game server's savegame archive and stats feed over HTTP and shows them on a WPF page.
' A one-second DispatcherTimer counts ticks and calls RefreshSavegame once the count reaches the
' interval set in NUD_autorefresh. RefreshSavegame loads the web interface, logs in if a login
' form is returned, then downloads the chosen savegame zip and unpacks it into a temp folder. The
' refresh button calls RefreshServerAPI instead, which reads the stats XML into the shared
' controller.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Windows.Threading
Imports System.IO.Compression
Imports ELROREX.CyroVan.API.Objects.FS19
Imports NLog

Namespace Pages
    Partial Public Class FS19
        Implements IPage

        Private Shared ReadOnly Log As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' Holds the parsed stats; only RefreshServerAPI fills it, through ReadServerXML.
        ''' </summary>
        Private Controller As New FS19Controller

        ''' <summary>
        ''' The timer starts here, so automatic savegame refreshes can begin as soon as the page
        ''' exists, before LoadData is called.
        ''' </summary>
        Public Sub New(main As MainWindow)


            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            autoRefresh.Start()
        End Sub

        ''' <summary>Runs RefreshSavegame every NUD_autorefresh seconds while that is above 0.</summary>
        Private WithEvents autoRefresh As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
        ''' <summary>
        ''' Counts timer ticks, so seconds at the one-second interval; it goes back to 0 only when a
        ''' refresh is started.
        ''' </summary>
        Private secondsSinceRefresh As Integer

        Private Async Sub autoRefresh_Tick(sender As Object, e As EventArgs) Handles autoRefresh.Tick
            secondsSinceRefresh += 1
            ' With NUD_autorefresh at 5, the fifth tick starts a refresh and resets the count. A
            ' value of 0 turns refreshing off, but the count keeps rising meanwhile.
            If NUD_autorefresh.Value > 0 AndAlso secondsSinceRefresh >= NUD_autorefresh.Value Then
                secondsSinceRefresh = 0
                Await RefreshSavegame()
            End If
        End Sub

        ''' <summary>
        ''' Loads nothing and always reports success; data arrives only through the timer or the
        ''' refresh button.
        ''' </summary>
        Public Async Function LoadData() As Task(Of Boolean) Implements IPage.LoadData

            Return Await Task.FromResult(True)
        End Function

        ''' <summary>
        ''' Any failure in the stats request is logged and shown as a generic error rather than
        ''' raised from the event handler.
        ''' </summary>
        Private Async Sub CMD_refresh_Click(sender As Object, e As RoutedEventArgs) Handles CMD_refresh.Click
            Try
                Await RefreshServerAPI()
            Catch ex As Exception
                Log.Error(ex, "FS19 server API")
                MainWindow.Instance.tvm.ShowError("Fehler beim Abrufen der Daten.")
            End Try


        End Sub

        Public Async Function RefreshSavegame() As Task
            Dim coninfo As String


            ' Every connection field plus a savegame number is needed; if any is empty the method
            ' returns without a message.
            If TXT_serverip.Text = "" OrElse TXT_password.Text = "" OrElse TXT_username.Text = "" OrElse NUD_savegame.Value Is Nothing Then Return


            PB_progress.Visibility = Visibility.Visible
            Try

                ' One cookie jar is shared by all three handlers, so the session cookie from the
                ' login carries over to the download.
                Dim cookieJar As New CookieContainer()
                Dim baseAddress As Uri = New Uri(TXT_serverip.Text.TrimEnd("/"c))
                Dim dir As String = Path.Combine(My.Application.SettingsPath, "Temp", "FS19-Savegame")
                ' Redirects are off so the page body returned by each request is read as it is.
                Using handler As New HttpClientHandler() With {.CookieContainer = cookieJar, .AllowAutoRedirect = False}
                    Using client = New HttpClient(handler) With {.BaseAddress = baseAddress}
                        Dim result = Await client.GetAsync("/index.html?lang=de")
                        coninfo = Await result.Content.ReadAsStringAsync

                    End Using
                End Using

                Using handler As New HttpClientHandler() With {.CookieContainer = cookieJar, .AllowAutoRedirect = False}
                    Using client = New HttpClient(handler) With {.BaseAddress = baseAddress}
                        ' A login form in the page means the session is not yet signed in.
                        If coninfo.Contains("name=""login""") Then
                            Dim content As New FormUrlEncodedContent(New List(Of KeyValuePair(Of String, String)) From {
                                New KeyValuePair(Of String, String)("username", TXT_username.Text),
                                New KeyValuePair(Of String, String)("password", TXT_password.Text),
                                New KeyValuePair(Of String, String)("login", "login")
                                })
                            Dim result = Await client.PostAsync("/index.html?lang=de", content)
                            coninfo = Await result.Content.ReadAsStringAsync

                            ' If the form is still present after posting, the login failed.
                            ' Clearing the fields makes later timer ticks stop at the guard
                            ' instead of retrying.
                            If coninfo.Contains("name=""login""") Then
                                TXT_password.Text = ""
                                TXT_username.Text = ""
                                MainWindow.Instance.tvm.ShowError("Logindaten falsch.")
                                PB_progress.Visibility = Visibility.Collapsed
                                Return
                            End If
                        End If
                    End Using
                End Using

                Using handler As New HttpClientHandler() With {.CookieContainer = cookieJar, .AllowAutoRedirect = False}
                    Using client = New HttpClient(handler) With {.BaseAddress = baseAddress}
                        ' The path is "/savegame" with the number appended, so savegame 3 gives
                        ' "/savegame3".
                        Dim result = Await client.GetAsync("/savegame" & NUD_savegame.Value)
                        ' Removes the previous extraction so no files from an earlier savegame
                        ' remain.
                        If Directory.Exists(dir) Then
                            Directory.Delete(dir, True)
                        End If
                        My.Computer.FileSystem.CreateDirectory(dir)
                        Dim baseDir As String = Path.GetFullPath(dir)
                        ' The trailing separator keeps the prefix check below from accepting a
                        ' sibling folder such as "FS19-SavegameX".
                        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                            baseDir &= Path.DirectorySeparatorChar
                        End If
                        Using zip = New ZipArchive(Await result.Content.ReadAsStreamAsync(), ZipArchiveMode.Read)
                            For Each entry In zip.Entries
                                Dim target As String = Path.GetFullPath(Path.Combine(baseDir, entry.FullName))
                                ' An entry that resolves outside the folder, such as "../x",
                                ' aborts the whole extraction through the catch below.
                                If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                                    Throw New IOException("Ungültiger Eintrag im Savegame-Archiv: " & entry.FullName)
                                End If
                                ' A folder entry has no name; its folder is made with the files in it.
                                If entry.Name = "" Then Continue For
                                Directory.CreateDirectory(Path.GetDirectoryName(target))
                                ' File.Create overwrites any file already at the target path.
                                Using fs As FileStream = File.Create(target), source = entry.Open()
                                    source.CopyTo(fs)
                                End Using
                            Next
                        End Using
                    End Using
                End Using


                PB_progress.Visibility = Visibility.Collapsed
            Catch ex As Exception
                Log.Error(ex, "FS19 get")
                PB_progress.Visibility = Visibility.Collapsed
                MainWindow.Instance.tvm.ShowError("Fehler beim Abrufen der Daten.")
            End Try
        End Function

        Public Async Function RefreshServerAPI() As Task


            ' Both the address and the API code are needed; otherwise the method returns silently.
            If TXT_serverip.Text = "" OrElse TXT_apicode.Text = "" Then Return

            Using client As New WebClient


                Dim xml As String = Await client.DownloadStringTaskAsync(TXT_serverip.Text.TrimEnd("/"c) & "/feed/dedicated-server-stats.xml?code=" & TXT_apicode.Text)
                Controller.ReadServerXML(xml)
                ' Shows the number of slots the controller parsed.
                MsgBox(Controller.Slots.Count)
            End Using
        End Function
    End Class
End Namespace
