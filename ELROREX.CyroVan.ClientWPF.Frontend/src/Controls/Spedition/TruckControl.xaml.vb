' Builds one truck's row from the truck and from the user and branch lists its owner passes in,
' then turns later combo-box choices into server orders. Each order goes through Carry, which
' awaits it via the shared Answered helper. If the answer has a non-successful state, Carry shows
' an error and still raises DataChanged. If the request throws, Answered reports it, returns
' Nothing, and no event is raised.
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.Objects.Speditions
Imports ELROREX.CyroVan.API.Objects.Users
Imports ELROREX.CyroVan.API.ServerCommunication.Answers

Namespace Controls.Spedition
    ''' <summary>Shows a truck; a new driver or branch chosen is carried out on the server, then DataChanged is raised.</summary>
    Public Class TruckControl
        Public Event DataChanged()
        Public ti As Truck
        Private ReadOnly par As MainWindow

        Public Sub New(ti As Truck, par As MainWindow, userlist As ListAnswer(Of UserLiteInfo), branchList As List(Of API.Objects.Speditions.Branch))
            InitializeComponent()
            Me.ti = ti
            Me.par = par
            TB_truck.Text = ti.LicensePlate & " - " & ti.Type.ToString
            ' A leading Nothing entry lets the driver be cleared; choosing it sends an empty user
            ' name to ChangeTruckDriver.
            CMB_driver.ItemsSource = (New List(Of UserLiteInfo) From {Nothing}).Concat(userlist.Result).ToList
            CMB_driver.SelectedItem = userlist.Result.FirstOrDefault(Function(u) u.UserName = ti.User?.UserName)
            CMB_branch.ItemsSource = branchList
            CMB_branch.SelectedItem = branchList.FirstOrDefault(Function(b) b.ID = ti.BranchID)
            ' The handlers are attached only after the initial selections are set, so those
            ' selections send no orders.
            AddHandler CMB_driver.SelectionChanged, Async Sub() Await Carry(par.Conn.ChangeTruckDriver(ti, If(TryCast(CMB_driver.SelectedItem, UserLiteInfo)?.UserName, "")))
            AddHandler CMB_branch.SelectionChanged, Async Sub() Await Carry(par.Conn.MoveTruck(ti, CMB_branch.SelectedItem))
        End Sub

        Private Async Function Carry(order As Threading.Tasks.Task(Of Answer(Of Truck))) As Threading.Tasks.Task
            Dim answer = Await Answered(par, order)
            If answer Is Nothing Then Return
            ' DataChanged follows whether or not the state was successful.
            If answer.State <> GenericState.Successful Then par.tvm.ShowError(GetLocale("spedition.failed", answer.State))
            RaiseEvent DataChanged()
        End Function
    End Class
End Namespace
