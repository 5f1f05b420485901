' Stand-in for the CyroVan server, the game's company server: a plain replacement so that the client
' API, the Notificator and the client run here, not the server itself. It speaks the API's protocol
' (ProtoServerOrder frames, answers as JSON), answers from its data file (data.json) and changes that
' data on the changing orders. Events typed on its console go to the connections of the user named.
' Every account is without Plus (a paid subscription): no data or setting gives it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Objects.ChatSystem
Imports ELROREX.CyroVan.API.Objects.Live
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports ELROREX.CyroVan.Protocol
Imports Google.Protobuf
Imports Google.Protobuf.WellKnownTypes
Imports Newtonsoft.Json

Public Class Account
    Public Property ApiKey As String
    Public Property OneTimePassword As String = ""
    Public Property User As User
    Public Property Rights As New List(Of String)
End Class

Public Class ServerData
    Public Property Spedition As Spedition
    Public Property Users As New List(Of Account)
    Public Property Tasks As New List(Of Task)
    Public Property ConvoyInfos As New List(Of ConvoyInfo)
    Public Property Chats As New List(Of Chat)
    Public Property Branches As New List(Of Branch)
    Public Property Trucks As New List(Of Truck)
    Public Property TruckTypes As New List(Of TruckType)
    Public Property SpedTargets As New List(Of SpeditionTarget)
    Public Property SaveGames As New List(Of SaveGame)
End Class

