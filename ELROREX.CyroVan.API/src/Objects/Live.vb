' Holds a driver's live telemetry as name-to-text pairs. ConvoyInfo is the full set and
' ConvoyInfoPart one changed pair. DriverInfo keeps its own copy, which RefreshData overwrites
' part by part and typed properties read.
Imports System.Globalization
Imports ELROREX.CyroVan.API.Enums

Namespace Objects.Live
    ''' <summary>A driver's live data (telemetry values by name, e.g. State, SCS_DamageFreight).</summary>
    Public Class ConvoyInfo
        Public Property UserName As String
        Public Property Values As New Dictionary(Of String, String)
    End Class

    ''' <summary>One changed value of a driver's live data.</summary>
    Public Class ConvoyInfoPart
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>The own live data, kept current by applying the changed parts.</summary>
    Public Class DriverInfo
        Public ReadOnly Property Values As Dictionary(Of String, String)

        Public Sub New(info As ConvoyInfo)
            ' The dictionary is copied, so later refreshes leave the passed ConvoyInfo alone; a
            ' Nothing info or Values gives an empty one.
            Values = New Dictionary(Of String, String)(If(info?.Values, New Dictionary(Of String, String)))
        End Sub

        Public Sub RefreshData(parts As List(Of ConvoyInfoPart))
            For Each part In parts
                Values(part.Name) = part.Value
            Next
        End Sub

        Public ReadOnly Property State As ConvoyInfoDriveState
            Get
                ' A missing State reads as KeinAuftrag; Enum.Parse is case-sensitive and throws on
                ' a name that isn't a member.
                Return [Enum].Parse(GetType(ConvoyInfoDriveState), Read("State", "KeinAuftrag"))
            End Get
        End Property

        Public ReadOnly Property SCS_DamageFreight As Double
            Get
                ' Invariant culture, so "0.25" reads as 0.25 whatever the machine's culture; a
                ' missing value is 0.
                Return Double.Parse(Read("SCS_DamageFreight", "0"), CultureInfo.InvariantCulture)
            End Get
        End Property

        Private Function Read(name As String, fallback As String) As String
            Dim value As String = Nothing
            Return If(Values.TryGetValue(name, value), value, fallback)
        End Function
    End Class
End Namespace
