''' <summary>
''' The timed (GAT) orders of the client, oGATOrdersData; a row's Cancel button opens its
''' cancellation.
''' </summary>
Public Class OrdersGatsbyControl
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then Return

        ' The shared data object is created if none exists yet, so the grid always gets a
        ' collection, which UpdateOrders then fills.
        If Globals.oGATOrdersData Is Nothing Then Globals.oGATOrdersData = New clsTimeOrdersData
        XamDataGrid_GATOrders.DataSource = Globals.oGATOrdersData.Collection
        Globals.oGATOrdersData.UpdateOrders()
    End Sub

    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return XamDataGrid_GATOrders.SaveCustomizations()
        End Get
    End Property

    Public Sub SetGridLayout(ByVal layout As String)
        Try
            ' An empty layout keeps the grid as it is; a layout that fails to load is only logged.
            If Not String.IsNullOrEmpty(layout) Then XamDataGrid_GATOrders.LoadCustomizations(layout)
        Catch ex As Exception
            WriteToErrorLog("OrdersGatsbyControl.SetGridLayout: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The button's Tag carries its row's order; a Tag that is not a clsTimeOrders opens
        ' nothing.
        Dim order As clsTimeOrders = TryCast(DirectCast(sender, FrameworkElement).Tag, clsTimeOrders)
        If order IsNot Nothing Then DeltaFormsManager.OpenCancelGATOrder(order)
    End Sub
End Class
