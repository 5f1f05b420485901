' Rebuilds the whole page on every LoadData by fetching branches, trucks, users and truck types,
' then creating one branch control per branch. Each control's order events go through Carry, which
' shows the answer as a success or error toast and then reloads the page. A control's DataChanged
' event reloads the page directly. The search text is applied to each new control and, on every
' change, to all existing ones.
Imports ELROREX.CyroVan.API.Enums
Imports ELROREX.CyroVan.API.ServerCommunication.Answers
Imports BranchControl = ELROREX.CyroVan.ClientWPF.Frontend.Controls.Spedition.Branch

Namespace Pages
    ''' <summary>The company's branches, one Branch control each; their orders go to the server, then the page reloads.</summary>
    Public Class Spedition
        Implements IPage
        Private Shared ReadOnly Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
        Private ReadOnly par As MainWindow

        Public Sub New(par As MainWindow)
            InitializeComponent()
            Me.par = par
        End Sub

        Public Async Function LoadData() As Task(Of Boolean) Implements IPage.LoadData
            Try
                ' The four requests are awaited one after another, and the old controls are
                ' cleared only after all of them succeed. A throw therefore leaves the previous
                ' content in place and returns False.
                Dim branches = (Await par.Conn.GetBranches()).Result
                Dim trucks = (Await par.Conn.GetTrucks()).Result
                Dim users = Await par.Conn.GetUserList()
                Dim types = (Await par.Conn.GetTruckTypes()).Result
                SP_branches.Children.Clear()
                For Each b In branches
                    ' Each branch control gets only the trucks whose BranchID equals the branch's
                    ' ID.
                    Dim control As New BranchControl(par, b, trucks.Where(Function(t) t.BranchID = b.ID).ToList, users, True, types.ToList, branches)
                    AddHandler control.ExpandBranch, Async Sub(bI) Await Carry(par.Conn.ExpandBranch(bI))
                    AddHandler control.ShrinkBranch, Async Sub(bI) Await Carry(par.Conn.ShrinkBranch(bI))
                    AddHandler control.DeleteBranch, Async Sub(bI) Await Carry(par.Conn.SellBranch(bI))
                    AddHandler control.BuyTruck, Async Sub(bI, tt, licenseplate, username) Await Carry(par.Conn.BuyTruck(bI, tt, licenseplate, username))
                    AddHandler control.DataChanged, Async Sub() Await LoadData()
                    control.ApplyFilter(TXT_search.Text)
                    SP_branches.Children.Add(control)
                Next
                Return True
            Catch ex As Exception
                Log.Error(ex, "Error loading branches")
                par.tvm.ShowError(GetLocale("load.failed", ex.Message))
                Return False
            End Try
        End Function

        Private Async Function Carry(Of T)(order As Task(Of Answer(Of T))) As Task
            Dim answer = Await Answered(par, order)
            If answer Is Nothing Then Return
            ' The page reloads after a failed state too, but not when Answered returned Nothing
            ' because the request threw.
            If answer.State = GenericState.Successful Then par.tvm.ShowSuccess(GetLocale("spedition.done")) Else par.tvm.ShowError(GetLocale("spedition.failed", answer.State))
            Await LoadData()
        End Function

        Private Sub TXT_search_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TXT_search.TextChanged
            ' Declaring the loop variable As BranchControl casts every child, so any other element
            ' type in SP_branches would throw here.
            For Each control As BranchControl In SP_branches.Children
                control.ApplyFilter(TXT_search.Text)
            Next
        End Sub
    End Class
End Namespace