Public Class Server
    Public Const Usage As String = "Events: ferry <user> <from> <to> <value> <currency> <company> | deduct <user> <taskid> | " &
        "chat <user> <chatid> <sender> <message> | tourdeducted <user> <taskid> | kick <user> <reason> | convoy <user> | " &
        "convoyupdate <user> <name> <value> | task <user> <taskid> | quit"

    Private Class Session
        Public Client As TcpClient
        Public Account As Account
    End Class

    Public ReadOnly Data As ServerData
    Private ReadOnly listener As TcpListener
    Private ReadOnly sessions As New List(Of Session)

    Public Sub New(dataFile As String, port As Integer)
        Data = JsonConvert.DeserializeObject(Of ServerData)(File.ReadAllText(dataFile))
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Call New Threading.Thread(Sub()
                                      Try
                                          Do
                                              Dim session As New Session With {.Client = listener.AcceptTcpClient()}
                                              SyncLock sessions
                                                  sessions.Add(session)
                                              End SyncLock
                                              Call New Threading.Thread(Sub() Serve(session)) With {.IsBackground = True}.Start()
                                          Loop
                                      Catch ex As SocketException
                                      End Try
                                  End Sub) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>Stops listening and closes every connection.</summary>
    Public Sub [Stop]()
        listener.Stop()
        SyncLock sessions
            sessions.ForEach(Sub(s) s.Client.Close())
        End SyncLock
    End Sub

    Private Sub Serve(session As Session)
        Try
            Do
                Dim msg = ProtoServerOrder.Parser.ParseDelimitedFrom(session.Client.GetStream())
                Dim answer As Object
                SyncLock Data
                    answer = Handle(session, msg)
                End SyncLock
                Send(session, msg.Order, msg.ID, answer)
            Loop
        Catch ex As Exception
        Finally
            SyncLock sessions
                sessions.Remove(session)
            End SyncLock
            session.Client.Close()
        End Try
    End Sub

    Private Sub Send(session As Session, order As Integer, id As ULong?, ParamArray values() As Object)
        Dim msg As New ProtoServerOrder With {.Order = order, .ID = id}
        For Each value In values
            msg.Arguments.Add(Any.Pack(New StringValue With {.Value = JsonConvert.SerializeObject(value)}))
        Next
        Try
            SyncLock session
                msg.WriteDelimitedTo(session.Client.GetStream())
            End SyncLock
        Catch ex As Exception
            ' the connection went away
        End Try
    End Sub

    ''' <summary>Pushes an event to every connection logged in as username; returns how many.</summary>
    Private Function Push(username As String, order As ServerOrder, ParamArray values() As Object) As Integer
        Return Push(Function(s) s.Account?.User.UserName = username, order, values)
    End Function

    ''' <summary>Pushes an event to every connection that target picks; returns how many.</summary>
    Private Function Push(target As Func(Of Session, Boolean), order As ServerOrder, values() As Object) As Integer
        Dim targets As List(Of Session)
        SyncLock sessions
            targets = sessions.Where(target).ToList
        End SyncLock
        targets.ForEach(Sub(s) Send(s, order, Nothing, values))
        Return targets.Count
    End Function

    Private Function Login(session As Session, msg As ProtoServerOrder) As LoginKeyAnswer
        Dim account = Data.Users.FirstOrDefault(Function(a) a.ApiKey = Str(msg, 0))
        If account Is Nothing Then Return LoginKeyAnswer.WrongKey
        SyncLock sessions
            If sessions.Any(Function(s) s IsNot session AndAlso s.Account Is account) Then Return LoginKeyAnswer.KeyIsCurrentlyActive
        End SyncLock
        If account.OneTimePassword <> "" Then
            If msg.OneTimePassword Is Nothing Then Return LoginKeyAnswer.OneTimePasswordNeeded
            If msg.OneTimePassword <> account.OneTimePassword Then Return LoginKeyAnswer.WrongOneTimePassword
        End If
        session.Account = account
        Return LoginKeyAnswer.Successful
    End Function

    Private Function Handle(session As Session, msg As ProtoServerOrder) As Object
        Dim order = CType(msg.Order, ServerOrder)
        If order = ServerOrder.Login Then Return Login(session, msg)
        Dim account = session.Account
        If account Is Nothing Then Return Reply(GenericState.NoRights, Nothing)
        Dim own = account.User.UserName
        Select Case order
            Case ServerOrder.WhoAmI
                Return Ok(New WhoAmI With {.User = account.User, .Spedition = Data.Spedition, .Rights = New Rights With {.Names = account.Rights.Where(Function(r) r <> "plus").ToList}})
            Case ServerOrder.ActiveUserTasks
                Return Ok(New ActiveUserTasks With {.ActTask = Data.Tasks.FirstOrDefault(Function(t) DriverOf(t) = own AndAlso (t.State = TaskState.Indrive OrElse t.State = TaskState.Paused))})
            Case ServerOrder.FullConvInfo
                Return Ok(Data.ConvoyInfos.FirstOrDefault(Function(c) c.UserName = own))
            Case ServerOrder.UserNames
                Return Ok(Data.Users.Select(Function(a) a.User.UserName).Where(Function(n) (Bool(msg, 0) OrElse n <> own) AndAlso (Not Bool(msg, 1) OrElse Data.Tasks.Any(Function(t) DriverOf(t) = n))).ToList)
            Case ServerOrder.UserTasks
                Return Ok(Filter(msg, Data.Tasks.Where(Function(t) DriverOf(t) = own)).Select(AddressOf ToPartial).ToList)
            Case ServerOrder.SpedTasks
                Return Ok(Filter(msg, Data.Tasks).Select(AddressOf ToPartial).ToList)
            Case ServerOrder.TasksAll
                Return Ok(Data.Tasks)
            Case ServerOrder.TaskDetails
                Return Found(FindTask(msg))
            Case ServerOrder.CheckTaskOK, ServerOrder.CheckTaskFail
                If Not account.Rights.Contains("tourcheck.view") Then Return Reply(GenericState.NoRights, Nothing)
                Dim task = FindTask(msg)
                If task Is Nothing OrElse Not task.IsDeductable Then Return Reply(GenericState.Failed, task)
                task.IsDeductable = False
                If order = ServerOrder.CheckTaskFail Then
                    task.State = TaskState.Failed
                    task.FailReason = Str(msg, 1)
                Else
                    task.State = TaskState.Cashed
                    Push(Function(s) s.Account IsNot Nothing, ServerOrder.NewDeduct, {task})
                    Push(DriverOf(task), ServerOrder.OwnTourDeducted, task.User, task)
                End If
                Return Ok(task)
            Case ServerOrder.UploadTaskScreen
                Dim task = FindTask(msg)
                If task Is Nothing OrElse msg.Arguments(1).Unpack(Of BytesValue)().Value.Length = 0 Then Return Reply(GenericState.Failed, task)
                task.HasScreenshot = 1
                Return Ok(task)
            Case ServerOrder.Branches
                Return Ok(Data.Branches.Select(AddressOf WithCount).ToList)
            Case ServerOrder.Trucks
                Return Ok(Data.Trucks)
            Case ServerOrder.TruckTypes
                Return Ok(Data.TruckTypes)
            Case ServerOrder.UserList
                Return Ok(Data.Users.Select(Function(a) Lite(a.User.UserName)).ToList)
            Case ServerOrder.SpedTargets
                Return Ok(Data.SpedTargets)
            Case ServerOrder.SaveGames
                Return Ok(Data.SaveGames)
            Case ServerOrder.UserStats
                Return Ok(Data.Users.Select(Function(a)
                                                Dim cashed = Data.Tasks.Where(Function(t) DriverOf(t) = a.User.UserName AndAlso t.State = TaskState.Cashed).ToList
                                                Return New UserStatistic With {.UserName = a.User.UserName, .Tasks = cashed.Count, .Kilometers = cashed.Sum(Function(t) t.Endkm - t.Startkm), .Income = cashed.Sum(Function(t) t.Income)}
                                            End Function).ToList)
        End Select
        Return HandleFleet(account, order, msg)
    End Function

    ''' <summary>The orders on branches and trucks.</summary>
    Private Function HandleFleet(account As Account, order As ServerOrder, msg As ProtoServerOrder) As Object
        Dim branch = Data.Branches.FirstOrDefault(Function(b) b.ID = Num(msg, If(order = ServerOrder.MoveTruck, 1, 0)))
        Dim truck = Data.Trucks.FirstOrDefault(Function(t) t.ID = Num(msg, 0))
        Select Case order
            Case ServerOrder.ChangeBranchComment
                If branch Is Nothing Then Exit Select
                branch.Comment = Str(msg, 1)
                Return Ok(WithCount(branch))
            Case ServerOrder.ExpandBranch
                If branch Is Nothing Then Exit Select
                branch.Size += 2
                Return Ok(WithCount(branch))
            Case ServerOrder.ShrinkBranch
                If branch Is Nothing OrElse branch.Size <= 1 OrElse WithCount(branch).TruckCount >= branch.Size Then Exit Select
                branch.Size -= 1
                Return Ok(WithCount(branch))
            Case ServerOrder.SellBranch
                If Not account.Rights.Contains("branch.sellBranch") Then Return Reply(GenericState.NoRights, Nothing)
                If branch Is Nothing OrElse WithCount(branch).TruckCount > 0 Then Exit Select
                Data.Branches.Remove(branch)
                Return Ok(branch)
            Case ServerOrder.BuyTruck
                If Not account.Rights.Contains("branch.buyTruck") Then Return Reply(GenericState.NoRights, Nothing)
                Dim type = Data.TruckTypes.FirstOrDefault(Function(t) t.ID = Num(msg, 1))
                If branch Is Nothing OrElse type Is Nothing OrElse WithCount(branch).TruckCount >= branch.Size Then Exit Select
                truck = New Truck With {.ID = Data.Trucks.Select(Function(t) t.ID).DefaultIfEmpty(0).Max + 1, .BranchID = branch.ID, .LicensePlate = Str(msg, 2), .Type = type, .User = Lite(Str(msg, 3))}
                Data.Trucks.Add(truck)
                Return Ok(truck)
            Case ServerOrder.ChangeTruckDriver
                If truck Is Nothing Then Exit Select
                truck.User = Lite(Str(msg, 1))
                Return Ok(truck)
            Case ServerOrder.MoveTruck
                If truck Is Nothing OrElse branch Is Nothing OrElse WithCount(branch).TruckCount >= branch.Size Then Exit Select
                truck.BranchID = branch.ID
                Return Ok(truck)
        End Select
        Return Reply(GenericState.Failed, Nothing)
    End Function

    ''' <summary>Tasks started between the two Timestamps and of the driver named by a string, where the request has them.</summary>
    Private Function Filter(msg As ProtoServerOrder, tasks As IEnumerable(Of Task)) As IEnumerable(Of Task)
        If msg.Arguments.Count >= 2 AndAlso msg.Arguments(0).Is(Timestamp.Descriptor) Then
            Dim from = msg.Arguments(0).Unpack(Of Timestamp)().ToDateTime()
            Dim [to] = msg.Arguments(1).Unpack(Of Timestamp)().ToDateTime()
            tasks = tasks.Where(Function(t) t.Starttime.ToUniversalTime() >= from AndAlso t.Starttime.ToUniversalTime() < [to])
        End If
        Dim driver = msg.Arguments.LastOrDefault(Function(a) a.Is(StringValue.Descriptor))
        If driver IsNot Nothing Then tasks = tasks.Where(Function(t) DriverOf(t) = driver.Unpack(Of StringValue)().Value)
        Return tasks
    End Function

    Private Shared Function Reply(state As GenericState, result As Object) As Answer(Of Object)
        Return New Answer(Of Object) With {.State = state, .Result = result}
    End Function

    Private Shared Function Ok(result As Object) As Answer(Of Object)
        Return Reply(GenericState.Successful, result)
    End Function

    Private Shared Function Found(result As Object) As Answer(Of Object)
        Return Reply(If(result Is Nothing, GenericState.NotFound, GenericState.Successful), result)
    End Function

    Private Shared Function Str(msg As ProtoServerOrder, index As Integer) As String
        Return msg.Arguments(index).Unpack(Of StringValue)().Value
    End Function

    Private Shared Function Num(msg As ProtoServerOrder, index As Integer) As Long
        Return If(msg.Arguments.Count > index AndAlso msg.Arguments(index).Is(Int64Value.Descriptor), msg.Arguments(index).Unpack(Of Int64Value)().Value, 0)
    End Function

    Private Shared Function Bool(msg As ProtoServerOrder, index As Integer) As Boolean
        Return msg.Arguments(index).Unpack(Of BoolValue)().Value
    End Function

    Private Shared Function DriverOf(task As Task) As String
        Return task.User?.UserName
    End Function

    Private Function FindTask(msg As ProtoServerOrder) As Task
        Return Data.Tasks.FirstOrDefault(Function(t) t.ID = Num(msg, 0))
    End Function

    Private Function Lite(username As String) As UserLiteInfo
        Return Data.Users.Where(Function(a) a.User.UserName = username).Select(Function(a) New UserLiteInfo With {.ID = a.User.ID, .UserName = username}).FirstOrDefault
    End Function

    Private Function WithCount(branch As Branch) As Branch
        branch.TruckCount = Data.Trucks.Where(Function(t) t.BranchID = branch.ID).Count
        Return branch
    End Function

    Private Shared Function ToPartial(task As Task) As PartialTaskInfo
        Return New PartialTaskInfo With {.ID = task.ID, .State = task.State, .IsDeductable = task.IsDeductable, .HasScreenshot = task.HasScreenshot, .Start = task.StartCity?.Name, .Dest = task.DestCity?.Name}
    End Function

    ''' <summary>Pushes the event typed on the console (see Usage); returns what happened.</summary>
    Public Function Command(line As String) As String
        Dim w = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim rest = Function(i As Integer) String.Join(" ", w.Skip(i))
        Dim task = Function(i As Integer) Data.Tasks.First(Function(t) t.ID = CInt(w(i)))
        Dim count As Integer
        Try
            SyncLock Data
                Select Case w(0)
                    Case "ferry" : count = Push(w(1), ServerOrder.FerryUsed, w(2), w(3), CInt(w(4)), w(5), rest(6))
                    Case "deduct" : count = Push(w(1), ServerOrder.NewDeduct, task(2))
                    Case "chat" : count = Push(w(1), ServerOrder.NewChatMessage, Data.Chats.First(Function(c) c.ID = CInt(w(2))), New ChatMessage With {.Sender = Data.Users.First(Function(a) a.User.UserName = w(3)).User, .Message = rest(4)})
                    Case "tourdeducted" : count = Push(w(1), ServerOrder.OwnTourDeducted, task(2).User, task(2))
                    Case "kick"
                        count = Push(w(1), ServerOrder.KickedFromServer, rest(2))
                        SyncLock sessions
                            sessions.Where(Function(s) s.Account?.User.UserName = w(1)).ToList.ForEach(Sub(s) s.Client.Close())
                        End SyncLock
                    Case "convoy" : count = Push(w(1), ServerOrder.OwnConvoyInfoChanged, Data.ConvoyInfos.First(Function(c) c.UserName = w(1)))
                    Case "convoyupdate"
                        Data.ConvoyInfos.First(Function(c) c.UserName = w(1)).Values(w(2)) = rest(3)
                        count = Push(w(1), ServerOrder.OwnConvoyInfoUpdated, New List(Of ConvoyInfoPart) From {New ConvoyInfoPart With {.Name = w(2), .Value = rest(3)}})
                    Case "task" : count = Push(w(1), ServerOrder.TaskChanged, task(2))
                    Case Else : Return Usage
                End Select
            End SyncLock
        Catch ex As Exception
            Return Usage
        End Try
        Return $"{w(0)} sent to {count} connection(s) of {w(1)}"
    End Function
End Class

Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 45349)
        Dim dataFile = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json"))
        Dim server As New Server(dataFile, port)
        server.Start()
        Console.WriteLine($"CyroVan server stand-in on 127.0.0.1:{server.Port}, data {dataFile}")
        Console.WriteLine(Server.Usage)
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing OrElse line.Trim = "quit" Then Exit Do
            If line.Trim <> "" Then Console.WriteLine(server.Command(line))
        Loop
        server.Stop()
    End Sub
End Module
