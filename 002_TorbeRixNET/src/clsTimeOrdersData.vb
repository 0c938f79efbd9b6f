''' <summary>
''' The timed (GAT) orders of the client, Globals.oGATOrdersData.
''' </summary>
Public Class clsTimeOrdersData
    Public ReadOnly Property Collection As New ObservableCollectionEx(Of clsTimeOrders)

    ''' <summary>
    ''' Nothing when no order has this ID.
    ''' </summary>
    Public Function GetOrdItem(ByVal lngOrdID As Long) As clsTimeOrders
        Return Collection.FirstOrDefault(Function(ord As clsTimeOrders) ord.lngOrdID = lngOrdID)
    End Function
End Class
