''' <summary>
''' Creates, confirms and cancels the client's new orders (clsNewOrd), Globals.oNewOrdsData, and
''' passes on the status updates the quotes' execution signals bring.
''' </summary>
Public Class clsNewOrdsData
    Public Event OrderStatusUpdated(ByVal ordID As Long, ByVal status As OrdStatus)

    Public ReadOnly Property CollNewOrders As New ObservableCollectionEx(Of clsNewOrd)
    Public ReadOnly Property CollNewGATOrders As New ObservableCollectionEx(Of clsNewOrd)

    ''' <summary>
    ''' Asks the user to confirm a market order where the settings ask for it; True to send it.
    ''' </summary>
    Public Function ConfirmMarketOrder(ByVal instr As clsInstr, ByVal qty As Double, ByVal side As BuySell, ByVal callerName As String) As Boolean
        ' SKELETON: issue 5
        Return False
    End Function

    ''' <summary>
    ''' Builds a clsNewOrd and sends it: a timed (GAT) order when isGATOrder is set, else a
    ''' market, limit, stop or OCO order.
    ''' </summary>
    Public Function CreateNewOrder(ByVal instrID As Long, ByVal dispCode As String, ByVal side As BuySell, ByVal qty As Double,
                                   ByVal price1 As Double, ByVal price2 As Double, ByVal type As OrdType, ByVal validity As OrdValidity,
                                   ByVal isClickAndDeal As Boolean, ByVal intISH As Integer, ByVal intMSO As Integer,
                                   ByVal isGATOrder As Boolean, ByVal execDate As Date, ByVal showStatus As Boolean,
                                   ByVal lngHPI As Long, ByVal isCloseOrder As Boolean, ByVal isConditional As Boolean) As clsNewOrd
        ' SKELETON: issue 5
        Return Nothing
    End Function

    Public Sub UpdateOrderStatus(ByVal ordID As Long, ByVal status As OrdStatus, ByVal execPrice As Double)
        ' SKELETON: issue 5
    End Sub

    Public Function CancelOrder(ByVal ordID As Long, ByVal dispCode As String) As clsNewOrd
        ' SKELETON: issue 5
        Return Nothing
    End Function

    Public Function CancelGATOrder(ByVal ordID As Long, ByVal dispCode As String) As clsNewOrd
        ' SKELETON: issue 5
        Return Nothing
    End Function

    Public Sub RemoveOrderItem(ByVal ord As clsNewOrd)
        CollNewOrders.Remove(ord)
        CollNewGATOrders.Remove(ord)
    End Sub
End Class
