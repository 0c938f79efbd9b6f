''' <summary>
''' The level-2 orders of the client, oLevel2OrdersData.
''' </summary>
Public Class OrdersLevel2Control
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 5
    End Sub

    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return XamDataGrid_L2Orders.SaveCustomizations()
        End Get
    End Property

    Public Sub SetGridLayout(ByVal layout As String)
        Try
            If Not String.IsNullOrEmpty(layout) Then XamDataGrid_L2Orders.LoadCustomizations(layout)
        Catch ex As Exception
            WriteToErrorLog("OrdersLevel2Control.SetGridLayout: " & ex.Message)
        End Try
    End Sub
End Class
