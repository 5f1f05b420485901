' Displays one branch of a spedition as a WPF control, with its header, slot count, comment, a
' truck purchase form and a grid of TruckControl children. The constructor stores the parent
' window and reads the expander setting, then hands the data to RefreshInfo, which can be called
' again to redraw with fresh data. The expand, shrink, delete and buy buttons do not contact the
' server themselves; they raise events for the owner to handle. Saving the comment calls the
' connection directly, and both it and truck changes are reported through DataChanged. ApplyFilter
' hides non-matching trucks, and RefreshInfo reapplies the last filter after each rebuild.
Imports System.Windows
Imports ELROREX.CyroVan.API.Objects.Speditions

Namespace Controls.Spedition
''' <summary>
''' Interaktionslogik für Branch.xaml
''' </summary>
Public Class Branch

    ''' <summary>
    ''' Parent window, used for rights checks, the WhoAmI answer and the server connection.
    ''' </summary>
    Dim par As MainWindow
    ' Events
    Event ExpandBranch(ByVal bI As API.Objects.Speditions.Branch)
    Event ShrinkBranch(ByVal bI As API.Objects.Speditions.Branch)
    Event DeleteBranch(ByVal bI As API.Objects.Speditions.Branch)
    Event DataChanged()
    ''' <summary>
    ''' The username is an empty string when the empty entry is chosen in the user list.
    ''' </summary>
    Event BuyTruck(ByVal bI As API.Objects.Speditions.Branch, ByVal tt As TruckType, licenseplate As String, ByVal username As String)


    ''' <summary>
    ''' Instanziiert eine neue Branch-WPF
    ''' </summary>
    ''' <param name="par">Referenz auf das elternelement</param>
    ''' <param name="bI">Zu visualisierender Standort</param>
    ''' <param name="tIs">Auf dem Standort befindliche LKW</param>
    Public Sub New(ByVal par As MainWindow, ByVal bI As API.Objects.Speditions.Branch, ByVal tIs As List(Of Truck), userlist As API.ServerCommunication.Answers.ListAnswer(Of API.Objects.Users.UserLiteInfo), money As Boolean, ByVal trucktypes As List(Of TruckType), branchList As List(Of API.Objects.Speditions.Branch))


        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.par = par

        EXP_branch.IsExpanded = My.Application.Settings.GetValue(Of Boolean)("design.expandBranches", True, False, Nothing)
        RefreshInfo(bI, tIs, userlist, money, trucktypes, branchList)
        ' The monthly surcharge shown depends only on whether the own spedition uses IsRealEco.
        CMD_extend.ToolTip = $"50.000 (+ {If(par.WhoAmI.Result.Spedition.IsRealEco, "522/M.", "1.644/M.")}) €/$"
    End Sub

    Public Sub RefreshInfo(ByVal bI As API.Objects.Speditions.Branch, ByVal tIs As List(Of Truck), userlist As API.ServerCommunication.Answers.ListAnswer(Of API.Objects.Users.UserLiteInfo), money As Boolean, ByVal trucktypes As List(Of TruckType), branchList As List(Of API.Objects.Speditions.Branch))
        ' The comment suffix is added only when the comment is non-empty, e.g. 3 trucks on 4 slots
        ' give "3/4".
        EXP_branch.Header = GetLocale("spedition.branch.header", bI.ID.ToString, bI.City.Name, bI.City.Country.Name & ", " & bI.TruckCount & "/" & bI.Size & If(bI.Comment <> "", " - " & bI.Comment, ""))
        LBL_size.Content = GetLocale("spedition.branch.size", bI.TruckCount.ToString, bI.Size.ToString)

        ' Kept in fields so that the click handlers act on the data from the latest refresh.
        Me.bi = bI
        Me.trucks = tIs

        ' Extending is offered only while the branch has fewer than 18 slots.
        If bI.Size < 18 Then
            CMD_extend.Visibility = Visibility.Visible
        Else
            CMD_extend.Visibility = Visibility.Collapsed
        End If
        ' Shrinking needs more than one slot and at least one free slot, e.g. 3 trucks on 4 slots
        ' shows it, 4 on 4 hides it.
        If bI.Size > 1 AndAlso bI.TruckCount < bI.Size Then
            CMD_shrink.Visibility = Visibility.Visible
        Else
            CMD_shrink.Visibility = Visibility.Collapsed
        End If
        ' Deleting is offered only for an empty branch, and buying is hidden once every slot is
        ' taken.
        If bI.TruckCount = 0 Then
            CMD_delete.Visibility = Visibility.Visible
            EXP_buy.Visibility = Visibility.Visible
        ElseIf bI.TruckCount = bI.Size Then
            CMD_delete.Visibility = Visibility.Collapsed
            EXP_buy.Visibility = Visibility.Collapsed
        Else
            CMD_delete.Visibility = Visibility.Collapsed
            EXP_buy.Visibility = Visibility.Visible
        End If

        TXT_comment.Text = bI.Comment

        ' Sorts the caller's list in place by its text form.
        trucktypes.Sort(Function(x, y) x.ToString.CompareTo(y.ToString))

        CMB_type.ItemsSource = trucktypes

        ' Rechte-Checking
        CMD_delete.IsEnabled = par.MyRights.HasRight("branch.sellBranch")
        ' The SelectionChanged handler can disable this again until a type and a plate are given.
        CMD_buy_truck.IsEnabled = par.MyRights.HasRight("branch.buyTruck")

        ' The leading Nothing entry lets a truck be bought without a user.
        Dim ulNull As New List(Of API.Objects.Users.UserLiteInfo) From {Nothing}
        ulNull.AddRange(userlist.Result)

        CMB_user.ItemsSource = ulNull

        ' Truck controls are rebuilt on every refresh, and each one forwards its DataChanged
        ' through this control.
        UG_trucks.Children.Clear()
        If tIs.Count > 0 Then
            EXP_trucks.Visibility = Visibility.Visible
            For Each l In tIs
                Dim bt As New TruckControl(l, par, userlist, branchList)
                AddHandler bt.DataChanged, AddressOf DataChangedRaiser
                UG_trucks.Children.Add(bt)
            Next
        Else
            EXP_trucks.Visibility = Visibility.Collapsed
        End If

        ' Reapplying the stored filter keeps the current search after the data is redrawn.
        ApplyFilter(lastFilter)
    End Sub

    Private Sub DataChangedRaiser()
        RaiseEvent DataChanged()
    End Sub

    Public bi As API.Objects.Speditions.Branch
    Public trucks As List(Of Truck)

    ''' <summary>
    ''' Fügt zwei Slots hinzu
    ''' </summary>
    Private Sub CMD_extend_Click(sender As Object, e As RoutedEventArgs) Handles CMD_extend.Click
        RunAndDisable(CMD_extend, Sub() RaiseEvent ExpandBranch(Me.bi))
    End Sub
    ''' <summary>
    ''' Reißt einen Standort ab.
    ''' </summary>
    Private Sub CMD_delete_Click(sender As Object, e As RoutedEventArgs) Handles CMD_delete.Click
        RunAndDisable(CMD_delete, Sub() RaiseEvent DeleteBranch(Me.bi))
    End Sub

    ''' <summary>
    ''' Runs for both type changes and plate edits, so the buy button follows both inputs.
    ''' </summary>
    Private Sub CMB_type_SelectionChanged() Handles CMB_type.SelectionChanged, TXT_licenseplate.TextChanged
        If CMB_type.SelectedItem Is Nothing Or TXT_licenseplate.Text = "" Then
            CMD_buy_truck.IsEnabled = False
            Return
        End If
        CMD_buy_truck.IsEnabled = par.MyRights.HasRight("branch.buyTruck")
    End Sub

    ''' <summary>
    ''' Kauft einen LKW
    ''' </summary>
    Private Sub CMD_buy_truck_Click(sender As Object, e As RoutedEventArgs) Handles CMD_buy_truck.Click
        Dim user As API.Objects.Users.UserLiteInfo = CMB_user.SelectedItem
        ' The Nothing entry is part of the user list, so buying without a user passes this check.
        If CMB_type.Items.Contains(CMB_type.SelectedItem) And
                TXT_licenseplate.Text.Length > 0 And
                CMB_user.Items.Contains(CMB_user.SelectedItem) Then
            RunAndDisable(CMD_buy_truck, Sub() RaiseEvent BuyTruck(Me.bi, CMB_type.SelectedItem, TXT_licenseplate.Text, If(user Is Nothing, "", user.UserName)))
        End If
    End Sub

    Private Sub CMD_shrink_Click(sender As Object, e As RoutedEventArgs) Handles CMD_shrink.Click
        RunAndDisable(CMD_shrink, Sub() RaiseEvent ShrinkBranch(Me.bi))
    End Sub

    Private Sub UG_trucks_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles UG_trucks.SizeChanged
        ' Fits one column per 400 pixels, e.g. 1300 pixels give 3.25, which becomes 3 columns.
        UG_trucks.Columns = UG_trucks.ActualWidth / 400
    End Sub

    Private lastFilter As String
    Public Sub ApplyFilter(text As String)
        Dim count As Integer = 0
        For Each c As TruckControl In UG_trucks.Children
            ' Matching ignores case. A truck without a user can still match on manufacturer or
            ' model.
            If text Is Nothing OrElse text.Length = 0 OrElse
            (c.ti.User?.UserName.ToLower.Contains(text.ToLower) OrElse c.ti.Type.Manufactor.ToLower.Contains(text.ToLower) OrElse c.ti.Type.Model.ToLower.Contains(text.ToLower)) Then
                c.Visibility = Visibility.Visible
                count += 1
            Else
                c.Visibility = Visibility.Collapsed
            End If
        Next
        lastFilter = text
        ' With an empty filter the branch always stays visible, even when it has no trucks.
        If text IsNot Nothing AndAlso
            text.Length > 0 AndAlso
            count = 0 Then
            Me.Visibility = Visibility.Collapsed
        Else
            Me.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub CMD_saveComment_Click(sender As Object, e As RoutedEventArgs) Handles CMD_saveComment.Click
        RunAndDisable(CMD_saveComment, Async Function()
                                           ' DataChanged is raised only after the server call has
                                           ' been awaited, so the owner reloads the saved comment.
                                           Await par.Conn.ChangeBranchComment(bi, TXT_comment.Text)
                                           DataChangedRaiser()
                                       End Function)
    End Sub
End Class
End Namespace
