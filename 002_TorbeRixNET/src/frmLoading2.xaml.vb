' Loading window with no labels that follows the same closing pattern as frmLoading: it subscribes
' to CloseLoadingForm when constructed, closes via its dispatcher when that event fires, and
' unsubscribes in OnClosed.
Partial Public Class frmLoading2

    Public ReadOnly Property Client() As clsClient
        Get
            Return TorbeRix.NET.Globals.oClnPrms
        End Get
    End Property
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler TorbeRix.NET.Globals.DeltaEvents.CloseLoadingForm, AddressOf CloseForm
    End Sub
    Private Sub CloseForm(ByVal s As System.Object, ByVal e As System.EventArgs)
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(AddressOf CloseFormRAW))
    End Sub
    Private Sub CloseFormRAW()
        Me.Close()
    End Sub
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        RemoveHandler TorbeRix.NET.Globals.DeltaEvents.CloseLoadingForm, AddressOf CloseForm
        MyBase.OnClosed(e)
    End Sub

End Class
