''' <summary>
''' The level-2 orders of the client, oLevel2OrdersData; a row's buttons change or cancel it.
''' </summary>
Public Class OrdersLevel2Control
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        ' Unlike the timed orders list, no data object is created here: without oLevel2OrdersData
        ' the grid stays unbound and the change button's handler would have no provider source.
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) OrElse Globals.oLevel2OrdersData Is Nothing Then Return

        XamDataGrid_L2Orders.DataSource = Globals.oLevel2OrdersData.Collection
        Globals.oLevel2OrdersData.UpdateOrders()
    End Sub

    Public ReadOnly Property CurrentGridLayout As String
        Get
            ' The string saved here is what SetGridLayout takes back to restore the grid.
            Return XamDataGrid_L2Orders.SaveCustomizations()
        End Get
    End Property

    Public Sub SetGridLayout(ByVal layout As String)
        Try
            ' An empty layout keeps the grid as it is; a failed load is only logged.
            If Not String.IsNullOrEmpty(layout) Then XamDataGrid_L2Orders.LoadCustomizations(layout)
        Catch ex As Exception
            WriteToErrorLog("OrdersLevel2Control.SetGridLayout: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim order As clsLevel2Order = TryCast(DirectCast(sender, FrameworkElement).Tag, clsLevel2Order)
        ' The cancel dialog is given the window that hosts this control.
        If order IsNot Nothing Then DeltaFormsManager.OpenCancelL2Order(order, Window.GetWindow(Me))
    End Sub

    Private Sub ButtonChange_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim order As clsLevel2Order = TryCast(DirectCast(sender, FrameworkElement).Tag, clsLevel2Order)
        ' The change dialog also gets the item that oLevel2OrdersData returns for the order's STP.
        If order IsNot Nothing Then DeltaFormsManager.OpenChangeL2Order(order, Globals.oLevel2OrdersData.GetProviderItem(order.STP), Window.GetWindow(Me))
    End Sub
End Class
