' State codes for answers, logins, the connection, a driver's drive state and tasks, shared by the
' API's objects, events and the clients.
Namespace Enums
    Public Enum GenericState
        Successful = 0
        Failed = 1
        NoRights = 2
        NotFound = 3
    End Enum

    Public Enum LoginKeyAnswer
        Successful = 0
        WrongKey = 1
        KeyIsCurrentlyActive = 2
        OneTimePasswordNeeded = 3
        WrongOneTimePassword = 4
    End Enum

    Public Enum ConnectionState
        Connected = 0
        ConnectionLost = 1
        Reconnecting = 2
        Disconnected = 3
    End Enum

    ''' <summary>
    ''' DriverInfo.State parses these member names from text, so the German names have to stay
    ''' exactly as the live data writes them.
    ''' </summary>
    Public Enum ConvoyInfoDriveState
        KeinAuftrag = 0
        InFahrt = 1
        Pausiert = 2
    End Enum

    Public Enum TaskState
        Indrive = 0
        Completed = 1
        Cashed = 2
        Failed = 3
        Admin = 4
        Paused = 5
        Cancelled = 6
    End Enum
End Namespace
