' Plain data holders for market prices, fee settings, liquidity-provider request limits and an
' instrument byte scheme, with no logic apart from change notification. clsFullMatch pairs two
' clsMrktPrx bid/ask quotes with a multiplier. clsMrktPrxHistoryItem is the only bindable type:
' every setter raises PropertyChanged, so a bound view refreshes on each assignment.
Imports System.ComponentModel

Namespace Classes

    Public Class clsFullMatch

        ''' <summary>
        ''' Typed as Object, so callers reach dblBid/dblAsk through late binding. Each clsFullMatch
        ''' starts with its own zeroed clsMrktPrx instances rather than Nothing.
        ''' </summary>
        Public oMrkt1 As Object = New clsMrktPrx
        Public oMrkt2 As Object = New clsMrktPrx
        Public intMultiply As Integer = -2 'if intMultiply = -2 Then use FirstFullQtty/SecondFullQtty

    End Class
    Public Class clsFee
        Public intFeeType As Integer = 0
        Public dblFeeMaxQtty As Double = 0
        Public dblMinFee As Double = 0
        Public dblFeeCoeff As Double = 0
    End Class
    Public Class clsL2Fee
        Public intL2FeeType As Integer = 0
        Public dblL2FeeMaxQtty As Double = 0
        Public dblL2FeeCoeff As Double = 0
    End Class
    Public Class clsL2InstrLPParams '* To check what LPs to request for quotes for particular I2_STD instrument
        Public lngLP_ClnID As Long
        Public lngStpInstID As Long
        Public lngStpMinQty As Long '* min step volume for qoutes request
        Public lngStpDivisQty As Long '* step volume for qoutes request
        Public lngStpMaxQty As Long '* max step volume for qoutes request
    End Class
    Public Class clsL2LPParams
        Public lngLP_ClnID As Long
        Public strLP_LongName As String
        Public strLP_ShortName As String
        Public lngLP_OrderMinQty As Long 'Min volume for a request - taken from clsInstrLP
        Public lngLP_DivisQty As Long '- taken from clsInstrLP
        Public lngLP_OrderMaxQty As Long 'Max volume for a request - taken from clsInstrLP
    End Class
    Public Class clsMrktPrx
        Public dblBid As Double = 0
        Public dblAsk As Double = 0
    End Class

    Public Class clsMrktPrxHistoryItem
        Implements INotifyPropertyChanged
        Private _tickDate As Date
        ''' <summary>
        ''' Each setter in this class stores the value first and then notifies with a name string
        ''' that must match the property name exactly, or bindings miss the update. The notification
        ''' fires even when the assigned value equals the old one.
        ''' </summary>
        Public Property tickDate() As Date
            Get
                Return _tickDate
            End Get
            Set(ByVal value As Date)
                _tickDate = value
                OnPropertyChanged("tickDate")
            End Set
        End Property

        Private _dblBid As Double
        Public Property dblBid() As Double
            Get
                Return _dblBid
            End Get
            Set(ByVal value As Double)
                _dblBid = value
                OnPropertyChanged("dblBid")
            End Set
        End Property

        Private _dblAsk As Double
        Public Property dblAsk() As Double
            Get
                Return _dblAsk
            End Get
            Set(ByVal value As Double)
                _dblAsk = value
                OnPropertyChanged("dblAsk")
            End Set
        End Property

        Private _dblTrendA As Double
        Public Property dblTrendA() As Double
            Get
                Return _dblTrendA
            End Get
            Set(ByVal value As Double)
                _dblTrendA = value
                OnPropertyChanged("dblTrendA")
            End Set
        End Property

        Private _dblTrendB As Double
        Public Property dblTrendB() As Double
            Get
                Return _dblTrendB
            End Get
            Set(ByVal value As Double)
                _dblTrendB = value
                OnPropertyChanged("dblTrendB")
            End Set
        End Property

        ''' <summary>
        ''' Raises PropertyChanged on the calling thread. An exception thrown by a subscriber is
        ''' caught and discarded, so it does not propagate out of the property setter that triggered
        ''' it.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal name As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Catch ex As Exception

            End Try
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    End Class

    Public Class clsInstOCS
        Public Property lngID As Long = 0
        ''' <summary>
        ''' Fixed array with indices 0 to 1439, so 1440 bytes. It is allocated with every instance
        ''' and stays zero-filled until assigned.
        ''' </summary>
        Public arrScheme(1439) As Byte
    End Class

End Namespace
