' Edits an existing level-2 offer. The constructor copies the offer's ID, price and scaled
' quantity into bindable properties. btnChange_Click then sends a limit order built from the
' edited values plus the offer's instrument, side, stop ID and offer ID. LimitPrice, Quantity and
' LastNewOrder each raise PropertyChanged through OnPropertyChange, so bound controls follow
' changes made in code.
Imports System.ComponentModel
Imports System.Windows

Public Class Window2
    Inherits Window
    Implements INotifyPropertyChanged

    Private _lastNewOrder As clsLevel2NewOrder


    Private offer As clsLevel2Offer

    Private currentInstrument As clsInstr

    Public Sub New(aOffer As clsLevel2Offer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        offer = aOffer
        currentInstrument = oInstData.getInstrByInstrID(aOffer.InstrID)
        txtOrderID.Text = aOffer.ID.ToString
        ' The stored quantity is divided by 1000, so an offer quantity of 5000 appears as 5.
        Quantity = offer.Quantity / 1000
        LimitPrice = offer.Price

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

    Private _limitPrice As Double 'Backing field
    ''' <summary>Property LimitPrice as Double </summary>
    Public Property LimitPrice As Double
        Get
            Return _limitPrice
        End Get
        Set(value As Double)
            _limitPrice = value
            OnPropertyChange("LimitPrice")
        End Set
    End Property

    Private _quantity As Double
    ''' <summary>Property Quantity as Double </summary>
    Public Property Quantity As Double
        Get
            Return _quantity
        End Get
        Set(value As Double)
            _quantity = value
            OnPropertyChange("Quantity")
        End Set
    End Property



    ''#Procedures -------------------------------

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub OnPropertyChange(Name As String)

        ' Exceptions from any PropertyChanged handler are swallowed, so a failing listener does
        ' not abort the setter.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub btnChange_Click(sender As Object, e As RoutedEventArgs)


        Dim iBuySell As BuySell = BuySell.Buy

        ' Any BS value other than "S", including empty, is sent as a buy.
        If offer.BS = "S" Then iBuySell = BuySell.Sell

        ' The instrument is looked up again from offer.InstrID, and CLng rounds Quantity with ties
        ' to even.
        LastNewOrder = oLevel2Data.CreateNewOrder(oInstData.getInstrByInstrID(offer.InstrID), OrdType.Limit, iBuySell, CLng(Quantity), LimitPrice, offer.StpID, offer.ID)

    End Sub
End Class
