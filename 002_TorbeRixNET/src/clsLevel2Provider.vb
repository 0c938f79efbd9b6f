' Describes one level-2 provider with an id, names, quantity limits, a divisor and an instrument
' id, and each setter raises PropertyChanged with its own name. clsLevel2Order.CTPY displays the
' ShortName of the provider that oLevel2OrdersData.GetProviderItem returns for an order's STP
' value.
Imports System.ComponentModel

Public Class clsLevel2Provider
    Implements INotifyPropertyChanged

    Private _id As Long
    Private _longName As String
    Private _shortName As String
    ''' <summary>
    ''' Minimum and maximum quantity are only stored, and this class enforces no relation between
    ''' them.
    ''' </summary>
    Private _minQuantity As Double
    Private _maxQuantity As Double
    ''' <summary>
    ''' The name is kept as spelled. The property and its notification string use the same spelling,
    ''' so bindings must use it too.
    ''' </summary>
    Private _divisior As Double
    Private _instrumentID As Long

    Public Property ID() As Long
        Get
            Return _id
        End Get
        Set(ByVal Value As Long)
            _id = Value
            OnPropertyChange("ID")
        End Set
    End Property

    Public Property LongName() As String
        Get
            Return _longName
        End Get
        Set(ByVal Value As String)
            _longName = Value
            OnPropertyChange("LongName")
        End Set
    End Property

    Public Property ShortName() As String
        Get
            Return _shortName
        End Get
        Set(ByVal Value As String)
            _shortName = Value
            OnPropertyChange("ShortName")
        End Set
    End Property

    Public Property MinQuantity() As Double
        Get
            Return _minQuantity
        End Get
        Set(ByVal Value As Double)
            _minQuantity = Value
            OnPropertyChange("MinQuantity")
        End Set
    End Property

    Public Property MaxQuantity() As Double
        Get
            Return _maxQuantity
        End Get
        Set(ByVal Value As Double)
            _maxQuantity = Value
            OnPropertyChange("MaxQuantity")
        End Set
    End Property

    Public Property Divisior() As Double
        Get
            Return _divisior
        End Get
        Set(ByVal Value As Double)
            _divisior = Value
            OnPropertyChange("Divisior")
        End Set
    End Property

    Public Property InstrumentID() As Long
        Get
            Return _instrumentID
        End Get
        Set(ByVal Value As Long)
            _instrumentID = Value
            OnPropertyChange("InstrumentID")
        End Set
    End Property

    ''' <summary>
    ''' Any exception from a handler is caught and discarded, so setters never throw because of a
    ''' subscriber.
    ''' </summary>
    Public Sub OnPropertyChange(ByVal Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
