''' <summary>
''' Changes the quantity and price of a level-2 offer or order of the client.
''' </summary>
Public Class frmLevel2ChangeOrder
    Inherits Controls.MyWindowClass

    Public Sub New(ByVal level2Offer As clsLevel2Offer, ByVal displayCode As String, ByVal instrRound As Integer, ByVal provider As clsLevel2Provider)
        InitializeComponent()
        ID = level2Offer.ID
        ' SKELETON: issue 5
    End Sub

    Public Sub New(ByVal level2Order As clsLevel2Order, ByVal provider As clsLevel2Provider)
        InitializeComponent()
        ID = level2Order.ID
        ' SKELETON: issue 5
    End Sub

    ''' <summary>
    ''' The ID of the offer or order being changed.
    ''' </summary>
    Public Property ID As Long
End Class
