''' <summary>
''' The timed (GAT) orders of the client, oGATOrdersData.
''' </summary>
Public Class OrdersGatsbyControl
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 5
    End Sub

    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return XamDataGrid_GATOrders.SaveCustomizations()
        End Get
    End Property

    Public Sub SetGridLayout(ByVal layout As String)
        Try
            If Not String.IsNullOrEmpty(layout) Then XamDataGrid_GATOrders.LoadCustomizations(layout)
        Catch ex As Exception
            WriteToErrorLog("OrdersGatsbyControl.SetGridLayout: " & ex.Message)
        End Try
    End Sub
End Class
