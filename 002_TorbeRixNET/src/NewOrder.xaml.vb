''' <summary>
''' The new order panel that frmNewOrder hosts: market, pending and timed orders for the selected
''' instrument.
''' </summary>
Public Class NewOrder
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 5
    End Sub

    Public Property SelectedInstrument As clsInstr

    Public Sub OpenNewOrder()
        ' SKELETON: issue 5
    End Sub

    Public Sub OpenNewOrder(ByVal dispCode As String, ByVal quantity As Long)
        ' SKELETON: issue 5
    End Sub

    Public Sub OpenNewOrder(ByVal instrument As clsInstr, ByVal quantity As Long)
        ' SKELETON: issue 5
    End Sub

    Public Sub OpenNewOrder(ByVal instrument As clsInstr, ByVal stopPrice As Double, ByVal limitPrice As Double,
                            ByVal orderType As OrdType, ByVal side As BuySell)
        ' SKELETON: issue 5
    End Sub
End Class
