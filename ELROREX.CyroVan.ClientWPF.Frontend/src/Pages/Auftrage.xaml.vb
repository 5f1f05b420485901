' A WPF page that lists transport tasks fetched from the server, filters and colours them, and
' shows the selected task's details in a TaskControl. LoadData picks the own-tasks or company view
' once from the user's rights, then LoadTasks chooses a server call from that view, the filter
' flag, the date pickers and the username box. It caches the answer in ptA and rebuilds the list
' through RefreshPartialTasks. Checkbox and ID-text changes re-filter ptA without a server call.
' Selecting an entry parses its ID back out of the item text and fetches the details. The details
' control raises accept, reject and screenshot events, which call the server and then reload the
' page.
Option Explicit On

Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Helpers
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports ELROREX.CyroVan.ClientWPF.Frontend.Controls.Spedition
Imports ELROREX.CyroVan.ClientWPF.Frontend.Flyouts
Imports Microsoft.Win32
Imports NLog
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Pages
Public Class Auftrage : Implements IPage

    'Const Definitions
    Private Shared ReadOnly Log As Logger = LogManager.GetCurrentClassLogger()

    'Vars
    Public par As MainWindow
    ''' <summary>
    ''' Stays True until the first LoadTasks finishes, whether it succeeded or not; while True,
    ''' CMB_username_SelectionChanged returns without loading, so date changes made during setup do
    ''' not start a request.
    ''' </summary>
    Dim loading As Boolean = True
    ''' <summary>
    ''' Nothing until LoadData first runs. True shows the user's own tasks and hides the username
    ''' box; False shows the company tasks. After the first load only CMD_user and CMD_sped change
    ''' it.
    ''' </summary>
    Dim user As Boolean? = Nothing
    ''' <summary>
    ''' When True, requests carry the date range and, in the company view, the chosen username. It
    ''' also picks the green or red background of EXP_filter.
    ''' </summary>
    Dim filtered As Boolean = True
    ''' <summary>
    ''' The last task list answer from the server. It stays Nothing before the first load, so the
    ''' checkbox and ID handlers do nothing until then.
    ''' </summary>
    Dim ptA As ListAnswer(Of PartialTaskInfo)

    Public Sub New(ByVal par As MainWindow)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Me.par = par
        ' Subtracting the current seconds, minutes and hours leaves midnight; at 14:37:12 on the
        ' 5th this yields the 6th at 00:00, so the default range covers all of today. Milliseconds
        ' are not removed.
        Me.DTP_end.SelectedDate = Now.AddDays(1).AddSeconds(-Now.Second).AddMinutes(-Now.Minute).AddHours(-Now.Hour)
        ' Same midnight rounding, 14 days back, so the default range spans the last two weeks plus
        ' today.
        Me.DTP_start.SelectedDate = Now.AddDays(-14).AddSeconds(-Now.Second).AddMinutes(-Now.Minute).AddHours(-Now.Hour)

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
    ''' <summary>
    ''' Must run on the UI thread; every caller goes through Dispatcher.Invoke. It also empties the
    ''' details pane, so a stale task is never shown next to a new list.
    ''' </summary>
    Sub RefreshPartialTasks(taskInfos As List(Of PartialTaskInfo))
        'Basic Reset
        lb_tasks.Items.Clear()
        mcc_task.Content = Nothing

        'Filter
        Dim toshow = taskInfos.Where(Function(x)
                                         ' A task is kept only if its state's checkbox is ticked
                                         ' and its ID contains the typed text; an empty box
                                         ' matches all. Typing "12" keeps IDs 12, 112 and 1203.
                                         ' States without a checkbox here are always dropped.
                                         ' Deductable tasks sort first, then by descending ID.
                                         Return ((CB_legend_indrive.IsChecked.Value AndAlso x.State = TaskState.Indrive) OrElse
                                         (CB_legend_paused.IsChecked.Value AndAlso x.State = TaskState.Paused) OrElse
                                         (CB_legend_settled.IsChecked.Value AndAlso x.State = TaskState.Cashed) OrElse
                                         (CB_legend_fail.IsChecked.Value AndAlso x.State = TaskState.Failed) OrElse
                                         (CB_legend_done.IsChecked.Value AndAlso x.State = TaskState.Completed) OrElse
                                         (CB_legend_cancelled.IsChecked.Value AndAlso x.State = TaskState.Cancelled) OrElse
                                         (CB_legend_admin.IsChecked.Value AndAlso x.State = TaskState.Admin)) AndAlso
                                         (TXT_id.Text = "" OrElse x.ID.ToString.Contains(TXT_id.Text))

                                     End Function).OrderByDescending(Function(obj) obj.IsDeductable).ThenByDescending(Function(obj) obj.ID).ToList

        'Refresh List
        Dim deductableItem As ListBoxItem = Nothing
        ' Both trackers decide which item gets selected after the list is rebuilt.
        Dim lastSelectedItem As ListBoxItem = Nothing
        For Each t In toshow
            Dim l As New ListBoxItem
            Select Case t.State
                Case TaskState.Indrive
                    l.Background = FindResource("color.task.indrive")
                Case TaskState.Completed
                    l.Background = FindResource("color.task.done")
                Case TaskState.Cashed
                    l.Background = FindResource("color.task.settled")
                Case TaskState.Failed
                    l.Background = FindResource("color.task.fail")
                Case TaskState.Admin
                    l.Background = FindResource("color.task.admin")
                Case TaskState.Paused
                    l.Background = FindResource("color.task.paused")
                Case TaskState.Cancelled
                    l.Background = FindResource("color.task.cancelled")
            End Select

            ' A task with a screenshot flag gets the admin colour, overriding its state colour.
            If t.HasScreenshot = 1 Then
                l.Background = FindResource("color.task.admin")
            End If


            ' Because deductables sort first by descending ID, this ends up holding the last
            ' deductable listed, the one with the lowest ID.
            If t.IsDeductable Then
                deductableItem = l
            End If
            ' Lets the previous selection survive a refresh; LastSelectedTaskID is written in
            ' Lb_tasks_SelectionChanged.
            If LastSelectedTaskID = t.ID Then
                lastSelectedItem = l
            End If

            l.Foreground = New SolidColorBrush(Colors.White)
            ' Lb_tasks_SelectionChanged parses the ID back out of this text, so the "id: start >
            ' dest" format must stay in step with that parsing.
            l.Content = t.VisibleID & ": " & t.Start & " > " & t.Dest
            lb_tasks.Items.Add(l)
        Next
        ' Selection priority is the previously selected task, then the deductable one, then the
        ' first entry. Setting the selection raises SelectionChanged, which loads the details.
        If deductableItem Is Nothing AndAlso lastSelectedItem Is Nothing Then
            Try
                lb_tasks.SelectedIndex = 0
            Catch ex As Exception
                Log.Error(ex, "Error selecting first Task")
            End Try

        ElseIf Not lastSelectedItem Is Nothing Then
            lb_tasks.SelectedItem = lastSelectedItem
        Else
            lb_tasks.SelectedItem = deductableItem
        End If
    End Sub

    ''' <summary>
    ''' Names are added in alphabetical order; a Nothing list just leaves the box empty.
    ''' </summary>
    Sub RefreshUserNames(userNames As List(Of String))
        CMB_username.Items.Clear()
        If userNames IsNot Nothing Then
            For Each ud In userNames.OrderBy(Function(x) x)
                CMB_username.Items.Add(ud)
            Next
        End If
    End Sub

    'Functions
    Private WithEvents taskView As TaskControl
    Public Sub HandleTaskDetails(t As Task)
        ' The second argument is True only when the task is deductable and the user holds the
        ' "tourcheck.view" right.
        taskView = New TaskControl(t, t.IsDeductable And par.MyRights.HasRight("tourcheck.view"))
        ' The pane is collapsed while its content is swapped and then shown again.
        mcc_task.Visibility = Visibility.Collapsed
        mcc_task.Content = taskView
        mcc_task.Visibility = Visibility.Visible
        ' Publishes the open task's visible ID and freight and destination as rich presence.
        Funktionen.updateRichPresence(MainWindow.DiscordRP, "Tab Aufträge" & " | " & t.VisibleID, t.Freight.Name & " -> " & t.DestCity.Name, Nothing, Nothing, "", "", "cyrovan_trans", "ELROREX CyroVan")
    End Sub

    'Events

    Private Sub CMD_spedtarget_Click(sender As Object, e As RoutedEventArgs) Handles CMD_spedtarget.Click
        Dim flyout As New SpedTarget(par)
    End Sub
    Private Sub CMD_userstat_Click(sender As Object, e As RoutedEventArgs) Handles CMD_userstat.Click
        Dim flyout As New UserStat(par)
    End Sub
    Private Sub CMD_savegame_Click(sender As Object, e As RoutedEventArgs) Handles CMD_savegame.Click 'open savegame manager
        Dim flyout As New SaveGameManager(par)
    End Sub
    Private Sub lb_legende_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lb_legende.SelectionChanged
        ' Clearing the selection right away keeps the legend list from ever showing a selected
        ' entry.
        lb_legende.SelectedItem = Nothing
    End Sub
    Private Sub CB_legend_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles CB_legend_admin.Checked, CB_legend_admin.Unchecked, CB_legend_fail.Checked, CB_legend_fail.Unchecked, CB_legend_cancelled.Checked, CB_legend_cancelled.Unchecked, CB_legend_done.Checked, CB_legend_done.Unchecked, CB_legend_indrive.Checked, CB_legend_indrive.Unchecked, CB_legend_paused.Checked, CB_legend_paused.Unchecked, CB_legend_settled.Checked, CB_legend_settled.Unchecked
        ' Re-filters the cached answer only; no new server request is made.
        If ptA IsNot Nothing Then Me.Dispatcher.Invoke(Sub() RefreshPartialTasks(ptA.Result))
    End Sub
    Private Sub TXT_id_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TXT_id.TextChanged
        If ptA IsNot Nothing Then Me.Dispatcher.Invoke(Sub() RefreshPartialTasks(ptA.Result))
    End Sub

    ''' <summary>
    ''' The view is decided only on the first call: users without "tourcheck.view" start in their
    ''' own-tasks view. CSV export is unlocked only with Plus rights.
    ''' </summary>
    Public Async Function LoadData() As System.Threading.Tasks.Task(Of Boolean) Implements IPage.LoadData
        'Basic Reset
        If user Is Nothing Then user = Not par.MyRights.HasRight("tourcheck.view")

        If Funktionen.PlusActive(par.MyRights) Then
            CMD_csvexport.IsEnabled = True
            CMD_csvexport.ToolTip = Nothing
        Else
            CMD_csvexport.IsEnabled = False
            CMD_csvexport.ToolTip = Funktionen.GetLocale("general.plusneeded")
        End If
        ' The user names are requested without waiting for them, so they load alongside the tasks.
        LoadUsers().GetAwaiter()
        Await LoadTasks()
        Return True
    End Function

    Private Async Function LoadUsers() As System.Threading.Tasks.Task
        Dim ans = Await par.Conn.GetUserNames(False, False)
        Me.Dispatcher.Invoke(Sub() RefreshUserNames(ans.Result))
    End Function

    ''' <summary>
    ''' Updates the tab colours, then picks one of five requests. It asks for own tasks with or
    ''' without the dates, or for company tasks by user, by date range or unfiltered. Errors are
    ''' logged and the current list is kept.
    ''' </summary>
    Public Async Function LoadTasks() As System.Threading.Tasks.Task
        Try
            'Req UserType
            If user Then
                CMB_username.Visibility = Visibility.Collapsed
                CMD_user.Foreground = FindResource("color.tab.active")
                CMD_sped.Foreground = FindResource("color.tab.inactive")
            Else
                CMB_username.Visibility = Visibility.Visible
                CMD_user.Foreground = FindResource("color.tab.inactive")
                CMD_sped.Foreground = FindResource("color.tab.active")
            End If
            If filtered Then
                EXP_filter.Background = FindResource("color.button.green.trans")
            Else
                EXP_filter.Background = FindResource("color.button.red.trans")
            End If

            'Req
            If user And filtered Then
                ' Own view with the filter on: only own tasks between the two picker dates.
                ptA = Await par.Conn.GetUserTasks(DTP_start.SelectedDate.Value, DTP_end.SelectedDate.Value)
            ElseIf user Then
                ptA = Await par.Conn.GetUserTasks()
            ElseIf filtered And (CMB_username.Items.Contains(CMB_username.Text) Or CMB_username.SelectedItem IsNot Nothing) Then
                ' Company view narrowed to one user when the typed name matches an entry or an
                ' entry is selected.
                ptA = Await par.Conn.GetSpedTasks(DTP_start.SelectedDate.Value, DTP_end.SelectedDate.Value, CMB_username.SelectedItem.ToString)
            ElseIf filtered Then
                ptA = Await par.Conn.GetSpedTasks(DTP_start.SelectedDate.Value, DTP_end.SelectedDate.Value)
            Else
                ptA = Await par.Conn.GetSpedTasks()
            End If

            'Reset
            Me.Dispatcher.Invoke(Sub() RefreshPartialTasks(ptA.Result))
        Catch ex As Exception
            Log.Error(ex, "Error loading Tasks")
        End Try

        loading = False
    End Function

    Private Async Sub CMD_refresh_Click(sender As Object, e As RoutedEventArgs) Handles CMD_refresh.Click
        Await LoadTasks()
    End Sub
    ''' <summary>
    ''' Reloads only when the combobox text exactly equals one of its entries, e.g. typed "Max" with
    ''' an item "Max". Date changes are also handled by CMB_username_SelectionChanged, so one date
    ''' change can start two loads.
    ''' </summary>
    Private Async Sub Filter_Changed(sender As Object, e As RoutedEventArgs) Handles DTP_start.SelectedDateChanged, DTP_start.SelectedTimeChanged, DTP_end.SelectedDateChanged, DTP_end.SelectedTimeChanged, CMB_username.TextInput
        If Me.CMB_username.Items.Contains(Me.CMB_username.Text) Then
            filtered = True
            Await LoadTasks()
        End If
    End Sub

    Private Async Sub CMD_sped_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles CMD_sped.MouseDown
        ' Switches to the company view and reloads at once.
        user = False
        Await LoadTasks()
    End Sub
    Private Async Sub CMD_user_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles CMD_user.MouseDown
        ' Switches to the own-tasks view and reloads at once.
        user = True
        Await LoadTasks()
    End Sub
    Private Async Sub CMD_csvexport_Click(sender As Object, e As RoutedEventArgs) Handles CMD_csvexport.Click
        ' The button stays disabled while the export runs. All tasks are fetched from the server.
        ' A file name ending in "json" gets JSON; any other name gets semicolon-separated text.
        Await Funktionen.RunAndDisable(CMD_csvexport, Async Function()
                                                          Try
                                                              Dim d As New SaveFileDialog
                                                              d.Title = Funktionen.GetLocale("msgbox.ask.csvexport")
                                                              d.Filter = "CSV-Datei|*.csv|JSON-Datei|*.json"
                                                              If d.ShowDialog Then
                                                                  par.UpdateProcess(True, Funktionen.GetLocale("tasks.csv.serveronit"))
                                                                  Dim a = Await par.Conn.GetTasksAll()
                                                                  par.UpdateProcess(True, Funktionen.GetLocale("tasks.csv.clientonit"))
                                                                  If d.FileName.EndsWith("json") Then
                                                                      My.Computer.FileSystem.WriteAllText(d.FileName, JSONManagement.ToJSON(a.Result, Nothing), False)
                                                                  Else
                                                                      ' The header's column order must match the value
                                                                      ' array built for each row below.
                                                                      Dim csv = "ID;Username;Startcity;Startcountry;Endcity;Endcountry;MapsUsed;Freightweight (t);Freightname;Currency;Value;Damage;Taxes;Maintenance;Toll;Income;State;Starttime;EndTime;FerryPrice;FerryKM;RefuelPrice;Boni;StartKM;EndKM;usedFuel (l);Truckdamage (%);MaxVelocity;CargoMarket;TruckType"
                                                                      For Each t In a.Result
                                                                          ' Tasks without a user are written as "Gekündigt".
                                                                          Dim usn = If(t.User Is Nothing, "Gekündigt", t.User.FormatName)
                                                                          ' Null-conditional access leaves a field empty when
                                                                          ' a city, country, freight or truck type is missing.
                                                                          ' Maps are joined with "+". Times use the current
                                                                          ' culture's short date and time formats.
                                                                          csv &= vbNewLine & String.Join(";", {t.ID.ToString, usn, t.StartCity?.Name, t.StartCity?.Country?.Name, t.DestCity?.Name, t.DestCity?.Country?.Name, String.Join("+", t.Maps), t.Freightweight.ToString, t.Freight?.Name, t.Currency, t.Value.ToString, t.Damage.ToString, t.Taxes.ToString, t.Maintenance.ToString, t.Toll.ToString, t.Income.ToString, t.State.ToString, String.Concat(t.Starttime.ToShortDateString, " ", t.Starttime.ToShortTimeString), String.Concat(t.Endtime.ToShortDateString, " ", t.Endtime.ToShortTimeString), t.Ferry.ToString, t.FerryKM.ToString, t.Refuel.ToString, t.Boni.ToString, t.Startkm.ToString, t.Endkm.ToString, t.FuelUsedLi.ToString, t.TruckDamage.ToString, t.MaxVelocityKMH.ToString, t.CargoMarket.ToString, String.Concat(t.TruckType?.Manufactor, " ", t.TruckType?.Model)})
                                                                      Next
                                                                      My.Computer.FileSystem.WriteAllText(d.FileName, csv, False)
                                                                  End If
                                                                  ' Clears the progress display only on the success
                                                                  ' path.
                                                                  par.UpdateProcess(False, "")
                                                              End If
                                                          Catch ex As Exception
                                                              Log.Error(ex, "Error exporting CSV")
                                                              ' Failures are logged and the full exception text is
                                                              ' shown to the user.
                                                              Funktionen.AddMsgBox(par, ex.ToString, Colors.Red, Nothing, MsgBoxStyle.OkOnly, 5, False)
                                                          End Try
                                                      End Function)

    End Sub

    Private Async Sub taskView_ScreenshotUpload(t As Task, path As String) Handles taskView.ScreenshotUpload
        ' The flag declared below stops a second upload from starting while one is still awaited.
        If isScreeninUpload Then Return
        isScreeninUpload = True
        Try
            Using i As System.Drawing.Image = System.Drawing.Image.FromFile(path)
                ' Images smaller than 300 pixels in either dimension are refused; a 1920×200
                ' picture fails.
                If i.Width < 300 OrElse i.Height < 300 Then
                    par.tvm.ShowError(Funktionen.GetLocale("tasks.screenshot.fail.tosmall"), Nothing)
                    ' The flag is reset before the early return, because the reset after the Try
                    ' is skipped by it.
                    isScreeninUpload = False
                    Return
                End If
                ' The Using block keeps the image open until the upload has been awaited.
                Dim a = Await par.Conn.UploadTaskScreen(t.ID, i)
                If a.State = GenericState.Successful Then
                    par.tvm.ShowSuccess(Funktionen.GetLocale("tasks.screenshot.ok"), Nothing)
                Else
                    par.tvm.ShowError(Funktionen.GetLocale("tasks.screenshot.fail"), Nothing)
                End If
            End Using
        Catch ex As Exception
            Log.Error(ex, "Error uploading Screenshot")
            par.tvm.ShowError(Funktionen.GetLocale("tasks.screenshot.fail"), Nothing)
        End Try
        isScreeninUpload = False
    End Sub
    Dim isScreeninUpload As Boolean = False


    Private Async Sub taskView_TaskRejected(t As Task, reason As String) Handles taskView.TaskRejected
        Try
            ' The rejection reason is sent to the server. The page is reloaded whatever the
            ' outcome, and LastSelectedTaskID is kept, so the same task is reselected afterwards.
            Dim a = Await par.Conn.CheckTaskFail(t.ID, reason)
            If a.State = GenericState.Successful Then
                par.tvm.ShowSuccess(Funktionen.GetLocale("deduct.failtaskok"), Nothing)
            Else
                par.tvm.ShowError(Funktionen.GetLocale("deduct.failtaskfail"), Nothing)
            End If
            Await LoadData()
        Catch ex As Exception
            Log.Error(ex, "Error failing Task")
            par.tvm.ShowError(Funktionen.GetLocale("deduct.failtaskfail"), Nothing)
        End Try
    End Sub
    Private Async Sub taskView_TaskAccepted(t As Task) Handles taskView.TaskAccepted
        Try
            Dim a = Await par.Conn.CheckTaskOK(t.ID)
            If a.State = GenericState.Successful Then
                par.tvm.ShowSuccess(Funktionen.GetLocale("deduct.deducttaskok"), Nothing)
            Else
                par.tvm.ShowError(Funktionen.GetLocale("deduct.deducttaskfail"), Nothing)
            End If
            ' Forgets the accepted task, so after the reload selection falls to the deductable
            ' entry or the first one.
            LastSelectedTaskID = 0
            Await LoadData()
        Catch ex As Exception
            Log.Error(ex, "Error deducting Task")
            par.tvm.ShowError(Funktionen.GetLocale("deduct.deducttaskfail"), Nothing)
        End Try
    End Sub

    Private Async Sub Lb_tasks_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lb_tasks.SelectionChanged
        Await Funktionen.RunAndDisable(lb_tasks, Async Function()
                                                     ' The selection is cleared when RefreshPartialTasks
                                                     ' empties the list; nothing is loaded then.
                                                     If lb_tasks.SelectedItem Is Nothing Then Return
                                                     Try

                                                         ' Drops the first character, takes the text before
                                                         ' the first colon and removes apostrophes. For
                                                         ' example, "T1'234: X > Y" becomes "1'234" and then
                                                         ' 1234. Any other shape makes CInt throw, which is
                                                         ' caught and logged.
                                                         Dim id = CInt(DirectCast(lb_tasks.SelectedItem, ListBoxItem).Content.ToString.Substring(1).Split(":"c)(0).Replace("'", ""))
                                                         LastSelectedTaskID = id
                                                         Dim ans = Await par.Conn.GetTaskDetails(id)
                                                         Me.Dispatcher.Invoke(Sub() HandleTaskDetails(ans.Result))

                                                     Catch ex As Exception
                                                         Log.Error(ex, "Error selecting Task")
                                                     End Try
                                                 End Function)


    End Sub

    ''' <summary>
    ''' Zero means no task was selected; RefreshPartialTasks compares it with each task's ID.
    ''' </summary>
    Dim LastSelectedTaskID As Integer = 0


    Private Async Sub CMB_username_SelectionChanged(sender As Object, e As EventArgs) Handles DTP_start.SelectedDateChanged, DTP_end.SelectedDateChanged, CMB_username.SelectionChanged
        ' Date and username changes during the initial load are ignored; LoadTasks clears the flag
        ' when it finishes.
        If loading Then Return
        Await LoadTasks()
    End Sub
End Class
End Namespace
