''' <summary>
''' DataContext of a NotifyMessageWindow. It asks the window to close when its lifetime is over.
''' </summary>
Public Class NotifyMessageViewModel
    Implements IRequestCloseViewModel

    Public Event RequestClose As EventHandler Implements IRequestCloseViewModel.RequestClose

    Private WithEvents lifeTimer As New System.Windows.Threading.DispatcherTimer

    Public Sub New(ByVal message As Object, ByVal lifetimeMs As Integer)
        Me.Message = message
        lifeTimer.Interval = TimeSpan.FromMilliseconds(lifetimeMs)
        lifeTimer.Start()
    End Sub

    Public ReadOnly Property Message As Object

    Private Sub lifeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles lifeTimer.Tick
        lifeTimer.Stop()
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub
End Class
