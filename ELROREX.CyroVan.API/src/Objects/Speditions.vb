' Data shapes of the company side: places, freight, the company, tasks in full and in list form,
' branches with their trucks and truck types, self-set targets, driver statistics and save games.
' The server's JSON answers fill them by property name, so renaming a property breaks its mapping.
' Task and PartialTaskInfo share one ID format through FormatVisibleID.
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Objects.Users

Namespace Objects.Speditions
    Public Class Country
        Public Property Name As String
    End Class

    Public Class City
        Public Property Name As String
        Public Property Country As Country
    End Class

    Public Class Freight
        Public Property Name As String
    End Class

    Public Class Spedition
        Public Property ID As Integer
        Public Property Name As String
        Public Property IsRealEco As Boolean
    End Class

    ''' <summary>A task (tour) of a driver, with everything the server records about it.</summary>
    Public Class Task
        Public Property ID As Integer
        Public Property User As User
        Public Property StartCity As City
        Public Property DestCity As City
        Public Property Maps As New List(Of String)
        Public Property Freightweight As Double
        Public Property Freight As Freight
        Public Property Currency As String
        Public Property Value As Double
        Public Property Damage As Double
        Public Property Taxes As Double
        Public Property Maintenance As Double
        Public Property Toll As Double
        Public Property Income As Double
        Public Property State As TaskState
        Public Property Starttime As Date
        Public Property Endtime As Date
        Public Property Ferry As Double
        Public Property FerryKM As Double
        Public Property Refuel As Double
        Public Property Boni As Double
        ''' <summary>
        ''' TaskControl shows Endkm minus Startkm as the distance driven, e.g. 10500 to 11200 gives
        ''' 700.
        ''' </summary>
        Public Property Startkm As Double
        Public Property Endkm As Double
        Public Property FuelUsedLi As Double
        Public Property TruckDamage As Double
        Public Property MaxVelocityKMH As Double
        Public Property CargoMarket As Boolean
        Public Property TruckType As TruckType
        Public Property IsDeductable As Boolean
        ''' <summary>1 when a screenshot was uploaded, else 0.</summary>
        Public Property HasScreenshot As Integer
        Public Property FailReason As String

        ''' <summary>"#" and the ID with ' as thousands separator, e.g. #1'234.</summary>
        Public ReadOnly Property VisibleID As String
            Get
                Return FormatVisibleID(ID)
            End Get
        End Property

        ''' <summary>
        ''' Format "#,0" with ' as group separator: 1234567 gives "#1'234'567", 0 gives "#0" because
        ''' the last digit is always written, and -1234 gives "#-1'234". It is Shared and Friend so
        ''' PartialTaskInfo formats its ID the same way.
        ''' </summary>
        Friend Shared Function FormatVisibleID(id As Integer) As String
            Return "#" & id.ToString("#,0", New Globalization.NumberFormatInfo With {.NumberGroupSeparator = "'"})
        End Function
    End Class

    ''' <summary>The short form of a task that the task lists carry.</summary>
    Public Class PartialTaskInfo
        Public Property ID As Integer
        Public Property State As TaskState
        Public Property IsDeductable As Boolean
        ''' <summary>
        ''' Same 1-or-0 flag as Task.HasScreenshot.
        ''' </summary>
        Public Property HasScreenshot As Integer
        ''' <summary>
        ''' Start and Dest are plain text here, where Task carries City objects.
        ''' </summary>
        Public Property Start As String
        Public Property Dest As String

        Public ReadOnly Property VisibleID As String
            Get
                Return Task.FormatVisibleID(ID)
            End Get
        End Property
    End Class

    Public Class ActiveUserTasks
        Public Property ActTask As Task
    End Class

    Public Class Branch
        Public Property ID As Integer
        Public Property City As City
        Public Property Size As Integer
        Public Property TruckCount As Integer
        ''' <summary>
        ''' Defaults to empty text, so a Branch made in code, or from JSON without a comment, holds
        ''' "" rather than Nothing.
        ''' </summary>
        Public Property Comment As String = ""
    End Class

    Public Class TruckType
        Public Property ID As Integer
        Public Property Manufactor As String
        Public Property Model As String

        ''' <summary>
        ''' Manufacturer and model joined by a space; a Nothing part concatenates as empty, so a
        ''' type with only a model gives " Model".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Manufactor & " " & Model
        End Function
    End Class

    Public Class Truck
        Public Property ID As Integer
        Public Property BranchID As Integer
        Public Property LicensePlate As String
        Public Property Type As TruckType
        ''' <summary>
        ''' The driver in short form, whose ToString gives the user name.
        ''' </summary>
        Public Property User As UserLiteInfo
    End Class

    ''' <summary>A target the company set itself, e.g. kilometres in a month, and how far it got.</summary>
    Public Class SpeditionTarget
        Public Property Name As String
        Public Property Target As Double
        Public Property Reached As Double
    End Class

    ''' <summary>A driver's totals over the company's cashed tasks.</summary>
    Public Class UserStatistic
        Public Property UserName As String
        Public Property Tasks As Integer
        Public Property Kilometers As Double
        Public Property Income As Double
    End Class

    Public Class SaveGame
        Public Property ID As Integer
        Public Property Name As String
        Public Property Game As String
        Public Property Uploaded As Date
    End Class
End Namespace
