' Per-instrument-kind order share and gain share for data-bound views, with formatted text and
' legend strings derived from the stored percentages. Each percentage setter also raises change
' notifications for the strings built from it, so bound labels refresh without separate calls. All
' notifications go through OnPropertyChanged, which discards any exception a handler throws.
Imports System.ComponentModel

Public Class clsInstrKindStat
    Implements INotifyPropertyChanged

    Private _kind As InstrumentKind
    ''' <summary>
    ''' The count and percent start at 1e-9 rather than zero, so an unset stat is tiny but nonzero;
    ''' formatted, 1e-9 still shows as "0.00%".
    ''' </summary>
    Private _ordersCount As Double = 0.000000001
    Private _ordersPercent As Double = 0.000000001
    Private _gain As Double = 0

    Private _gainPercent As Double

    Public Property Kind() As InstrumentKind
        Get
            Return _kind
        End Get
        Set(ByVal value As InstrumentKind)
            _kind = value
            OnPropertyChanged("Kind")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the percent and gain setters, this one raises PropertyChanged even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property OrdersCount() As Double
        Get
            Return _ordersCount
        End Get
        Set(ByVal value As Double)
            _ordersCount = value
            OnPropertyChanged("OrdersCount")
        End Set
    End Property

    Public Property OrdersPercent() As Double
        Get
            Return _ordersPercent
        End Get
        Set(ByVal value As Double)
            ' The equality check suppresses notifications on identical assignments; when the value
            ' differs, both derived strings are announced too, because they have no backing fields
            ' and are rebuilt from OrdersPercent on each read.
            If _ordersPercent <> value Then
                _ordersPercent = value
                OnPropertyChanged("OrdersPercent")
                OnPropertyChanged("OrdersPercentView")
                OnPropertyChanged("LegendOrdersPercentView")
            End If
        End Set
    End Property
    Public ReadOnly Property OrdersPercentView() As String
        Get
            Return String.Format("{0:0.00}%", OrdersPercent)
        End Get
    End Property

    Public ReadOnly Property LegendOrdersPercentView() As String
        Get
            ' Both Crosses and Majors are shown as "Forex" in the legend, so the two kinds read
            ' alike there; for example, Majors with 12.3456 gives "Forex (12.35%)".
            Dim k As String = Kind.ToString
            If Kind = InstrumentKind.Crosses Or Kind = InstrumentKind.Majors Then k = "Forex"
            Return String.Format("{0} ({1:0.00}%)", k, OrdersPercent)
        End Get
    End Property

    Public Property Gain() As Double
        Get
            Return _gain
        End Get
        Set(ByVal value As Double)
            If _gain <> value Then
                _gain = value
                OnPropertyChanged("Gain")
            End If

        End Set
    End Property

    Public Property GainPercent() As Double
        Get
            Return _gainPercent
        End Get
        Set(ByVal value As Double)
            If _gainPercent <> value Then
                _gainPercent = value
                OnPropertyChanged("GainPercent")
                OnPropertyChanged("GainPercentView")
                OnPropertyChanged("LegendGainPercentView")
            End If
        End Set
    End Property
    Public ReadOnly Property GainPercentView() As String
        Get
            ' This format puts a space before the percent sign, while the legend string below does
            ' not.
            Return String.Format("{0:0.00} %", GainPercent)
        End Get
    End Property
    Public ReadOnly Property LegendGainPercentView() As String
        Get
            Dim k As String = Kind.ToString
            If Kind = InstrumentKind.Crosses Or Kind = InstrumentKind.Majors Then k = "Forex"
            Return String.Format("{0} ({1:0.00}%)", k, GainPercent)
        End Get
    End Property

#Region "INotifyPropertyChanged Members"
    Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handler exceptions are swallowed; because the event is a multicast delegate, any handler
    ''' after the one that throws is not called for that notification.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

#End Region 'INotifyPropertyChanged Members
End Class
