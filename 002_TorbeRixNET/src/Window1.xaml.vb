' Shows a level-2 view for the instrument held by the view model passed in, and lets the user
' submit new orders or open an edit window for an existing offer. Button_Click combines the text
' blocks and auto-properties into oLevel2Data.CreateNewOrder and stores the result in
' LastNewOrder, which is the only property here that raises PropertyChanged. Closing the window
' calls Unsubscribe on the view model, and each update menu item opens its own Window2 for the
' offer in its Tag.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Imports Infragistics
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors.Events

Public Class Window1
    Inherits Window
    Implements INotifyPropertyChanged

    Public Property ViewModel As clsLevel2ViewModel

    Private _lastNewOrder As clsLevel2NewOrder

    Public Sub New(l2Model As clsLevel2ViewModel)

        ' ViewModel is assigned before InitializeComponent, so it already holds the model while
        ' the XAML loads.
        ViewModel = l2Model

        '' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub XamDataGrid1_Sorting(sender As Object, e As Events.SortingEventArgs)

        ' Cancelling keeps rows in their bound order whichever column header is clicked.
        e.Cancel = True  'cancel the grid sorting.

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)

        ViewModel.Unsubscribe()

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        Dim iOrdType As OrdType

        If txtBlock_Type.Text = "Market" Then
            iOrdType = OrdType.Market
        ElseIf txtBlock_Type.Text = "Limit" Then
            iOrdType = OrdType.Limit
        Else
            Exit Sub
        End If

        ' CLng throws if the stop text is not numeric.
        Dim iStopID As Int64 = CLng(txtBlock_Stp.Text)

        ' CLng rounds Quantity with ties to even, so 2.5 becomes 2; the trailing 0 is where
        ' Window2 passes the offer ID.
        LastNewOrder = oLevel2Data.CreateNewOrder(ViewModel.CurrentInstrument, iOrdType, OrdBuySell, CLng(Quantity), LimitPrice, iStopID, 0)

    End Sub

    Public Property LastNewOrder As clsLevel2NewOrder
        Get
            Return _lastNewOrder
        End Get
        Set(value As clsLevel2NewOrder)
            _lastNewOrder = value
            OnPropertyChange("LastNewOrder")
        End Set
    End Property


    Public Property OrdBuySell As BuySell = BuySell.Buy

    Property Validity As OrdValidity = OrdValidity.Day

    Property Quantity As Double = 1
    Property LimitPrice As Double = 0.0

    ' define the event
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''#Procedures -------------------------------

    Sub OnPropertyChange(Name As String)

        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try

    End Sub


    'Occurs when the user click update menu
    Private Sub menuItem_Update_Click(sender As Object, e As RoutedEventArgs)
        Dim Window As Window2
        Dim Offer As clsLevel2Offer

        ' The menu item's Tag must hold a clsLevel2Offer, or CType throws.
        Offer = CType(CType(sender, MenuItem).Tag, clsLevel2Offer)

        Window = New Window2(Offer)

        Window.Show()

    End Sub



End Class
