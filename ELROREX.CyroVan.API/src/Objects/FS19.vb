Namespace Objects.FS19
    ''' <summary>One player slot of a Farming Simulator 19 dedicated server.</summary>
    Public Class FS19Slot
        Public Property IsUsed As Boolean
        Public Property IsAdmin As Boolean
        Public Property Uptime As Integer
        Public Property Name As String
    End Class

    ''' <summary>Reads a FS19 dedicated server's stats feed (feed/dedicated-server-stats.xml).</summary>
    Public Class FS19Controller
        Public Property Slots As New List(Of FS19Slot)

        ''' <summary>Reads the Player entries of the feed's Slots into Slots, used and free.</summary>
        Public Sub ReadServerXML(xml As String)
            Slots = XElement.Parse(xml).Elements("Slots").Elements("Player").Select(
                Function(p) New FS19Slot With {
                    .IsUsed = If(CType(p.Attribute("isUsed"), Boolean?), False),
                    .IsAdmin = If(CType(p.Attribute("isAdmin"), Boolean?), False),
                    .Uptime = If(CType(p.Attribute("uptime"), Integer?), 0),
                    .Name = p.Value.Trim}).ToList
        End Sub
    End Class
End Namespace
