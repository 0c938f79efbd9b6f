Namespace DeltaUserSettings

    ''' <summary>
    ''' When a price move is reported: a move above the Change* percentage of its kind (for FX,
    ''' ChangeForex spreads) within Interval1 seconds, reported again after Interval2 seconds.
    ''' </summary>
    Public Class clsMarketMoveSettings
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' False by default. clsUserSettings.NEW_MarketMoveNotification reads and writes this same
        ''' flag, so both names share one stored value.
        ''' </summary>
        Private _Enabled As Boolean
        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                ' Each setter in this class stores the value as given, with no range check, and
                ' then names its own property to OnPropertyChanged. This happens on every
                ' assignment, even when the value does not change.
                _Enabled = value
                OnPropertyChanged("Enabled")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 60. Interval2 below defaults to 300, five times as long.
        ''' </summary>
        Private _Interval1 As Integer = 60
        Public Property Interval1 As Integer
            Get
                Return _Interval1
            End Get
            Set(ByVal value As Integer)
                _Interval1 = value
                OnPropertyChanged("Interval1")
            End Set
        End Property

        Private _Interval2 As Integer = 300
        Public Property Interval2 As Integer
            Get
                Return _Interval2
            End Get
            Set(ByVal value As Integer)
                _Interval2 = value
                OnPropertyChanged("Interval2")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 10. It is counted in spreads, not percent, which is why it is much larger
        ''' than the share, index and futures defaults.
        ''' </summary>
        Private _ChangeForex As Double = 10
        Public Property ChangeForex As Double
            Get
                Return _ChangeForex
            End Get
            Set(ByVal value As Double)
                _ChangeForex = value
                OnPropertyChanged("ChangeForex")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 2, while indices and futures both default to 1. Zero or negative values are
        ''' kept as entered.
        ''' </summary>
        Private _ChangeShares As Double = 2
        Public Property ChangeShares As Double
            Get
                Return _ChangeShares
            End Get
            Set(ByVal value As Double)
                _ChangeShares = value
                OnPropertyChanged("ChangeShares")
            End Set
        End Property

        Private _ChangeIndices As Double = 1
        Public Property ChangeIndices As Double
            Get
                Return _ChangeIndices
            End Get
            Set(ByVal value As Double)
                _ChangeIndices = value
                OnPropertyChanged("ChangeIndices")
            End Set
        End Property

        Private _ChangeFutures As Double = 1
        Public Property ChangeFutures As Double
            Get
                Return _ChangeFutures
            End Get
            Set(ByVal value As Double)
                _ChangeFutures = value
                OnPropertyChanged("ChangeFutures")
            End Set
        End Property
    End Class

End Namespace
