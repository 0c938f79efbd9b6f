#Region " Imports "

Imports System.ComponentModel

Imports TorbeRix.NET.Controls
Imports ValraNorObject
#End Region

''' <summary>
''' Interaction logic for frmOrderCancellation.xaml
''' </summary>
Partial Public Class frmOrderCancellation : Inherits MyWindowClass  

    ''' <summary>
    ''' Declaration of the Order that wants to cancel
    ''' </summary>
    Private _order As clsOrder

    ''' <summary>
    ''' Declaration of the Message that is going to be shown for the confirmation question
    ''' </summary>
    Private _message As String

    ''' <summary>
    ''' Declaration of the AllowCancel variable
    ''' It determines the visibility of the Yes and No buttons
    ''' </summary>
    Private _allowCancel As Boolean = True

    ''' <summary>
    ''' New Order (request) to cancel
    ''' </summary>
    Private _cancelOrderRequest As clsNewOrd
   
    ''' <summary>
    ''' Constructor takes as input the order 
    ''' </summary>
    ''' <param name="OrderToCancel">The order to cancel</param>
    Public Sub New(ByVal OrderToCancel As clsOrder)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        'Adjust Window position to pop out in a better user experience way

        'Lets find if previous frmOrderCancellation exists
        Dim otherFrmOrderCancellation As frmOrderCancellation = Nothing
        Dim Start_Time As Date = Date.Now
        For Each w As Windows.Window In Windows.Application.Current.Windows
            ' CenterOwner in the XAML uses this Owner for positioning.
            If w.Name = "MainWindow" Then 'in case of TileWindow override this
                Owner = w
            ElseIf w.GetType().Name = Me.GetType.Name And w IsNot Me Then
                ' If several other instances are open, the last one enumerated is used.
                otherFrmOrderCancellation = CType(w, frmOrderCancellation)
            End If
        Next

        If otherFrmOrderCancellation IsNot Nothing Then
            ' Offsets the new dialog 30 pixels right and down so it does not fully cover the
            ' earlier one.
            Me.Left = otherFrmOrderCancellation.Left + 30
            Me.Top = otherFrmOrderCancellation.Top + 30
        End If

        ' With no order, the method returns before Order is set and before the Esc handler is
        ' attached. CurrPositionText then returns an empty string.
        If OrderToCancel Is Nothing Then Exit Sub

        'Initialize the Order
        Me.Order = OrderToCancel

        'Overload Window 'Esc' key capability
        AddHandler Me.KeyDown, AddressOf kc

    End Sub

#Region " Propertiesi/Handlers "

    ''' <summary>
    ''' Public property for the Order that we want to cancel
    ''' </summary>
    Public Property Order() As clsOrder
        Get
            Return _order
        End Get
        Set(ByVal value As clsOrder)
            _order = value
            OnPropertyChanged("Order")
            ' CurrPositionText is derived from Order, so bound text needs its own change notice.
            OnPropertyChanged("CurrPositionText")
        End Set
    End Property

    ''' <summary>
    ''' Public property for the Message that is going to be shown for the confirmation question
    ''' </summary>
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
            OnPropertyChanged("Message")

        End Set
    End Property

    ''' <summary>
    ''' Public property for the AllowCancel variable
    ''' It determines the visibility of the Yes and No buttons
    ''' </summary>
    Public Property AllowCancel() As Boolean
        Get
            Return _allowCancel
        End Get
        Set(ByVal value As Boolean)
            _allowCancel = value
            OnPropertyChanged("AllowCancel")
        End Set
    End Property

    ''' <summary>
    ''' Public property for the New Order (request) to cancel
    ''' </summary>
    Public Property CancelOrderRequest() As clsNewOrd
        Get
            Return _cancelOrderRequest
        End Get
        Set(ByVal value As clsNewOrd)
            _cancelOrderRequest = value
            OnPropertyChanged("CancelOrderRequest")
        End Set
    End Property

    Public ReadOnly Property isSB As Boolean
        Get
            Return Company.SpreadBetting
        End Get
    End Property

    Public ReadOnly Property CurrPositionText As String
        Get
            If Order IsNot Nothing Then
                Dim sign = 1
                ' Only the spread-betting text uses the sign. For example, a sell with stake 2.5
                ' shows "-2.5 £/pt". The count branch never shows a sign.
                If Order.strOrdBuySell = "S" Then
                    sign = -1
                End If

                If Company IsNot Nothing AndAlso Company.SpreadBetting = True Then
                    ' 0.##### keeps up to five decimals and drops trailing zeros, so 1.25000 shows
                    ' as "1.25".
                    Return String.Format("{0:0.#####} £/pt {1} at {2:0.#####}", Order.ordStake * sign, Order.strInstDispCode, Order.dblOrdPriceReq1)
                Else
                    Return String.Format("{0:0.#####} at {1:0.#####}", Order.dblOrdCount, Order.dblOrdPriceReq1)
                End If

            End If
            Return ""
        End Get
    End Property

#End Region

#Region " Button Handlers "

    ''' <summary>
    ''' Define the Click event of the Yes button
    ''' </summary>
    Private Sub btn_Yes_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim OrderItem = oOrdrData.GetOrdItem(Order.lngOrdID)
        ' Blocks only when the order is found and is no longer Confirmed. An order missing from
        ' oOrdrData still goes on to cancellation.
        If OrderItem IsNot Nothing AndAlso OrderItem.OrdStatus <> OrdStatus.Confirmed Then


            DeltaFormsManager.ShowDialogWindow("Order is already canceled or executed.", My.Resources.CancelOrder, DeltaDialogTypeEnum.Ok,
                                               False, "", MessageTypeEnum.Info)
            Exit Sub
        End If

        ' Status changes before the request is created. The Unloaded handler depends on this order
        ' to restore Confirmed if the request is never sent.
        Order.OrdStatus = OrdStatus.RequestForCancellation

        'DO NOT REMOVE ORDER-NEWORD BIND 
        CancelOrderRequest = oNewOrdsData.CancelOrder(Order.lngOrdID, Order.strInstDispCode)
    End Sub

    ''' <summary>
    ''' Define the Click event of the No button
    ''' </summary>
    Private Sub btn_No_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Define the Click event of the Close button
    ''' </summary>
    Private Sub btn_Close_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub    

#End Region

#Region " Window Events "
    ''' <summary>
    ''' Actions that followed by window Unloaded event 
    ''' </summary>
    Private Sub OrderCancellationWindow_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        
            ' Any exception while restoring the status is caught, so closing the window is never
            ' interrupted.
            Try
                If Me.CancelOrderRequest IsNot Nothing Then
                    ' Status is put back only when a request exists and is still NotSent. If Yes
                    ' was never clicked, the request is Nothing and the status is left as it was.
                    If Me.CancelOrderRequest.OrderStatus = OrdStatus.NotSent Then
                        Order.OrdStatus = OrdStatus.Confirmed
                    End If
                End If
            Catch ex As Exception

            End Try
        

    End Sub

    ''' <summary>
    ''' Closes the window when the Esc key is pressed
    ''' </summary>
    Private Sub kc(ByVal s As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
#End Region

End Class
