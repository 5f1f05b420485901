' Runs APIConnection end to end against an in-process CyroVanServer.Server built from data.json,
' which the constructor starts and Dispose stops. xunit makes a new instance for each test, so
' every test gets its own server loaded from the same file. LogIn returns a connected connection
' whose login answer has been checked, and Within waits a bounded time for an event captured in a
' TaskCompletionSource. Pushed events are triggered with server.Command. The last few tests check
' DriverInfo, JSONKeyValue, VisibleID and FS19Controller on their own, with no connection.
Imports System.IO
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Objects.Live
Imports Speditions = ELROREX.CyroVan.API.Objects.Speditions

''' <summary>The API through APIConnection, against the server stand-in as its peer.</summary>
Public Class APIConnectionTests
    Implements IDisposable

    ''' <summary>
    ''' Resolved next to the test assembly rather than the working directory, so the runner's
    ''' current folder does not matter; NotificatorTests reuses this path.
    ''' </summary>
    Friend Shared ReadOnly dataFile As String = Path.Combine(Path.GetDirectoryName(GetType(APIConnectionTests).Assembly.Location), "data.json")
    ''' <summary>
    ''' Port 0 is passed here, and every connection below reads the real port back from server.Port
    ''' instead of using a fixed number.
    ''' </summary>
    Private ReadOnly server As New CyroVanServer.Server(dataFile, 0)

    Public Sub New()
        server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    ''' <summary>
    ''' Serves as the prompt when no one-time password is expected, so an unexpected prompt shows up
    ''' as an exception rather than as a silent answer.
    ''' </summary>
    Friend Shared Function Fail() As Task(Of String)
        Throw New InvalidOperationException("no one-time password expected")
    End Function

    ''' <summary>A connection that logged in with key, answering a one-time-password prompt with otp (none expected without it).</summary>
    Friend Async Function LogIn(key As String, Optional otp As String = Nothing, Optional expected As LoginKeyAnswer = LoginKeyAnswer.Successful) As Task(Of APIConnection)
        ' Without a context the connection raises its events in the order they arrive (xunit's context runs them on several threads).
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim prompt As Func(Of Task(Of String)) = AddressOf Fail
        If otp IsNot Nothing Then prompt = Function() Task.FromResult(otp)
        ' The connection's prompt returns the given otp as an already completed task; without otp
        ' it is Fail.
        Dim conn As New APIConnection(key, prompt, "127.0.0.1", server.Port)
        Await conn.ConnectAsync()
        ' The answer is compared with expected rather than Successful only, so the refused-login
        ' cases also pass through here and still get their connection back.
        Assert.Equal(expected, Await conn.Login())
        Return conn
    End Function

    Friend Shared Async Function Within(Of T)(source As TaskCompletionSource(Of T)) As Task(Of T)
        ' WhenAny returns whichever task finishes first; if the 5000 ms delay wins, Assert.Same
        ' fails, so a missing event fails the test after five seconds instead of hanging it.
        Assert.Same(source.Task, Await Task.WhenAny(source.Task, Task.Delay(5000)))
        ' The source task has already completed at this point, so reading Result does not block.
        Return source.Task.Result
    End Function

    <Fact>
    Public Async Function LoginAndUserDataAreReadIntoObjects() As Task
        Dim conn = Await LogIn("key-anna")

        ' The outer Result belongs to the answer wrapper that GetWhoAmI returns, not to a Task;
        ' GetWhoAmI itself is awaited.
        Dim whoami = (Await conn.GetWhoAmI()).Result
        Assert.Equal("anna", whoami.User.FormatName)
        Assert.True(whoami.Rights.HasRight("tourcheck.view"))
        Assert.False(whoami.Spedition.IsRealEco)
        Dim active = Await conn.GetActiveUserTasks()
        Assert.Equal(GenericState.Successful, active.State)
        Assert.Equal(TaskState.Paused, active.Result.ActTask.State)
        Assert.Equal("Deutschland", active.Result.ActTask.DestCity.Country.Name)
        ' VisibleID groups the ID's thousands with an apostrophe, so task 1236 reads "#1'236".
        Assert.Equal("#1'236", active.Result.ActTask.VisibleID)
        Dim convoy = New DriverInfo((Await conn.GetFullConvInfo()).Result)
        Assert.Equal(ConvoyInfoDriveState.KeinAuftrag, convoy.State)
        Assert.Equal(0.5, convoy.SCS_DamageFreight)
    End Function

    <Fact>
    Public Async Function LoginRefusesWrongKeysAndPasswordsAndASecondLogin() As Task
        ' Shows the three refusals in turn: an unknown key, a known key with a wrong one-time
        ' password, and a second login with a key whose first connection is still open.
        Await LogIn("no-such-key", expected:=LoginKeyAnswer.WrongKey)
        Await LogIn("key-ben", "000000", LoginKeyAnswer.WrongOneTimePassword)
        Dim ben = Await LogIn("key-ben", "123456")
        Assert.Equal("ben", (Await ben.GetWhoAmI()).Result.User.UserName)

        ' The connection from the successful login is still open here, which is why the same key
        ' and password are now refused.
        Await LogIn("key-ben", "123456", LoginKeyAnswer.KeyIsCurrentlyActive)
    End Function

    <Fact>
    Public Async Function PushedEventsAreRaisedWithTheirValues() As Task
        Dim conn = Await LogIn("key-anna")
        Dim ferry As New TaskCompletionSource(Of String)
        Dim kicked As New TaskCompletionSource(Of String)
        ' All five event values are joined into one string, so a single assertion checks both
        ' their order and their contents.
        AddHandler conn.FerryUsed, Sub(from, [to], value, currency, company) ferry.TrySetResult($"{from}>{[to]} {value} {currency} {company}")
        AddHandler conn.KickedFromServer, Sub(reason) kicked.TrySetResult(reason)

        ' Command returns a report of how many connections received the push; the prefix confirms
        ' that exactly one did.
        Assert.StartsWith("ferry sent to 1", server.Command("ferry anna Calais Dover 300 EUR P&O Ferries"))
        Assert.Equal("Calais>Dover 300 EUR P&O Ferries", Await Within(ferry))
        ' Everything after the user name becomes the kick reason, spaces included.
        server.Command("kick anna Wartungsarbeiten am Server")
        Assert.Equal("Wartungsarbeiten am Server", Await Within(kicked))
    End Function

    ''' <summary>A UI thread's context: runs what is posted to it, in order, on one thread of its own.</summary>
    Private Class OneThreadContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Post only queues the work, and the single thread drains the queue in order, much like a
        ''' UI dispatcher.
        ''' </summary>
        Private ReadOnly queue As New Concurrent.BlockingCollection(Of Action)
        Public ReadOnly Thread As Threading.Thread

        Public Sub New()
            Thread = New Threading.Thread(Sub()
                                              ' The thread installs this context as its own, so
                                              ' awaits inside posted work resume here as well.
                                              SetSynchronizationContext(Me)
                                              For Each work In queue.GetConsumingEnumerable()
                                                  work()
                                              Next
                                          End Sub) With {.IsBackground = True}
            Thread.Start()
        End Sub

        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            queue.Add(Sub() d(state))
        End Sub
    End Class

    <Fact>
    Public Async Function ConnectionLostThenReconnecting() As Task
        ' The context is installed before the connection is created, so the prompt calls it posts
        ' can later be checked to run on ui.Thread.
        Dim ui As New OneThreadContext
        Dim prompts = 0
        ' Continuations run asynchronously so that the test's await does not resume inline on the
        ' UI thread while the prompt is still running.
        Dim askedAgain As New TaskCompletionSource(Of Threading.Thread)(TaskCreationOptions.RunContinuationsAsynchronously)
        Threading.SynchronizationContext.SetSynchronizationContext(ui)
        Dim conn As New APIConnection("key-ben", Function()
                                                     ' The first call comes from the initial login and
                                                     ' the second from the login after reconnecting; both
                                                     ' answer with the accepted password.
                                                     prompts += 1
                                                     If prompts = 2 Then askedAgain.TrySetResult(Threading.Thread.CurrentThread)
                                                     Return Task.FromResult("123456")
                                                 End Function, "127.0.0.1", server.Port)
        Dim states As New List(Of ConnectionState)
        Dim reconnecting As New TaskCompletionSource(Of Boolean)
        AddHandler conn.ConnectionStatusChanged, Sub(state)
                                                     states.Add(state)
                                                     If state = ConnectionState.Reconnecting Then reconnecting.TrySetResult(True)
                                                 End Sub
        Await conn.ConnectAsync()
        Assert.Equal(LoginKeyAnswer.Successful, Await conn.Login())
        ' Kept so that the replacement server listens on the port the connection keeps retrying.
        Dim port = server.Port
        ' Stopping the server drops the connection, which should report Connected, then
        ' ConnectionLost, then Reconnecting, in that order.
        server.Stop()
        Await Within(reconnecting)
        Assert.Equal({ConnectionState.Connected, ConnectionState.ConnectionLost, ConnectionState.Reconnecting}, states.Take(3).ToArray)

        Dim back As New CyroVanServer.Server(dataFile, port)
        back.Start()
        Try
            ' The second prompt must arrive on the UI thread, which shows that the re-login was
            ' posted through the captured context.
            Assert.Same(ui.Thread, Await Within(askedAgain))
            Assert.Equal("ben", (Await conn.GetWhoAmI()).Result.User.UserName)
            ' The reply counts one connection for that user, so the re-login registered exactly
            ' once on the new server.
            Assert.Equal("task sent to 1 connection(s) of ben", back.Command("task ben 1232"))
        Finally
            back.Stop()
        End Try
        Await conn.ExitConnectionAsync()
    End Function

    <Fact>
    Public Sub DriverInfoAppliesChangedParts()
        ' Builds the info from a plain dictionary of part names and string values, parsed into
        ' typed properties.
        Dim info As New DriverInfo(New ConvoyInfo With {.Values = New Dictionary(Of String, String) From {{"State", "KeinAuftrag"}, {"SCS_DamageFreight", "1.5"}}})
        ' RefreshData applies only the parts it is given, so State changes while SCS_DamageFreight
        ' keeps 1.5.
        info.RefreshData(New List(Of ConvoyInfoPart) From {New ConvoyInfoPart With {.Name = "State", .Value = "InFahrt"}})
        Assert.Equal(ConvoyInfoDriveState.InFahrt, info.State)
        Assert.Equal(1.5, info.SCS_DamageFreight)
        ' With no convoy info at all, State falls back to KeinAuftrag.
        Assert.Equal(ConvoyInfoDriveState.KeinAuftrag, New DriverInfo(Nothing).State)
    End Sub

    <Fact>
    Public Sub JSONKeyValueKeepsValuesAndGivesDefaults()
        Dim settings As New ELROREX.CyroVan.API.Helpers.JSONKeyValue("{}")
        ' A missing key yields the supplied default.
        Assert.True(settings.GetValue(Of Boolean)("notificator.windows", True))
        settings.SetValue(Of String)("notificator.apikey", "abc")
        settings.SetValue("server.apiport", 4711)
        Assert.False(settings.GetValue(Of Boolean)("design.expandBranches", False, True, Nothing))

        ' Round-trips through ToJson, so the checks below prove that the string and the integer
        ' survive serialisation.
        Dim reread As New ELROREX.CyroVan.API.Helpers.JSONKeyValue(settings.ToJson)
        Assert.Equal("abc", reread.GetValue(Of String)("notificator.apikey", ""))
        Assert.Equal(4711, reread.GetValue(Of Integer)("server.apiport", 45349))
        ' A default of True still returns False, so the earlier four-argument GetValue call must
        ' have stored False.
        Assert.False(reread.GetValue(Of Boolean)("design.expandBranches", True))
    End Sub

    <Fact>
    Public Sub VisibleIDGroupsThousandsWithApostrophes()
        ' Below a thousand there is no separator; a million gets two apostrophes. Task and
        ' PartialTaskInfo both format this way.
        Assert.Equal("#7", New Speditions.Task With {.ID = 7}.VisibleID)
        Assert.Equal("#1'234'567", New Speditions.PartialTaskInfo With {.ID = 1234567}.VisibleID)
    End Sub

    <Fact>
    Public Async Function CompanyTasksAreFilteredByStartTimeAndDriver() As Task
        Dim conn = Await LogIn("key-anna")

        ' Only tasks whose start time lies in the range are returned; for this data that is 1232
        ' to 1234, in ID order.
        Dim inRange = (Await conn.GetSpedTasks(#12/2/2026#, #12/5/2026#)).Result
        ' The driver filter narrows the range to that driver's tasks, and task 1232 is not among
        ' them.
        Dim ofBen = (Await conn.GetSpedTasks(#12/1/2026#, #12/15/2026#, "ben")).Result
        Dim own = (Await conn.GetUserTasks()).Result

        Assert.Equal({1232, 1233, 1234}, inRange.Select(Function(t) t.ID).ToArray)
        Assert.Equal(8, ofBen.Count)
        Assert.DoesNotContain(ofBen, Function(t) t.ID = 1232)
        Assert.Equal(6, own.Count)
        ' With no arguments GetSpedTasks returns all of the company's tasks.
        Assert.Equal(14, (Await conn.GetSpedTasks()).Result.Count)
    End Function

    <Fact>
    Public Async Function TaskCheckChangesTheTaskAndPushesNewDeductToOtherConnections() As Task
        Dim anna = Await LogIn("key-anna")
        Dim ben = Await LogIn("key-ben", "123456")
        Dim deducted As New TaskCompletionSource(Of Speditions.Task)
        AddHandler ben.NewDeduct, Sub(t) deducted.TrySetResult(t)

        ' Approving a task marks it Cashed and pushes it to the company's other connections as
        ' NewDeduct.
        Assert.Equal(GenericState.Successful, (Await anna.CheckTaskOK(1232)).State)
        ' A failing check stores its reason, which GetTaskDetails returns below.
        Assert.Equal(GenericState.Successful, (Await anna.CheckTaskFail(1239, "Schaden zu hoch")).State)

        Dim pushed = Await Within(deducted)
        Assert.Equal(1232, pushed.ID)
        Assert.Equal(TaskState.Cashed, pushed.State)
        Assert.Equal(TaskState.Cashed, (Await anna.GetTaskDetails(1232)).Result.State)
        Dim failed = (Await anna.GetTaskDetails(1239)).Result
        Assert.Equal(TaskState.Failed, failed.State)
        Assert.Equal("Schaden zu hoch", failed.FailReason)
        ' A task that has already been cashed cannot be approved a second time.
        Assert.Equal(GenericState.Failed, (Await anna.CheckTaskOK(1232)).State)
    End Function

    <Fact>
    Public Async Function OrdersWithoutTheirRightAreRefused() As Task
        Dim ben = Await LogIn("key-ben", "123456")
        Dim branches = (Await ben.GetBranches()).Result
        Dim types = (Await ben.GetTruckTypes()).Result

        ' Each order below is refused with NoRights for this account, and the checks that follow
        ' show that neither the task nor the truck count changed.
        Assert.Equal(GenericState.NoRights, (Await ben.CheckTaskOK(1239)).State)
        Assert.Equal(GenericState.NoRights, (Await ben.SellBranch(branches(2))).State)
        Assert.Equal(GenericState.NoRights, (Await ben.BuyTruck(branches(0), types(0), "B-CV 999", "")).State)
        Assert.Equal(TaskState.Completed, (Await ben.GetTaskDetails(1239)).Result.State)
        Assert.Equal(3, (Await ben.GetTrucks()).Result.Count)
    End Function

    <Fact>
    Public Async Function ScreenshotUploadMarksTheTask() As Task
        Dim conn = Await LogIn("key-anna")
        ' A blank 300×300 bitmap is enough, since only the upload's effect on the task is checked.
        Using image As New System.Drawing.Bitmap(300, 300)
            Assert.Equal(GenericState.Successful, (Await conn.UploadTaskScreen(1236, image)).State)
        End Using
        ' After the upload the task's HasScreenshot reads 1.
        Assert.Equal(1, (Await conn.GetUserTasks()).Result.Single(Function(t) t.ID = 1236).HasScreenshot)
    End Function

    <Fact>
    Public Sub FS19ControllerReadsUsedAndFreeSlots()
        Dim controller As New ELROREX.CyroVan.API.Objects.FS19.FS19Controller
        ' Three slots, of which only the first is used; unused slots still produce entries, so
        ' Slots.Count follows capacity.
        controller.ReadServerXML("<Server game=""Farming Simulator 19""><Slots capacity=""3"" numUsed=""1"">" &
                                 "<Player isUsed=""true"" isAdmin=""true"" uptime=""42"">Bauer Hans</Player>" &
                                 "<Player isUsed=""false""/><Player isUsed=""false""/></Slots></Server>")
        Assert.Equal(3, controller.Slots.Count)
        Assert.Equal("Bauer Hans", controller.Slots(0).Name)
        Assert.True(controller.Slots(0).IsAdmin)
        Assert.Equal(42, controller.Slots(0).Uptime)
        Assert.False(controller.Slots(1).IsUsed)
    End Sub
End Class
