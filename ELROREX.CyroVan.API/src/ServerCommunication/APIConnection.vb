' Keeps one TCP connection to the server, turns each public call into a numbered request frame and
' gives the answer back to the waiting call, while frames the server sends unasked become events.
' Send writes a frame and parks a completion source under its ID; ReadLoop, on its own thread,
' completes that source or hands the frame through Raise to Dispatch. ConnectAsync has to run
' before any request, since Send writes to the stream it opens. When the current connection breaks
' and no exit was asked for, Reconnect connects and logs in again every two seconds until it
' succeeds.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Objects.ChatSystem
Imports ELROREX.CyroVan.API.Objects.Live
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports ELROREX.CyroVan.Protocol
Imports Google.Protobuf
Imports Google.Protobuf.WellKnownTypes
Imports Newtonsoft.Json
Imports Tasks = System.Threading.Tasks

Namespace ServerCommunication
    ''' <summary>The numbers of the orders (requests and pushed events) that client and server exchange.</summary>
    Public Enum ServerOrder
        ''' <summary>
        ''' Values up to 31 are requests sent by the methods here; 100 and up arrive unasked, and
        ''' Dispatch raises the event of the same name for each. The numbers must match the
        ''' server's.
        ''' </summary>
        Login = 1
        WhoAmI = 2
        ActiveUserTasks = 3
        FullConvInfo = 4
        UserNames = 10
        UserTasks = 11
        SpedTasks = 12
        TasksAll = 13
        TaskDetails = 14
        CheckTaskOK = 15
        CheckTaskFail = 16
        UploadTaskScreen = 17
        ChangeBranchComment = 18
        Branches = 19
        Trucks = 20
        TruckTypes = 21
        UserList = 22
        ExpandBranch = 23
        ShrinkBranch = 24
        SellBranch = 25
        BuyTruck = 26
        ChangeTruckDriver = 27
        MoveTruck = 28
        SpedTargets = 29
        UserStats = 30
        SaveGames = 31
        OwnConvoyInfoChanged = 100
        OwnConvoyInfoUpdated = 101
        FerryUsed = 102
        NewDeduct = 103
        NewChatMessage = 104
        OwnTourDeducted = 105
        KickedFromServer = 106
        TaskChanged = 107
    End Enum

    ''' <summary>
    ''' The connection to the CyroVan server: ProtoServerOrder frames, length-delimited, both ways.
    ''' A request carries an ID that its answer repeats (Arguments(0): the answer as JSON); a frame
    ''' without ID is a pushed event with its values as JSON in parameter order.
    ''' </summary>
    Public Class APIConnection
        Private ReadOnly apiKey As String
        ''' <summary>
        ''' Called only when a login answer is OneTimePasswordNeeded, and again on each reconnect
        ''' that gets that answer.
        ''' </summary>
        Private ReadOnly otpPrompt As Func(Of Tasks.Task(Of String))
        Private ReadOnly host As String
        Private ReadOnly port As Integer
        ''' <summary>
        ''' The current connection. ConnectAsync replaces client and stream, and ReadLoop compares
        ''' its own client with this one to know whether the lost connection is still the current
        ''' one.
        ''' </summary>
        Private client As TcpClient
        Private stream As Stream
        ''' <summary>
        ''' Incremented atomically in Send, so the first request gets ID 1 and concurrent calls get
        ''' distinct IDs.
        ''' </summary>
        Private lastID As Long
        ''' <summary>
        ''' Requests waiting for their answer, by ID. Send adds them, and ReadLoop removes one on
        ''' its answer or fails all of them when the connection breaks. Send also locks on it to
        ''' keep frames whole.
        ''' </summary>
        Private ReadOnly pending As New Concurrent.ConcurrentDictionary(Of ULong, Tasks.TaskCompletionSource(Of ProtoServerOrder))
        ''' <summary>
        ''' Set by ExitConnectionAsync and on KickedFromServer, and cleared by ConnectAsync; while
        ''' it is set, a broken connection starts no reconnect and Reconnect's loop stops.
        ''' </summary>
        Private exiting As Boolean
        ''' <summary>Where events are raised: the context of the thread that made the connection (a UI thread), if it has one.</summary>
        Private ReadOnly context As SynchronizationContext = SynchronizationContext.Current

        Public Event ConnectionStatusChanged(newState As ConnectionState)
        Public Event OwnConvoyInfoChanged(changed As ConvoyInfo)
        Public Event OwnConvoyInfoUpdated(changed As List(Of ConvoyInfoPart))
        Public Event FerryUsed(from As String, [to] As String, value As Integer, currency As String, company As String)
        Public Event NewDeduct(task As Task)
        Public Event NewChatMessage(chat As Chat, msg As ChatMessage)
        Public Event OwnTourDeducted(usr As User, task As Task)
        Public Event KickedFromServer(reason As String)
        Public Event TaskChanged(task As Task)

        Public Sub New(apiKey As String, otpPrompt As Func(Of Tasks.Task(Of String)), host As String, port As Integer)
            Me.apiKey = apiKey
            Me.otpPrompt = otpPrompt
            Me.host = host
            Me.port = port
        End Sub

        Public Async Function ConnectAsync() As Tasks.Task
            exiting = False
            ' client and stream change only after the connect succeeds, so a failed attempt leaves
            ' the fields as they were.
            Dim newClient As New TcpClient
            Await newClient.ConnectAsync(host, port)
            client = newClient
            Dim newStream = newClient.GetStream()
            stream = newStream
            ' Each read loop gets its own client and stream, so a loop of a replaced connection
            ' keeps to the old socket; as a background thread it doesn't keep the process alive.
            Call New Thread(Sub() ReadLoop(newClient, newStream)) With {.IsBackground = True}.Start()
            Raise(Sub() RaiseEvent ConnectionStatusChanged(ConnectionState.Connected))
        End Function

        ''' <summary>Sends the API key; when the server asks for a one-time password, asks otpPrompt for it and sends it.</summary>
        Public Async Function Login() As Tasks.Task(Of LoginKeyAnswer)
            ' The login answer is a bare LoginKeyAnswer, not an Answer wrapper.
            Dim answer = Await Request(Of LoginKeyAnswer)(ServerOrder.Login, apiKey)
            If answer = LoginKeyAnswer.OneTimePasswordNeeded Then
                Dim otp = Await otpPrompt()
                ' The retry is a new frame with its own ID that carries the key again plus the
                ' password; protobuf string fields refuse Nothing, hence the empty fallback.
                answer = Await Send(Of LoginKeyAnswer)(New ProtoServerOrder With {.Order = ServerOrder.Login, .OneTimePassword = If(otp, "")}, {apiKey})
            End If
            Return answer
        End Function

        Public Function ExitConnectionAsync() As Tasks.Task
            ' Set before closing, so the read loop, which fails as the socket closes, starts no
            ' reconnect.
            exiting = True
            client?.Close()
            Raise(Sub() RaiseEvent ConnectionStatusChanged(ConnectionState.Disconnected))
            Return Tasks.Task.CompletedTask
        End Function

        Public Function GetWhoAmI() As Tasks.Task(Of Answer(Of WhoAmI))
            Return Request(Of Answer(Of WhoAmI))(ServerOrder.WhoAmI)
        End Function

        Public Function GetActiveUserTasks() As Tasks.Task(Of Answer(Of ActiveUserTasks))
            Return Request(Of Answer(Of ActiveUserTasks))(ServerOrder.ActiveUserTasks)
        End Function

        Public Function GetFullConvInfo() As Tasks.Task(Of Answer(Of ConvoyInfo))
            Return Request(Of Answer(Of ConvoyInfo))(ServerOrder.FullConvInfo)
        End Function

        Public Function GetUserNames(includeOwn As Boolean, onlyWithTasks As Boolean) As Tasks.Task(Of ListAnswer(Of String))
            Return Request(Of ListAnswer(Of String))(ServerOrder.UserNames, includeOwn, onlyWithTasks)
        End Function

        ''' <summary>The own tasks, those started between from and to when both are given.</summary>
        Public Function GetUserTasks(Optional from As Date? = Nothing, Optional [to] As Date? = Nothing) As Tasks.Task(Of ListAnswer(Of PartialTaskInfo))
            Return Request(Of ListAnswer(Of PartialTaskInfo))(ServerOrder.UserTasks, Range(from, [to]))
        End Function

        ''' <summary>The company's tasks, those started between from and to, of the driver username when given.</summary>
        Public Function GetSpedTasks(Optional from As Date? = Nothing, Optional [to] As Date? = Nothing, Optional username As String = Nothing) As Tasks.Task(Of ListAnswer(Of PartialTaskInfo))
            ' The user name follows the range. With dates and a name the arguments are {from, to,
            ' username}; with only a name they are just {username}.
            Dim args = Range(from, [to]).ToList
            If username IsNot Nothing Then args.Add(username)
            Return Request(Of ListAnswer(Of PartialTaskInfo))(ServerOrder.SpedTasks, args.ToArray)
        End Function

        ''' <summary>
        ''' Two dates give {from, to}, anything else an empty array, so a single date is dropped
        ''' rather than sent alone.
        ''' </summary>
        Private Shared Function Range(from As Date?, [to] As Date?) As Object()
            Return If(from.HasValue AndAlso [to].HasValue, New Object() {from.Value, [to].Value}, New Object() {})
        End Function

        Public Function GetTasksAll() As Tasks.Task(Of ListAnswer(Of Task))
            Return Request(Of ListAnswer(Of Task))(ServerOrder.TasksAll)
        End Function

        Public Function GetTaskDetails(id As Integer) As Tasks.Task(Of Answer(Of Task))
            Return Request(Of Answer(Of Task))(ServerOrder.TaskDetails, id)
        End Function

        Public Function CheckTaskOK(id As Integer) As Tasks.Task(Of Answer(Of Task))
            Return Request(Of Answer(Of Task))(ServerOrder.CheckTaskOK, id)
        End Function

        Public Function CheckTaskFail(id As Integer, reason As String) As Tasks.Task(Of Answer(Of Task))
            Return Request(Of Answer(Of Task))(ServerOrder.CheckTaskFail, id, reason)
        End Function

        ''' <summary>Uploads the image, as PNG, as the task's screenshot.</summary>
        Public Function UploadTaskScreen(id As Integer, image As System.Drawing.Image) As Tasks.Task(Of Answer(Of Task))
            Using png As New MemoryStream
                image.Save(png, System.Drawing.Imaging.ImageFormat.Png)
                ' ToArray copies the bytes, and Send packs them before its first await, so closing
                ' the stream at End Using doesn't touch the request.
                Return Request(Of Answer(Of Task))(ServerOrder.UploadTaskScreen, id, png.ToArray)
            End Using
        End Function

        Public Function ChangeBranchComment(branch As Branch, text As String) As Tasks.Task(Of Answer(Of Branch))
            Return Request(Of Answer(Of Branch))(ServerOrder.ChangeBranchComment, branch.ID, text)
        End Function

        Public Function GetBranches() As Tasks.Task(Of ListAnswer(Of Branch))
            Return Request(Of ListAnswer(Of Branch))(ServerOrder.Branches)
        End Function

        Public Function GetTrucks() As Tasks.Task(Of ListAnswer(Of Truck))
            Return Request(Of ListAnswer(Of Truck))(ServerOrder.Trucks)
        End Function

        Public Function GetTruckTypes() As Tasks.Task(Of ListAnswer(Of TruckType))
            Return Request(Of ListAnswer(Of TruckType))(ServerOrder.TruckTypes)
        End Function

        Public Function GetUserList() As Tasks.Task(Of ListAnswer(Of UserLiteInfo))
            Return Request(Of ListAnswer(Of UserLiteInfo))(ServerOrder.UserList)
        End Function

        ''' <summary>Adds two slots to the branch.</summary>
        Public Function ExpandBranch(branch As Branch) As Tasks.Task(Of Answer(Of Branch))
            Return Request(Of Answer(Of Branch))(ServerOrder.ExpandBranch, branch.ID)
        End Function

        ''' <summary>Takes one free slot from the branch.</summary>
        Public Function ShrinkBranch(branch As Branch) As Tasks.Task(Of Answer(Of Branch))
            Return Request(Of Answer(Of Branch))(ServerOrder.ShrinkBranch, branch.ID)
        End Function

        Public Function SellBranch(branch As Branch) As Tasks.Task(Of Answer(Of Branch))
            Return Request(Of Answer(Of Branch))(ServerOrder.SellBranch, branch.ID)
        End Function

        ''' <summary>Buys a truck of the type for the branch; username "" leaves it without driver.</summary>
        Public Function BuyTruck(branch As Branch, type As TruckType, licensePlate As String, username As String) As Tasks.Task(Of Answer(Of Truck))
            Return Request(Of Answer(Of Truck))(ServerOrder.BuyTruck, branch.ID, type.ID, licensePlate, username)
        End Function

        Public Function ChangeTruckDriver(truck As Truck, username As String) As Tasks.Task(Of Answer(Of Truck))
            Return Request(Of Answer(Of Truck))(ServerOrder.ChangeTruckDriver, truck.ID, username)
        End Function

        Public Function MoveTruck(truck As Truck, branch As Branch) As Tasks.Task(Of Answer(Of Truck))
            Return Request(Of Answer(Of Truck))(ServerOrder.MoveTruck, truck.ID, branch.ID)
        End Function

        Public Function GetSpedTargets() As Tasks.Task(Of ListAnswer(Of SpeditionTarget))
            Return Request(Of ListAnswer(Of SpeditionTarget))(ServerOrder.SpedTargets)
        End Function

        Public Function GetUserStats() As Tasks.Task(Of ListAnswer(Of UserStatistic))
            Return Request(Of ListAnswer(Of UserStatistic))(ServerOrder.UserStats)
        End Function

        Public Function GetSaveGames() As Tasks.Task(Of ListAnswer(Of SaveGame))
            Return Request(Of ListAnswer(Of SaveGame))(ServerOrder.SaveGames)
        End Function

#Region "Communication"
        ''' <summary>
        ''' Every public call ends here; the arguments become the frame's Arguments in the order
        ''' given.
        ''' </summary>
        Private Function Request(Of T)(order As ServerOrder, ParamArray args() As Object) As Tasks.Task(Of T)
            Return Send(Of T)(New ProtoServerOrder With {.Order = order}, args)
        End Function

        Private Async Function Send(Of T)(msg As ProtoServerOrder, args() As Object) As Tasks.Task(Of T)
            Dim id = CULng(Interlocked.Increment(lastID))
            msg.ID = id
            ' Packing runs before the request is registered, so an argument Pack can't convert
            ' throws with nothing left pending.
            For Each arg In args
                msg.Arguments.Add(Pack(arg))
            Next
            ' Continuations run asynchronously so that SetResult in ReadLoop doesn't run the
            ' awaiting code on the read thread and stall reading until it finishes.
            Dim answer As New Tasks.TaskCompletionSource(Of ProtoServerOrder)(Tasks.TaskCreationOptions.RunContinuationsAsynchronously)
            ' Registered before writing, so an answer that comes back before the write call
            ' returns is still matched.
            pending(id) = answer
            Try
                ' Writes from concurrent requests are serialized so their length-prefixed frames
                ' never interleave on the stream.
                SyncLock pending
                    msg.WriteDelimitedTo(stream)
                    stream.Flush()
                End SyncLock
            Catch
                ' A failed write leaves no entry behind, and the error goes to the caller.
                pending.TryRemove(id, Nothing)
                Throw
            End Try
            ' Argument 0 of the answer frame holds the result as JSON, which is deserialized as T.
            Return Value(Of T)(Await answer.Task, 0)
        End Function

        Private Shared Function Pack(value As Object) As Any
            ' Checked in order: String, Boolean, Date and byte array each get their own wrapper
            ' type.
            If TypeOf value Is String Then Return Any.Pack(New StringValue With {.Value = value})
            If TypeOf value Is Boolean Then Return Any.Pack(New BoolValue With {.Value = value})
            ' ToUniversalTime gives the Utc kind that Timestamp.FromDateTime requires; a Local or
            ' Unspecified date is taken as local time.
            If TypeOf value Is Date Then Return Any.Pack(Timestamp.FromDateTime(CDate(value).ToUniversalTime()))
            If TypeOf value Is Byte() Then Return Any.Pack(New BytesValue With {.Value = ByteString.CopyFrom(CType(value, Byte()))})
            ' Anything else, such as the Integer IDs, is widened to Int64; a value CLng can't
            ' convert throws here.
            Return Any.Pack(New Int64Value With {.Value = CLng(value)})
        End Function

        Private Shared Function Value(Of T)(msg As ProtoServerOrder, index As Integer) As T
            ' Each value is a StringValue holding JSON. For FerryUsed, a third argument holding
            ' 350 becomes the Integer 350.
            Return JsonConvert.DeserializeObject(Of T)(msg.Arguments(index).Unpack(Of StringValue)().Value)
        End Function

        Private Sub ReadLoop(myClient As TcpClient, myStream As Stream)
            Try
                Do
                    Dim msg = ProtoServerOrder.Parser.ParseDelimitedFrom(myStream)
                    Dim answer As Tasks.TaskCompletionSource(Of ProtoServerOrder) = Nothing
                    ' A frame whose ID has a waiting request is that request's answer. Frames
                    ' without an ID, or with an ID nobody waits for, are treated as events.
                    If msg.ID.HasValue AndAlso pending.TryRemove(msg.ID.Value, answer) Then
                        answer.SetResult(msg)
                    Else
                        If msg.Order = ServerOrder.KickedFromServer Then exiting = True ' the server ends the session: no reconnect
                        ' Events go through Raise, so when there is a context the read loop
                        ' doesn't wait for the handlers.
                        Raise(Sub() Dispatch(msg))
                    End If
                Loop
            Catch ex As Exception
                ' Any error ends the loop, whether the socket closed or a frame won't parse. The
                ' client is closed, and each waiting request fails with an IOException instead of
                ' waiting forever.
                myClient.Close()
                ' Keys is a snapshot, so entries can be removed while looping over it.
                For Each id In pending.Keys
                    Dim answer As Tasks.TaskCompletionSource(Of ProtoServerOrder) = Nothing
                    If pending.TryRemove(id, answer) Then answer.TrySetException(New IOException("Verbindung zum Server verloren.", ex))
                Next
                ' Only the loss of the current client starts Reconnect: not after
                ' ExitConnectionAsync or a kick, and not for a client that Reconnect has already
                ' dropped.
                If Not exiting AndAlso myClient Is client Then Raise(AddressOf Reconnect)
            End Try
        End Sub

        ''' <summary>Raises ConnectionLost, then Reconnecting while it connects and logs in again (on the context, so the prompt is asked there).</summary>
        Private Async Sub Reconnect()
            Raise(Sub() RaiseEvent ConnectionStatusChanged(ConnectionState.ConnectionLost))
            ' Tries until a login succeeds or exiting is set; each attempt's ConnectAsync starts a
            ' new read loop and raises Connected.
            Do Until exiting
                Raise(Sub() RaiseEvent ConnectionStatusChanged(ConnectionState.Reconnecting))
                Try
                    Await ConnectAsync()
                    ' A refused login is handled like a failed connect: the client is dropped and
                    ' the next attempt follows.
                    If Await Login() = LoginKeyAnswer.Successful Then Return
                Catch ex As Exception
                    Trace.TraceWarning("Reconnect failed: {0}", ex.Message)
                End Try
                ' client is cleared before closing, so the read loop of this failed attempt finds
                ' a different client and starts no second Reconnect.
                Dim failed = client
                client = Nothing
                failed?.Close()
                Await Tasks.Task.Delay(2000)
            Loop
        End Sub

        Private Sub Raise(handler As Action)
            ' Handler exceptions are traced and swallowed, so a failing handler, or a frame
            ' Dispatch can't deserialize, doesn't end the read loop or reach the context's thread.
            Dim run As SendOrPostCallback = Sub()
                                                Try
                                                    handler()
                                                Catch ex As Exception
                                                    Trace.TraceError("Error in an event handler: {0}", ex)
                                                End Try
                                            End Sub
            ' Post queues the call and returns at once; without a context the handler runs on the
            ' calling thread, which for events is the read thread.
            If context Is Nothing Then run(Nothing) Else context.Post(run, Nothing)
        End Sub

        Private Sub Dispatch(msg As ProtoServerOrder)
            ' Values are read by index in the order of the event's parameters, e.g. FerryUsed:
            ' from, to, value, currency, company. Orders without a case are ignored.
            Select Case CType(msg.Order, ServerOrder)
                Case ServerOrder.OwnConvoyInfoChanged : RaiseEvent OwnConvoyInfoChanged(Value(Of ConvoyInfo)(msg, 0))
                Case ServerOrder.OwnConvoyInfoUpdated : RaiseEvent OwnConvoyInfoUpdated(Value(Of List(Of ConvoyInfoPart))(msg, 0))
                Case ServerOrder.FerryUsed : RaiseEvent FerryUsed(Value(Of String)(msg, 0), Value(Of String)(msg, 1), Value(Of Integer)(msg, 2), Value(Of String)(msg, 3), Value(Of String)(msg, 4))
                Case ServerOrder.NewDeduct : RaiseEvent NewDeduct(Value(Of Task)(msg, 0))
                Case ServerOrder.NewChatMessage : RaiseEvent NewChatMessage(Value(Of Chat)(msg, 0), Value(Of ChatMessage)(msg, 1))
                Case ServerOrder.OwnTourDeducted : RaiseEvent OwnTourDeducted(Value(Of User)(msg, 0), Value(Of Task)(msg, 1))
                Case ServerOrder.KickedFromServer : RaiseEvent KickedFromServer(Value(Of String)(msg, 0))
                Case ServerOrder.TaskChanged : RaiseEvent TaskChanged(Value(Of Task)(msg, 0))
            End Select
        End Sub
#End Region
    End Class
End Namespace
