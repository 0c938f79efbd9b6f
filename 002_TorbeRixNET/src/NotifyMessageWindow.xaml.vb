' Shows a notification whose template is picked by NotifyMessageType; a click anywhere closes it,
' and a view model implementing IRequestCloseViewModel can close it through its RequestClose
' event. For market-move messages, the PART_DockDispCode panel opens a new-order form for the
' instrument instead. Closing resets that instrument's market-move tracking.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class NotifyMessageWindow

    Private type As NotifyMessageType

    Public Sub New(ByVal messageType As NotifyMessageType)

        ' Template is chosen before InitializeComponent; any other message type keeps whatever
        ' template the window otherwise gets.
        Select Case messageType
            Case NotifyMessageType.NewOrder
                Template = Me.FindResource("OrderNotifyMessageWindow")
            Case NotifyMessageType.MarketMove
                Template = Me.FindResource("MarketMoveNotifyMessageWindow")
        End Select

        ' This call is required by the designer.
        type = messageType
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.DataContextChanged, AddressOf attachRequestCloseEventHandlerOnDataContextChanged
        AddHandler Me.MouseDown, AddressOf MyToolWindow_MouseDown

    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        If type = NotifyMessageType.MarketMove Then
            ' The named part can only be looked up once the template is applied; if the template
            ' lacks it, nothing is hooked.
            Dim dockDispCode As DockPanel = DirectCast(Template.FindName("PART_DockDispCode", Me), DockPanel)

            If Not dockDispCode Is Nothing Then
                AddHandler dockDispCode.MouseDown, AddressOf NotifyMessageWindow_MouseDown
            End If
        End If
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If TypeOf DataContext Is NotifyMessageViewModel Then
            If TypeOf DirectCast(Me.DataContext, NotifyMessageViewModel).Message Is clsInstr Then
                'Reset notifications for this instrument
                CType(CType(Me.DataContext, NotifyMessageViewModel).Message, clsInstr).StartBid = 0
                CType(CType(Me.DataContext, NotifyMessageViewModel).Message, clsInstr).Move = 0
                CType(CType(Me.DataContext, NotifyMessageViewModel).Message, clsInstr).IsBigChangeOpen = False
                CType(CType(Me.DataContext, NotifyMessageViewModel).Message, clsInstr).BigChange = False
                CType(CType(Me.DataContext, NotifyMessageViewModel).Message, clsInstr).StartDateMarketMove = Now()
            End If
        End If
    End Sub

    Private Sub attachRequestCloseEventHandlerOnDataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)

        If TypeOf e.NewValue Is IRequestCloseViewModel Then
            ' A data context that does not implement the interface is ignored, leaving only a
            ' click to close the window.
            AddHandler DirectCast(e.NewValue, IRequestCloseViewModel).RequestClose, AddressOf ViewModel_RequestClose
        End If

    End Sub

    Private Sub ViewModel_RequestClose(ByVal Sender As Object, ByVal E As EventArgs)
        Try
            ' Close is queued at ApplicationIdle on the application dispatcher, so it runs on the
            ' UI thread after pending work, whatever thread raised RequestClose.
            Application.Current.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ApplicationIdle, New Action(
                 Sub()
                     Close()
                 End Sub))

        Catch ex As Exception

        End Try
    End Sub

    Private Sub MyToolWindow_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Close()
    End Sub

    Private Sub NotifyMessageWindow_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If TypeOf DataContext Is NotifyMessageViewModel Then
            If TypeOf DirectCast(Me.DataContext, NotifyMessageViewModel).Message Is clsInstr Then
                DeltaFormsManager.OpenNewOrder(CType(CType(Me.DataContext, NotifyMessageViewModel).Message, clsInstr), 0)
            End If
        End If

        ' Marking the event handled stops it bubbling to the window's MouseDown handler, so
        ' clicking the panel opens the order form without closing the notification.
        e.Handled = True
    End Sub


End Class
