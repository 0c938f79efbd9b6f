' Shows a confirmation window for cancelling one level 2 order. The constructor makes the window
' named MainWindow its owner and places it next to another open copy of this window. It then
' stores the order and lets Escape close the window. The Yes button marks the order and sends the
' cancellation through oLevel2Data. No and Close only close the window.
Imports System.Windows
Imports System.Windows.Input

Public Class frmL2OrderCancellation
    Inherits TorbeRix.NET.Controls.MyWindowClass

    Private _order As clsLevel2Order

#Region " Properties "
    ''' <summary>
    ''' Each setter raises OnPropertyChanged with its property name so that XAML bindings on this
    ''' window refresh.
    ''' </summary>
    Public Property Order() As clsLevel2Order
        Get
            Return _order
        End Get
        Set(ByVal value As clsLevel2Order)
            _order = value
            OnPropertyChanged("Order")
        End Set
    End Property

    Private _message As String = "Do you want to cancel the order?"
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
            OnPropertyChanged("Message")
        End Set
    End Property

    Private _allowCancel As Boolean = True
    Public Property AllowCancel() As Boolean
        Get
            Return _allowCancel
        End Get
        Set(ByVal value As Boolean)
            _allowCancel = value
            OnPropertyChanged("AllowCancel")
        End Set
    End Property

    Private _cancelOrderRequest As clsLevel2NewOrder
    Public Property CancelOrderRequest() As clsLevel2NewOrder
        Get
            Return _cancelOrderRequest
        End Get
        Set(ByVal value As clsLevel2NewOrder)
            _cancelOrderRequest = value
            OnPropertyChanged("CancelOrderRequest")
        End Set
    End Property
#End Region

    Public Sub New(ByVal OrderToCancel As clsLevel2Order)

        'This call is required by designer
        InitializeComponent()
        'Set Owner Window and Position
        Dim oWin As frmL2OrderCancellation = Nothing
        Dim win As Window
        ' The last other open window of this same type is the one kept in oWin for placement.
        For Each win In System.Windows.Application.Current.Windows
            If (win.Name = "MainWindow") Then
                Me.Owner = win
            ElseIf (win.[GetType]().Name() = Me.GetType().Name() And Not win Is Me) Then
                oWin = win
            End If
        Next
        ' Offsets from that window so stacked dialogs don't sit exactly on top of each other, e.g.
        ' a window at Left 100, Top 50 puts this one at 130, 80.
        If (Not oWin Is Nothing) Then
            Me.Left = oWin.Left + 30
            Me.Top = oWin.Top + 30
        End If
        '_____________________________________________________________________________________
        ' Setup the Window based passed paramters
        If (OrderToCancel Is Nothing) Then Exit Sub
        ' A null order makes the constructor return before this point, so Order stays Nothing and
        ' Escape is not wired.
        Order = OrderToCancel

        AddHandler Me.KeyDown, Sub(s, e)
                                   If (e.Key = Key.Escape) Then
                                       Me.Close()
                                   End If
                               End Sub

    End Sub

    Private Sub btn_Yes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The window stays open after this; the request returned by CancelOrder is kept in
        ' CancelOrderRequest.
        Order.Status = OrdStatus.RequestForCancellation
        CancelOrderRequest = oLevel2Data.CancelOrder(Order.ID, Order.InstDispCode)
    End Sub

    Private Sub btn_No_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Close_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

End Class
