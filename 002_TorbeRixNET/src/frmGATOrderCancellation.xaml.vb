' A confirmation dialog for cancelling one time order. The constructor makes the main window the
' owner and cascades this dialog 30 units right and down from another open instance, if there is
' one. Yes marks the order as RequestForCancellation and stores the request object from
' oNewOrdsData.CancelGATOrder in CancelOrderRequest. No and Close only close the window. Each
' property raises a change notification when set.
Imports System.Windows
Imports System.Windows.Input
Public Class frmGATOrderCancellation
    Inherits Controls.MyWindowClass

#Region "Properties"

    Private _order As clsTimeOrders
    Public Property Order() As clsTimeOrders
        Get
            Return Me._order
        End Get
        Set(ByVal value As clsTimeOrders)
            Me._order = value
            Me.OnPropertyChanged("Order")
        End Set
    End Property

    ''' <summary>
    ''' This default question applies until Message is set.
    ''' </summary>
    Private _message As String = "Do you want to cancel the order?"
    Public Property Message() As String
        Get
            Return Me._message
        End Get
        Set(ByVal value As String)
            Me._message = value
            Me.OnPropertyChanged("Message")
        End Set
    End Property

    Private _allowCancel As Boolean = True
    Public Property AllowCancel() As Boolean
        Get
            Return Me._allowCancel
        End Get
        Set(ByVal value As Boolean)
            Me._allowCancel = value
            Me.OnPropertyChanged("AllowCancel")
        End Set
    End Property

    Private _cancelOrderRequest As clsNewOrd
    Public Property CancelOrderRequest() As clsNewOrd
        Get
            Return Me._cancelOrderRequest
        End Get
        Set(ByVal value As clsNewOrd)
            Me._cancelOrderRequest = value
            Me.OnPropertyChanged("CancelOrderRequest")
        End Set
    End Property

#End Region

    Public Sub New(ByVal OrderToCancel As clsTimeOrders)
        Me.InitializeComponent()

        'Position window relative to an already open window of the same kind
        Dim wndParent As frmGATOrderCancellation = Nothing
        For Each wnd As Window In Application.Current.Windows
            If wnd.Name = "MainWindow" Then
                Me.Owner = wnd
            ElseIf wnd.GetType.Name = Me.GetType.Name And wnd IsNot Me Then
                wndParent = CType(wnd, frmGATOrderCancellation)
            End If
        Next
        If wndParent IsNot Nothing Then
            Me.Left = wndParent.Left + 30
            Me.Top = wndParent.Top + 30
        End If

        ' With no order, construction stops here, so Order stays Nothing and Escape does not close
        ' the window.
        If OrderToCancel Is Nothing Then Exit Sub

        Me.Order = OrderToCancel
        AddHandler KeyDown, Sub(s, e)
                                If e.Key = Key.Escape Then Close()
                            End Sub

    End Sub

#Region "Button Methods"

    Private Sub btn_Yes_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The status changes on the order object itself before the cancel request is built. This
        ' handler does not close the window.
        Me.Order.OrdStatus = OrdStatus.RequestForCancellation
        ' The order is identified by its ID and instrument display code.
        Me.CancelOrderRequest = oNewOrdsData.CancelGATOrder(Me.Order.lngOrdID, Me.Order.strInstDispCode)
    End Sub

    Private Sub btn_No_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

#End Region

End Class
