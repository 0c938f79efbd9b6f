''' <summary>
''' Holds one order row of a position history for data binding: the order's size, side, price and
''' date, the position before and after it, and its result and estimated profit or loss. Setters
''' store the value and raise PropertyChanged, sometimes also for derived names, so bound grids
''' refresh. The grid strings show sells as negative counts and add the count including the
''' remaining quantity in brackets. Stake versions use the instrument's spread-betting size, and
''' results are converted to the account currency with the instrument's market rate while
''' IsResultInAccountCurrency is True.
''' </summary>
Public Class clsPosHistParam
    Implements System.ComponentModel.INotifyPropertyChanged
    Private _lngOrdID As Long
    Private _dblOrdCount As Double
    Private _strBuySell As String
    Private _dblOrdPrice As Double
    Private _OrdDate As Date
    Private _lngRemQtty As Long
    Private _dblOldPosCnt As Double
    Private _dblOldPosAvrPr As Double
    Private _dblCurrPosCnt As Double
    Private _dblCurrPosAvrPr As Double
    Private _dblCurrOrdRes As Double
    Private _dblEstimatedPL As Double
    Private _isResultInAccountCurrency As Boolean = True
    Private _page As Integer
    Private _instrumentRound As Integer
    Public strTimeStamp As String = ""
    ''' <summary>
    ''' The stake, currency and converted-result getters read this instance without a null check, so
    ''' it must be assigned before they are read.
    ''' </summary>
    Public curInstrument As clsInstr
    Public Property lngOrdID() As Long
        Get
            Return _lngOrdID
        End Get
        Set(ByVal value As Long)
            _lngOrdID = value
            OnPropertyChanged("lngOrdID")
        End Set
    End Property

    ''' <summary>
    ''' Also notifies both grid strings, since each is built from this count.
    ''' </summary>
    Public Property dblOrdCount() As Double
        Get
            Return _dblOrdCount
        End Get
        Set(ByVal value As Double)
            _dblOrdCount = value
            OnPropertyChanged("dblOrdCount")
            OnPropertyChanged("dblOrdCountGrid")
            OnPropertyChanged("dblOrdStakeGrid")
        End Set
    End Property

    ''' <summary>
    ''' Count as a stake using curInstrument.SpreadBettingSize. Sells are negated, and when
    ''' lngRemQtty is positive the stake of count plus remaining quantity follows in brackets.
    ''' </summary>
    Public ReadOnly Property dblOrdStakeGrid As String
        Get
            Dim remQtty As Double = 0
            If _lngRemQtty > 0 Then
                remQtty = _lngRemQtty
            End If
            If _strBuySell = "S" Then
                If _lngRemQtty > 0 Then
                    Return String.Format("{0} ({1})", (calc.QtyToStake(_dblOrdCount, curInstrument.SpreadBettingSize) * -1).ToString(), (calc.QtyToStake(_dblOrdCount + _lngRemQtty, curInstrument.SpreadBettingSize) * -1).ToString())
                Else
                    Return (calc.QtyToStake(_dblOrdCount, curInstrument.SpreadBettingSize) * -1).ToString()
                End If
            Else
                If _lngRemQtty > 0 Then
                    Return String.Format("{0} ({1})", calc.QtyToStake(_dblOrdCount, Me.curInstrument.SpreadBettingSize).ToString(), calc.QtyToStake(_dblOrdCount + _lngRemQtty, Me.curInstrument.SpreadBettingSize).ToString())
                Else
                    Return calc.QtyToStake(_dblOrdCount, Me.curInstrument.SpreadBettingSize).ToString()
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Example: a sell of 5 with lngRemQtty 3 gives '-5 (-8)'; a buy of 5 with no remaining
    ''' quantity gives '5'.
    ''' </summary>
    Public ReadOnly Property dblOrdCountGrid As String
        Get
            Dim remQtty As Double = 0
            If _lngRemQtty > 0 Then
                remQtty = _lngRemQtty
            End If
            If _strBuySell = "S" Then
                If _lngRemQtty > 0 Then
                    Return String.Format("{0} ({1})", (_dblOrdCount * -1).ToString(), ((_dblOrdCount + _lngRemQtty) * -1).ToString())
                Else
                    Return (_dblOrdCount * -1).ToString()
                End If
            Else
                If _lngRemQtty > 0 Then
                    Return String.Format("{0} ({1})", _dblOrdCount.ToString(), (_dblOrdCount + _lngRemQtty).ToString())
                Else
                    Return _dblOrdCount.ToString()
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Also raises dblOrdCount for bindings that depend on the side.
    ''' </summary>
    Public Property strBuySell() As String
        Get
            Return _strBuySell
        End Get
        Set(ByVal value As String)
            _strBuySell = value
            OnPropertyChanged("strBuySell")
            OnPropertyChanged("dblOrdCount")
        End Set
    End Property

    Public Property dblOrdPrice() As Double
        Get
            Return _dblOrdPrice
        End Get
        Set(ByVal value As Double)
            _dblOrdPrice = value
            OnPropertyChanged("dblOrdPrice")
        End Set
    End Property

    ''' <summary>
    ''' The change is announced under the name strOrdDate, not OrdDate.
    ''' </summary>
    Public Property OrdDate() As Date
        Get
            Return _OrdDate
        End Get
        Set(ByVal value As Date)
            _OrdDate = value
            OnPropertyChanged("strOrdDate")
        End Set
    End Property

    ''' <summary>
    ''' Only positive values add the bracketed figure to the grid strings.
    ''' </summary>
    Public Property lngRemQtty() As Long
        Get
            Return _lngRemQtty
        End Get
        Set(ByVal value As Long)
            _lngRemQtty = value
            OnPropertyChanged("lngRemQtty")
        End Set
    End Property

    Public Property dblOldPosCnt() As Double
        Get
            Return _dblOldPosCnt
        End Get
        Set(ByVal value As Double)
            _dblOldPosCnt = value
            OnPropertyChanged("dblOldPosCnt")
        End Set
    End Property

    Public Property dblOldPosAvrPr() As Double
        Get
            Return _dblOldPosAvrPr
        End Get
        Set(ByVal value As Double)
            _dblOldPosAvrPr = value
            OnPropertyChanged("dblOldPosAvrPr")
        End Set
    End Property

    Public Property dblCurrPosCnt() As Double
        Get
            Return _dblCurrPosCnt
        End Get
        Set(ByVal value As Double)
            _dblCurrPosCnt = value
            OnPropertyChanged("dblCurrPosCnt")
        End Set
    End Property
    ''' <summary>
    ''' Current count as a stake using curInstrument.SpreadBettingSize.
    ''' </summary>
    Public ReadOnly Property dblCurrPosStake() As Double
        Get
            Return calc.QtyToStake(_dblCurrPosCnt, Me.curInstrument.SpreadBettingSize)
        End Get
    End Property

    Public Property dblCurrPosAvrPr() As Double
        Get
            Return _dblCurrPosAvrPr
        End Get
        Set(ByVal value As Double)
            _dblCurrPosAvrPr = value
            OnPropertyChanged("dblCurrPosAvrPr")
        End Set
    End Property

    ''' <summary>
    ''' In account-currency mode the stored result is multiplied by the rate from calc.GetFMMrktPrx
    ''' on the instrument's oFM (for example, 100 at rate 1.25 reads 125). If the rate call reports
    ''' an error, the getter returns 0. Otherwise the stored value is returned unchanged.
    ''' </summary>
    Public Property dblCurrOrdRes() As Double
        Get
            If Me.IsResultInAccountCurrency Then
                Dim rate As Double
                Dim deerror As DTError = DTError.NoError
                rate = calc.GetFMMrktPrx(Me.curInstrument.oFM, "BS", deerror)
                If deerror = DTError.NoError Then
                    Return _dblCurrOrdRes * rate
                End If
            Else
                Return _dblCurrOrdRes
            End If
            Return 0
        End Get
        Set(ByVal value As Double)
            _dblCurrOrdRes = value
            OnPropertyChanged("dblCurrOrdRes")
        End Set
    End Property
    ''' <summary>
    ''' Stored result without any currency conversion.
    ''' </summary>
    Public ReadOnly Property dblCurrOrdResOrig() As Double
        Get
            Return _dblCurrOrdRes
        End Get
    End Property
    ''' <summary>
    ''' Converted like dblCurrOrdRes; on a rate error it returns Nothing, which for a Double is 0.
    ''' </summary>
    Public Property dblEstimatedPL() As Double
        Get
            If Me.IsResultInAccountCurrency Then
                Dim rate As Double
                Dim deerror As DTError = DTError.NoError
                rate = calc.GetFMMrktPrx(Me.curInstrument.oFM, "BS", deerror)
                If deerror = DTError.NoError Then
                    Return _dblEstimatedPL * rate
                End If
            Else
                Return _dblEstimatedPL
            End If
            Return Nothing
        End Get
        Set(ByVal value As Double)
            _dblEstimatedPL = value
            OnPropertyChanged("dblEstimatedPL")
        End Set
    End Property

    Public Property Page() As Integer
        Get
            Return _page
        End Get
        Set(ByVal value As Integer)
            _page = value
            OnPropertyChanged("Page")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True. Changing it re-announces Currency and both converted values so bound views
    ''' re-read them.
    ''' </summary>
    Public Property IsResultInAccountCurrency() As Boolean
        Get
            Return _isResultInAccountCurrency
        End Get
        Set(ByVal value As Boolean)
            _isResultInAccountCurrency = value
            OnPropertyChanged("IsResultInAccountCurrency")
            OnPropertyChanged("Currency")
            OnPropertyChanged("dblEstimatedPL")
            OnPropertyChanged("dblCurrOrdRes")
        End Set
    End Property

    ''' <summary>
    ''' Client currency in account-currency mode, otherwise the instrument's own currency.
    ''' </summary>
    Public ReadOnly Property Currency As String
        Get
            If Me.IsResultInAccountCurrency = True Then
                Return Globals.oClnPrms.strClnCurrency
            Else
                Return Me.curInstrument.Currency
            End If
        End Get
    End Property

    Public Property InstrumentRound() As Integer
        Get
            Return _instrumentRound
        End Get
        Set(ByVal value As Integer)
            _instrumentRound = value
            OnPropertyChanged("InstrumentRound")

        End Set
    End Property
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Exceptions thrown by handlers are caught, so setters never fail because of a listener.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

End Class
