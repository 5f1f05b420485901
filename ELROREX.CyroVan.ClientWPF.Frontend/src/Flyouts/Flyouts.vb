' Opens a non-modal, read-only grid window centred on the main window and fills it asynchronously
' from a loader delegate. Each subclass supplies only a localized title and a loader that awaits
' one server call and unwraps its Result. The window first appears empty and gets its rows when
' the load finishes. A load that throws is logged and shown as an error toast, and the grid stays
' empty.
Namespace Flyouts
    ''' <summary>A window over the main window that lists what the server holds for one topic.</summary>
    Public Class ListFlyout
        Inherits Window
        Private Shared ReadOnly Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Public Sub New(par As MainWindow, title As String, load As Func(Of Task(Of IEnumerable)))
            Me.Title = title
            Owner = par
            Width = 640
            Height = 400
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            Content = New DataGrid With {.IsReadOnly = True}
            ' Show comes before Fill, so the window is already visible while loading; Fill is an
            ' Async Sub, so the constructor does not wait for it.
            Show()
            Fill(par, load)
        End Sub

        Private Async Sub Fill(par As MainWindow, load As Func(Of Task(Of IEnumerable)))
            Try
                CType(Content, DataGrid).ItemsSource = Await load()
            Catch ex As Exception
                Log.Error(ex, "Error loading " & Title)
                par.tvm.ShowError(GetLocale("load.failed", ex.Message))
            End Try
        End Sub
    End Class

    Public Class SpedTarget
        Inherits ListFlyout

        Public Sub New(par As MainWindow)
            MyBase.New(par, GetLocale("flyout.spedtarget"), Async Function() (Await par.Conn.GetSpedTargets()).Result)
        End Sub
    End Class

    Public Class UserStat
        Inherits ListFlyout

        Public Sub New(par As MainWindow)
            MyBase.New(par, GetLocale("flyout.userstat"), Async Function() (Await par.Conn.GetUserStats()).Result)
        End Sub
    End Class

    Public Class SaveGameManager
        Inherits ListFlyout

        Public Sub New(par As MainWindow)
            MyBase.New(par, GetLocale("flyout.savegames"), Async Function() (Await par.Conn.GetSaveGames()).Result)
        End Sub
    End Class
End Namespace
