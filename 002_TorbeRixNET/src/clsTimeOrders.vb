''' <summary>
''' One row of the timed (GAT) orders list: an order record of URL_GATOrders, laid out like the
''' orders of URL_clnOrd.
''' </summary>
Public Class clsTimeOrders
    Inherits clsOrder
End Class
