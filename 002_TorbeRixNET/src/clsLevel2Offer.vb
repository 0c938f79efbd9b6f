' Holds one level-2 book offer for display. Each setter raises PropertyChanged for its own name
' and, in some cases, for display properties derived from it. QuantityString, TotalQuantityString,
' Background and IsClientOffer are computed fresh on every read from the stored fields and a few
' global settings. CompareTo orders offers by Price, so a list of them sorts ascending.
Imports System.ComponentModel

Public Class clsLevel2Offer
    Implements INotifyPropertyChanged, IComparable(Of clsLevel2Offer)


    Private _instrID As Long
    Private _bs As String = String.Empty
    Private _quantity As Double
    Private _price As Double
    Private _date As Date
    Private _id As Long
    Private _clnAccsID As Long
    Private _stpID As Long
    Private _stpName As String = String.Empty
    Private _instrRound As Double
    Private _instrKind As InstrumentKind
    Private _backgroundN As Integer
    Private _totalQuantity As Double
    Private _averagePrice As Double
    Private _hideOffer As Boolean
    Private _TooFar As Boolean

    ''' <summary>
    ''' Unlike the other settable properties, this one raises no PropertyChanged when set.
    ''' </summary>
    Public Property TooFar As Boolean
        Get
            Return _TooFar
        End Get
        Set(ByVal Value As Boolean)
            _TooFar = Value
        End Set
    End Property

    Public Property InstrID() As Long
        Get
            Return _instrID
        End Get
        Set(ByVal Value As Long)
            _instrID = Value
            OnPropertyChange("InstrID")
        End Set
    End Property

    Public Property BS() As String
        Get
            Return _bs
        End Get
        Set(ByVal Value As String)
            _bs = Value
            OnPropertyChange("BS")
        End Set
    End Property

    Public Property Quantity() As Double
        Get
            Return _quantity
        End Get
        Set(ByVal Value As Double)
            _quantity = Value
            OnPropertyChange("Quantity")
            ' QuantityString depends on Quantity, so listeners are told to re-read it too.
            OnPropertyChange("QuantityString")
        End Set
    End Property

    ''' <summary>
    ''' Majors and Crosses show thousands with a k suffix: 250000 becomes "250k", and 1234567
    ''' becomes 1234.567, which the format rounds to "1,235k" (the group separator comes from the
    ''' current culture). Other kinds show the whole number, for example "1,234,567".
    ''' </summary>
    Public ReadOnly Property QuantityString As String
        Get
            If InstrumentKind = InstrumentKind.Majors Or InstrumentKind = InstrumentKind.Crosses Then
                Return String.Format("{0:###,##0}{1}", Quantity / 1000, "k")
            Else
                Return Quantity.ToString("###,##0")
            End If
        End Get
    End Property

    Public Property TotalQuantity() As Double
        Get
            Return _totalQuantity
        End Get
        Set(ByVal Value As Double)
            _totalQuantity = Value
            OnPropertyChange("TotalQuantity")
            OnPropertyChange("TotalQuantityString")
        End Set
    End Property

    ''' <summary>
    ''' Applies the same thousands-with-k rule as QuantityString, but to TotalQuantity.
    ''' </summary>
    Public ReadOnly Property TotalQuantityString As String
        Get
            If InstrumentKind = InstrumentKind.Majors Or InstrumentKind = InstrumentKind.Crosses Then
                Return String.Format("{0:###,##0}{1}", TotalQuantity / 1000, "k")
            Else
                Return TotalQuantity.ToString("###,##0")
            End If
        End Get
    End Property

    Public Property AveragePrice() As Double
        Get
            Return _averagePrice
        End Get
        Set(ByVal Value As Double)
            _averagePrice = Value
            OnPropertyChange("AveragePrice")
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return _price
        End Get
        Set(ByVal Value As Double)
            _price = Value
            OnPropertyChange("Price")
        End Set
    End Property

    Public Property OrdDate() As Date
        Get
            Return _date
        End Get
        Set(ByVal Value As Date)
            _date = Value
            OnPropertyChange("OrdDate")
        End Set
    End Property

    Public Property ID() As Long
        Get
            Return _id
        End Get
        Set(ByVal Value As Long)
            _id = Value
            OnPropertyChange("ID")
        End Set
    End Property

    Public Property ClnAccsID() As Long
        Get
            Return _clnAccsID
        End Get
        Set(ByVal Value As Long)
            _clnAccsID = Value
            OnPropertyChange("ClnAccsID")
        End Set
    End Property

    Public Property StpID() As Long
        Get
            Return _stpID
        End Get
        Set(ByVal Value As Long)
            _stpID = Value
            OnPropertyChange("StpID")
            OnPropertyChange("IsClientOffer")
        End Set
    End Property

    Public Property StpName() As String
        Get
            Return _stpName
        End Get
        Set(ByVal Value As String)
            _stpName = Value
            OnPropertyChange("StpName")
        End Set
    End Property

    ''' <summary>
    ''' Stored in a Double field but exposed as Integer. Values only arrive through the Integer
    ''' setter, so the CInt on read returns what was set.
    ''' </summary>
    Public Property InstrumentRound() As Integer
        Get
            Return CInt(_instrRound)
        End Get
        Set(ByVal Value As Integer)
            _instrRound = Value
            OnPropertyChange("InstrumentRound")
        End Set
    End Property

    Public Property InstrumentKind() As InstrumentKind
        Get
            Return _instrKind
        End Get
        Set(ByVal Value As InstrumentKind)
            _instrKind = Value
            OnPropertyChange("InstrumentKind")
            ' InstrumentKind decides QuantityString's format, so a kind change also announces
            ' QuantityString.
            OnPropertyChange("QuantityString")
        End Set
    End Property

    Public ReadOnly Property IsClientOffer As Boolean
        Get
            ' True when this offer's account equals the global oClnPrms.clnAccSID. It is evaluated
            ' on every read, so listeners see a new value only when an IsClientOffer notification
            ' is raised.
            Return ClnAccsID = oClnPrms.clnAccSID
        End Get
    End Property

    Public ReadOnly Property Background As System.Windows.Media.SolidColorBrush
        Get
            ' With QuotesLightOff set, every offer gets brush 0 whatever BackgroundN holds. If
            ' UserSettings is Nothing, the code falls through to the indexed brush.
            If UserSettings IsNot Nothing AndAlso UserSettings.QuotesLightOff Then Return Level2backgroundBrushes(0)
            Return Level2backgroundBrushes(BackgroundN)
        End Get
    End Property

    Public Property BackgroundN As Integer
        Get
            Return _backgroundN
        End Get
        Set(ByVal Value As Integer)
            ' Only indices 1 to Count-1 of Level2backgroundBrushes are stored. Zero, negative and
            ' out-of-range values are ignored and keep the old index, which starts at 0.
            If Value > 0 And Value < Level2backgroundBrushes.Count Then
                _backgroundN = Value
                OnPropertyChange("Background")
            End If
        End Set
    End Property

    Public Property HideOffer() As Boolean
        Get
            Return _hideOffer
        End Get
        Set(ByVal Value As Boolean)
            _hideOffer = Value
            OnPropertyChange("HideOffer")
        End Set
    End Property

    Public Sub OnPropertyChange(ByVal Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Compares only Price, ascending, and equal prices return 0. other must not be Nothing,
    ''' because its Price is read directly.
    ''' </summary>
    Public Function CompareTo(ByVal other As clsLevel2Offer) As Integer Implements IComparable(Of clsLevel2Offer).CompareTo
        If Price > other.Price Then Return 1
        If Price < other.Price Then Return -1
        Return 0
    End Function
End Class
