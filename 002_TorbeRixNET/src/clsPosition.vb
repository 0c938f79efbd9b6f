' Models one open trading position for data binding: it holds quantity, average price, limit and
' stop prices and a trailing-stop distance, and derives from them the P/L, margin, fee, value and
' pip figures a grid shows. Price ticks arrive through the PropertyChanged event of the instrument
' looked up when strDispCode is set; CurInstrumentPropertyChanged re-raises the dependent property
' names and drives MoveTrStopPrice, which ratchets the stop price and batches stop-loss updates to
' oPosData.SendLSP. Computed properties cache nothing and recalculate through calc from oMrkt and
' oFM on every read; the P/L and margin functions return 0 while either is Nothing. The
' constructor subscribes to shared DeltaEvents events, so DisposeMe has to be called to detach
' them.
Imports System.ComponentModel
Imports System
Imports System.Collections.ObjectModel
Public Class clsPosition
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Number of local trailing moves after which MoveTrStopPrice sends the new stop to the server;
    ''' the counter also starts at this value, so the first qualifying tick sends at once.
    ''' </summary>
    Const CHNG_TR_STOP_PRICE_AFTER_NMOVES As Integer = 2
    ''' <summary>
    ''' Passed as the delay argument of SendLSP when a batch of trailing moves is sent.
    ''' </summary>
    Const DELAY_TR_STOP_UPDATE_ON_DS_SRVR As Integer = 3
    ''' <summary>
    ''' Seconds after the last local trailing move when a pending, not yet sent stop is pushed to
    ''' the server even without further moves.
    ''' </summary>
    Const UPDATE_TR_STOP_PRICE_ON_DS_AFTER As Integer = 180

    Dim lngPosID As Long
    Dim lngPosInstrID As Long
    Dim strDispCode_loc As String = ""
    Dim dblPosCount_loc As Double = 0
    Dim dblAverPrice_loc As Double = 0
    Dim dblTotalReval_loc As Double = 0
    Dim dblFeesInstr_loc As Double = 0
    Dim strCurIDTax_loc As String = ""
    ''' <summary>
    ''' Realised P/L in the instrument currency; PosHistoryResult converts it to the client currency
    ''' and adds it to the open result.
    ''' </summary>
    Dim dblWinTotal_loc As Double = 0 'Total P&L closed towards this position
    Dim dblPosSPrx_loc As Double = 0
    Dim dblPosLPrx_loc As Double = 0
    Dim dtLogicPosDateTime As DateTime
    Dim _intKind As Integer = 0
    Dim DailyRevalSI_loc As Double = 0
    Dim _isResultInAccountCurrency As Boolean
    Dim _IsValueInAccCurrency As Boolean

    ''' <summary>
    ''' Counts trailing moves not yet sent. 0 means nothing is pending; values from 1 up to the
    ''' threshold mean the stop moved locally only.
    ''' </summary>
    Dim intTrStopIsMoved As Integer = CHNG_TR_STOP_PRICE_AFTER_NMOVES
    ''' <summary>
    ''' Time of the last local trailing move, compared against UPDATE_TR_STOP_PRICE_ON_DS_AFTER.
    ''' </summary>
    Dim dtLastTrailingMovment As Date = Nothing
    Dim dblPosSPrxOnSrvr_loc As Double = 0
    ''' <summary>
    ''' Trailing distance. For OTC indices and futures it is in points of 10^intRound_Pips; for
    ''' other kinds it is compared directly with a price difference. It is a Double despite the
    ''' prefix.
    ''' </summary>
    Dim intTrPips_loc As Double = 0

    Dim IntIsVisble_loc As Integer = 1

    Dim _isLogicalPos As Boolean

    Dim _mergeThisPos As Boolean

    Public removeLogPosition As Boolean

    Dim _curInstrument As clsInstr
    ''' <summary>
    ''' Child positions of this position, searched by GetLogicPosItemByID.
    ''' </summary>
    Dim collLogicPositions As ObservableCollectionEx(Of clsPosition)

    Dim _Fee As Double
    Dim _LastInterestVal As Double
    Dim _IsTakeProfitStopLossInResult As Boolean
    Dim _DontShowClosePosButton As Boolean
    Dim _DontShowRootClosePosButton As Boolean

    Dim _lngClnPosID As Long
    Property lngClnPosID As Long
        Get
            Return _lngClnPosID
        End Get
        Set(value As Long)
            _lngClnPosID = value
        End Set
    End Property

    Public lngInstrID As Long = 0
    Public strFeedCode As String = ""
    Public intRound_Pips As Integer = 0
    Public dblMargin As Double = 0
    Public strPosCurrID As String = ""
    Public intHasChnge As Integer = 1
    Public intHasChnged As Integer = 0
    Public oFM As New Classes.clsFullMatch
    Public oMrkt As Classes.clsMrktPrx
    Public strPosTS As String = ""
    Public dblOldUM As Double = 0
    Public dblOldPL As Double = 0
    Public dblOldTR As Double = 0
    Public dtLastExecutedTrStop As Date = Date.Now

    ''' <summary>
    ''' Carries the request status of the limit, stop and trailing-stop legs.
    ''' </summary>
    Public Delegate Sub LSPStatusChanged(limitStatus As LSP_REQ_STATUS, stopStatus As LSP_REQ_STATUS, trsStatus As LSP_REQ_STATUS)
    Public Event LSPStatusChangedEvent As LSPStatusChanged
    ''' <summary>
    ''' A VB event can only be raised inside its declaring class, so this public wrapper lets other
    ''' code fire LSPStatusChangedEvent.
    ''' </summary>
    Public Sub RaiseLSPStatusChangedEvent(limitStatus As LSP_REQ_STATUS, stopStatus As LSP_REQ_STATUS, trsStatus As LSP_REQ_STATUS)
        RaiseEvent LSPStatusChangedEvent(limitStatus, stopStatus, trsStatus)
    End Sub

    ''' <summary>
    ''' Handles the first QuotesReceived event and then unsubscribes, so margin and result bindings
    ''' refresh once when quotes become available.
    ''' </summary>
    Private Sub QuotesInitialized(sender As Object, e As EventArgs)
        RemoveHandler Globals.DeltaEvents.QuotesReceived, AddressOf QuotesInitialized
        OnPropertyChanged("dblPosMargin")
        OnPropertyChanged("dblResult")
    End Sub

    ''' <summary>
    ''' Trailing-stop ratchet, called on each relevant tick with the closing-side price and the
    ''' current spread. It moves dblPosSPrx only in the position's favour and decides when the moved
    ''' stop goes to the server. Example (futures, intRound_Pips 1, so pipsMult 10): a long with
    ''' stop 100.0, trailing 20, market 103.0 gives points (103-100)*10 = 30 &gt; 20, so the new
    ''' stop is round(103 - 20/10, 2) = 101.0.
    ''' </summary>
    Private Sub MoveTrStopPrice(ByVal dblMrktPrice As Double, ByVal dblSpread As Double)
        Dim dblNewStoplossPoints As Double = 0
        Dim newStoplossPrice As Double = 0
        Dim pipsMult As Double = 1

        ' Any runtime error jumps to L0 and is cleared, so a failed tick leaves the trailing state
        ' as it was at the point of failure.
        On Error GoTo L0

        If dblMrktPrice <= 0 Or oPosData Is Nothing Then Return

        ' A stop price of 0 with a trailing distance set means the stop was removed, so the
        ' trailing state is reset to its initial values.
        If dblPosSPrx_loc = 0 And intTrPips_loc > 0 Then
            intTrPips_loc = 0
            intTrStopIsMoved = CHNG_TR_STOP_PRICE_AFTER_NMOVES
            dblPosSPrxOnSrvr_loc = 0
        End If

        If intTrPips_loc = 0 Or dblPosSPrx_loc = 0 Then Return

        ' Only these kinds measure distance in points; for every other kind pipsMult stays 1 and
        ' distances are raw price differences.
        If IntKind = Kind.OTCindices Or IntKind = Kind.Futures Then
            pipsMult = 10 ^ intRound_Pips
        End If

        ' Points are the distance from the current stop to the market in the favourable direction.
        ' For a short, the stop sits above the price and the new stop is placed above it. Rounding
        ' keeps one digit more than intRound_Pips.
        If dblPosCount_loc < 0 Then 'short position
            dblNewStoplossPoints = (dblPosSPrx_loc - dblMrktPrice) * pipsMult
            If (IntKind = Kind.OTCindices Or IntKind = Kind.Futures) Then dblNewStoplossPoints = Math.Truncate(dblNewStoplossPoints)
            newStoplossPrice = Math.Round(dblMrktPrice + (intTrPips_loc / pipsMult), intRound_Pips + 1)
        ElseIf dblPosCount_loc > 0 Then  'long position
            dblNewStoplossPoints = (dblMrktPrice - (dblPosSPrx_loc)) * pipsMult
            If (IntKind = Kind.OTCindices Or IntKind = Kind.Futures) Then dblNewStoplossPoints = Math.Truncate(dblNewStoplossPoints)
            newStoplossPrice = Math.Round(dblMrktPrice - (intTrPips_loc / pipsMult), intRound_Pips + 1)
        End If

        ' The stop moves only when the market is further than the trailing distance from it, so it
        ' never moves back toward the market.
        If dblNewStoplossPoints > intTrPips_loc Then 'this is a market improvement in the trailing stop position
            dblPosSPrx = newStoplossPrice
            intTrStopIsMoved = intTrStopIsMoved + 1
            dtLastTrailingMovment = Date.Now
        End If

        ' Threshold reached: the stop is sent with the configured delay and the counter resets. A
        ' return value of 1 sets the counter back to the threshold, so the next tick sends again.
        ' A position still at its initial counter value sends on its first tick even without a
        ' move.
        If intTrStopIsMoved >= CHNG_TR_STOP_PRICE_AFTER_NMOVES Then
            intTrStopIsMoved = 0
            If oPosData IsNot Nothing Then
                Dim sendLspReturn As Integer = oPosData.SendLSP(lngClnPosID, dblPosLPrx_loc, dblPosSPrx_loc, 2, intTrPips_loc, _isLogicalPos, DELAY_TR_STOP_UPDATE_ON_DS_SRVR, 0, True)
                If sendLspReturn = 1 Then
                    intTrStopIsMoved = CHNG_TR_STOP_PRICE_AFTER_NMOVES
                End If
            End If
        ElseIf intTrStopIsMoved > 0 Then

            If DateDiff(DateInterval.Second, dtLastTrailingMovment, Date.Now) >= UPDATE_TR_STOP_PRICE_ON_DS_AFTER Then
                intTrStopIsMoved = 0
                oPosData.SendLSP(lngClnPosID, dblPosLPrx_loc, dblPosSPrx_loc, LSP_TYPE.StopLoss, intTrPips_loc, _isLogicalPos, 0, 0, True)
            ElseIf dblNewStoplossPoints <= (3 * dblSpread) / 2 Then
                intTrStopIsMoved = 0
                oPosData.SendLSP(lngClnPosID, dblPosLPrx_loc, dblPosSPrx_loc, LSP_TYPE.StopLoss, intTrPips_loc, _isLogicalPos, 0, 0, True)
            End If
        End If

' Reached both after an error and on normal completion.
L0:
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reacts to price ticks of CurInstrument. Longs are valued on the Bid and shorts on the Ask,
    ''' so only the side matching the sign of the position raises the dependent notifications and
    ''' feeds MoveTrStopPrice. Flat positions ignore both. Exceptions are swallowed so a bad tick
    ''' cannot break the instrument's event chain.
    ''' </summary>
    Private Sub CurInstrumentPropertyChanged(ByVal oInstr_loc As Object, ByVal e_loc As System.ComponentModel.PropertyChangedEventArgs)

        Try

            Select Case e_loc.PropertyName
                Case "Bid"

                    If dblPosCount > 0 Then
                        ' The prices are looked up for this position's quantity, and their
                        ' difference is passed as the spread.
                        Dim dblAsk As Double = CurInstrument.GetBidAskByQty(CLng(dblPosCount), BidAsk.Ask)
                        Dim dblBid As Double = CurInstrument.GetBidAskByQty(CLng(dblPosCount), BidAsk.Bid)
                        OnPropertyChanged("dblCurPrice")
                        OnPropertyChanged("dblResult")
                        OnPropertyChanged("ResultInPips")
                        OnPropertyChanged("PosHistoryResult")
                        OnPropertyChanged("PosValue")
                        OnPropertyChanged("CurrentPositionTooltip")

                        OnPropertyChanged("dblPosMargin")

                        If intTrPips > 0 Then
                            MoveTrStopPrice(dblBid, dblAsk - dblBid)
                        End If
                    End If

                Case "Ask"

                    If dblPosCount < 0 Then 'short position
                        ' CLng of a negative count is passed here, since the position is short.
                        Dim ddblAsk As Double = CurInstrument.GetBidAskByQty(CLng(dblPosCount), BidAsk.Ask)
                        Dim ddblBid As Double = CurInstrument.GetBidAskByQty(CLng(dblPosCount), BidAsk.Bid)
                        OnPropertyChanged("dblCurPrice")
                        OnPropertyChanged("dblResult")
                        OnPropertyChanged("ResultInPips")
                        OnPropertyChanged("PosHistoryResult")
                        OnPropertyChanged("PosValue")
                        OnPropertyChanged("CurrentPositionTooltip")

                        OnPropertyChanged("dblPosMargin")

                        If intTrPips > 0 Then
                            MoveTrStopPrice(ddblAsk, ddblAsk - ddblBid)
                        End If
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops the market and rate objects; afterwards the P/L and margin functions return 0.
    ''' </summary>
    Public Function destroy() As Integer
        oMrkt = Nothing
        oFM = Nothing
        Return 0
    End Function

    ''' <summary>
    ''' Margin for the given quantity in account currency. The sign only picks the price direction;
    ''' the absolute quantity is used. Example: rate 0.05, quantity -10000, price 1.2, conversion
    ''' 0.9 gives 0.05*10000*1.2*0.9 = 540. Returns 0 for a zero quantity or when a price lookup
    ''' fails; the failure is logged and reported through Error_loc.
    ''' </summary>
    Function GetUsedMargin(ByVal dblPosQtty As Double, ByRef Error_loc As DTError) As Double
        Dim strDir As String = "B"
        Dim dblMrktPrice As Double = 0
        Dim dblMrktToAccRate As Double = 0
        Dim dblAbsPosQtty As Double = 0
        Dim marginPercentageNatAdded As Double = 0
        Dim dblMargin_loc As Double = 0

        ' These early returns happen before Error_loc is reset, so the caller's value is left
        ' untouched.
        If oMrkt Is Nothing Then Return 0
        If oFM Is Nothing Then Return 0

        Error_loc = DTError.NoError

        If dblPosQtty <> 0 Then
            dblAbsPosQtty = dblPosQtty
        Else
            Return 0
        End If

        dblMargin_loc = dblMargin

        If dblAbsPosQtty < 0 Then strDir = "S"

        dblAbsPosQtty = Math.Abs(dblAbsPosQtty)

        dblMrktPrice = calc.GetMrktPrxOf(oMrkt, strDir, Error_loc)
        If Error_loc <> DTError.NoError Then
            Util1.WriteToErrorLog("*** GetUsedMargin : An error occurred while the function was calculating the P/L of " & strDispCode_loc & " position." & vbCrLf & Error_loc & ".")
            Return 0
        End If

        dblMrktToAccRate = calc.GetFMMrktPrx(oFM, "BS", Error_loc)
        If Error_loc <> DTError.NoError Then
            Util1.WriteToErrorLog("*** GetUsedMargin : An error occurred while the function was calculating the used margin for " & strDispCode_loc & " position." & vbCrLf & Error_loc & ".")
            Return 0
        End If

        ' When additional client margin applies, the percentage from oAddMargin depends on the
        ' notional and on the instrument group, and is added to the base rate.
        If oClnPrms.IsClnAdditionalMargin Then
            If Not oAddMargin Is Nothing Then
                marginPercentageNatAdded = oAddMargin.GetMargAdd(dblAbsPosQtty * dblMrktPrice, CurInstrument.Currency, CurInstrument.instGroupMargID)
                dblMargin_loc = dblMargin + marginPercentageNatAdded
            End If
        End If

        ' Index or futures positions already priced in the client currency outside spread betting
        ' use a per-unit margin, without price or conversion. Example: margin 2 and quantity 50
        ' gives 100.
        If (CurInstrument.intKind = Kind.OTCindices Or CurInstrument.intKind = Kind.Futures) And oClnPrms.strClnCurrency = CurInstrument.FirstCurrency And Not Globals.Company.SpreadBetting Then
            Return dblMargin_loc * dblAbsPosQtty
        Else
            Return dblMargin_loc * dblAbsPosQtty * dblMrktPrice * dblMrktToAccRate
        End If

    End Function

    ''' <summary>
    ''' Open P/L in account currency: quantity times (direction price minus average price) times the
    ''' conversion rate. Example: long 1000 at 1.1000, price 1.1050, rate 0.9 gives 4.5. For a
    ''' short, the negative quantity flips the sign. Returns 0 on a lookup error, which is logged
    ''' and left in Error_loc.
    ''' </summary>
    Function GetPL(ByRef Error_loc As DTError) As Double
        Dim strDir As String = "B"
        Dim dblPrice As Double = 0
        Dim dblMrktToAccRate As Double = 0

        If oMrkt Is Nothing Then Return 0
        If oFM Is Nothing Then Return 0

        Error_loc = DTError.NoError

        'sell direction is when the position qtty is negative
        If dblPosCount_loc < 0 Then strDir = "S"

        dblPrice = calc.GetMrktPrxOf(oMrkt, strDir, Error_loc)
        If Error_loc <> DTError.NoError Then
            Util1.WriteToErrorLog("*** GetPL: An error occurred while the function was calculating the P/L of " & strDispCode_loc & " position." & vbCrLf & Error_loc & ".")
            Return 0
        End If

        dblMrktToAccRate = calc.GetFMMrktPrx(oFM, "BS", Error_loc)
        If Error_loc <> DTError.NoError Then
            Util1.WriteToErrorLog("*** GetPL: An error occurred while the function was calculating the P/L of " & strDispCode_loc & " position." & vbCrLf & Error_loc & ".")
            Return 0
        End If

        Return dblPosCount_loc * (dblPrice - dblAverPrice_loc) * dblMrktToAccRate
    End Function

    ''' <summary>
    ''' Same P/L as GetPL but without the account-currency conversion; any lookup error is ignored
    ''' and any exception is logged, returning 0.
    ''' </summary>
    Function GetPLinInstrCurr() As Double

        Dim strDir As String = "B"
        Dim dblPrice As Double = 0
        Dim dblMrktToAccRate As Double = 0
        Dim error_loc As DTError

        Try
            If Not oMrkt Is Nothing And Not oFM Is Nothing Then
                'sell direction is when the position qtty is negative
                If dblPosCount_loc < 0 Then strDir = "S"

                dblPrice = calc.GetMrktPrxOf(oMrkt, strDir, error_loc)

                Return dblPosCount_loc * (dblPrice - dblAverPrice_loc)
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("GetPLinInstrCurr " + strDispCode_loc + vbCrLf + ex.Message)
        End Try

        Return 0

    End Function

    Function GetTR(ByRef Error_loc As DTError) As Double
        Dim dblTR As Double = 0
        Error_loc = DTError.NoError
        Return dblTR
    End Function

    ''' <summary>
    ''' Returns the first child whose lngClnPosID matches, or Nothing when there are no children or
    ''' no match. Duplicates resolve to the first in collection order.
    ''' </summary>
    Public Function GetLogicPosItemByID(lngLogicPosID As Long) As clsPosition
        If LogicalPositions Is Nothing Then Return Nothing

        Dim PosList As IEnumerable(Of clsPosition) = (From pos In LogicalPositions Where pos.lngClnPosID = lngLogicPosID)
        Dim Positions As New ObservableCollection(Of clsPosition)(PosList)

        If Positions.Count = 0 Then
            Return Nothing
        Else
            Return Positions(0)
        End If
    End Function

#Region "properties part"

    Public Property FeedCode() As String
        Get
            Return strFeedCode
        End Get
        Set(ByVal Value As String)
            strFeedCode = Value
        End Set
    End Property

    Public Property strDispCode() As String
        Get
            Return strDispCode_loc
        End Get
        Set(ByVal Value As String)
            ' Only a changed code re-resolves the instrument and subscribes to its ticks.
            ' DisposeMe later detaches the handler from the instrument found by the current code.
            If Value <> strDispCode_loc Then
                OnPropertyChanged("strDispCode")
                CurInstrument = oInstData.getInstrByDCode(Value)
                If CurInstrument IsNot Nothing Then
                    AddHandler CurInstrument.PropertyChanged, AddressOf CurInstrumentPropertyChanged
                End If

            End If
            strDispCode_loc = Value
        End Set
    End Property

    Public Property dblPosCount() As Double
        Get
            Return dblPosCount_loc
        End Get
        Set(ByVal Value As Double)
            ' Quantity drives almost every derived figure, so all dependent bindings are
            ' refreshed, but only on a real change.
            If dblPosCount_loc <> Value Then
                dblPosCount_loc = Value
                OnPropertyChanged("dblPosCount")
                OnPropertyChanged("StopLossResultCell")
                OnPropertyChanged("TakeProfitResultCell")
                OnPropertyChanged("posFeeTotal")
                OnPropertyChanged("GridPosCount")
                OnPropertyChanged("PosValue")
                OnPropertyChanged("CurrentPositionTooltip")
                OnPropertyChanged("dblResult")
                OnPropertyChanged("ResultInPips")
                OnPropertyChanged("posStake")
                OnPropertyChanged("BuySell")
                OnPropertyChanged("dblPosMargin")
            End If
        End Set
    End Property

    Public ReadOnly Property posStake() As Double
        Get
            ' Reads _curInstrument directly and needs an instrument to be set.
            Return calc.QtyToStake(dblPosCount, _curInstrument.SpreadBettingSize)
        End Get
    End Property

    Public ReadOnly Property BuySell() As String
        Get
            If dblPosCount < 0 Then
                Return "S"
            Else
                Return "B"
            End If
        End Get
    End Property

    Public ReadOnly Property GridPosCount() As Double
        Get
            ' For futures and OTC indices the grid shows lots, that is the quantity divided by
            ' BASE_LOT.
            If IntKind = Kind.Futures Or IntKind = Kind.OTCindices Then
                Return dblPosCount / BASE_LOT
            Else
                Return dblPosCount
            End If
        End Get
    End Property

    Public Property dblAverPrice() As Double
        Get
            Return dblAverPrice_loc
        End Get
        Set(ByVal Value As Double)
            ' The stored value is rounded to the instrument's precision, while the comparison uses
            ' the unrounded input, so a value that rounds to the stored price still raises the
            ' notifications.
            If dblAverPrice_loc <> Value Then
                If CurInstrument IsNot Nothing Then
                    dblAverPrice_loc = Math.Round(Value, CurInstrument.RoundProperty)
                Else
                    dblAverPrice_loc = Value
                End If

                OnPropertyChanged("dblAverPrice")
                OnPropertyChanged("PosValue")
                OnPropertyChanged("CurrentPositionTooltip")
            End If
        End Set
    End Property

    Public Property dblTotalReval() As Double
        Get
            Return dblTotalReval_loc
        End Get
        Set(ByVal Value As Double)
            If dblTotalReval_loc <> Value Then
                dblTotalReval_loc = Value
                OnPropertyChanged("dblTotalReval")
            End If
        End Set
    End Property

    Public Property DailyRevalSI() As Double
        Get
            Return DailyRevalSI_loc
        End Get
        Set(ByVal Value As Double)
            If DailyRevalSI_loc <> Value Then
                DailyRevalSI_loc = Value
                OnPropertyChanged("DailyRevalSI")
                OnPropertyChanged("BestExecTotalProfit")
            End If
        End Set
    End Property

    Public Property dblFeesInstr() As Double
        Get
            Return dblFeesInstr_loc
        End Get
        Set(ByVal Value As Double)
            ' Kept to two decimals; no change notification is raised.
            dblFeesInstr_loc = Math.Round(Value, 2)
        End Set
    End Property

    ''' <summary>
    ''' Fee for the position from calc.GetFee. For shares, indices and metals the base is the
    ''' notional converted to client currency; for other kinds it is the raw quantity. Rounded to
    ''' cents.
    ''' </summary>
    Public ReadOnly Property posFee() As Double
        Get
            Dim Error_loc As DTError
            Dim Val As Double
            Dim dblFee As Double

            Val = dblPosCount

            If CurInstrument.Kind = InstrumentKind.Shares Or CurInstrument.Kind = InstrumentKind.Indices Or CurInstrument.Kind = InstrumentKind.Metals Then
                Val = dblPosCount * dblAverPrice

                Val = calc.CurrConvert(CurInstrument.Currency, Val, oClnPrms.strClnCurrency, "BS", Error_loc)
            End If

            dblFee = calc.GetFee(Val, CurInstrument.intFeeType, Error_loc)

            Return Math.Round(dblFee, 2)
        End Get
    End Property

    ''' <summary>
    ''' Total fee: calc.GetFee on the notional converted to EUR (or to GBP under spread betting)
    ''' plus the stored instrument fee. Futures use the raw quantity instead. Rounded to two
    ''' decimals.
    ''' </summary>
    Public ReadOnly Property posFeeTotal() As Double
        Get
            Dim Error_loc As DTError
            Dim dblQty As Double

            Dim dblFee As Double

            dblQty = dblPosCount

            If CurInstrument.Kind <> InstrumentKind.Futures Then
                If Not Globals.Company.SpreadBetting Then
                    dblQty = calc.CurrConvert(CurInstrument.Currency, dblQty * dblAverPrice, "EUR", "BS", Error_loc)
                Else
                    dblQty = calc.CurrConvert(CurInstrument.Currency, dblQty * dblAverPrice, "GBP", "BS", Error_loc)
                End If
            End If

            dblFee = calc.GetFee(dblQty, CurInstrument.intFeeType, Error_loc)
            dblFee = dblFeesInstr + dblFee

            Return Math.Round(dblFee, 2)
        End Get
    End Property

    Public ReadOnly Property PosValueCurrency() As String
        Get
            ' Must mirror the branches of PosValue so the displayed currency matches the number.
            ' For FX the base currency is the first three characters of FeedCode.
            If (CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses) And Not Company.SpreadBetting Then
                If IsValueInAccCurrency And Left(CurInstrument.FeedCode, 3) <> oClnPrms.strClnCurrency Then
                    Return oClnPrms.strClnCurrency
                Else
                    Return Left(CurInstrument.FeedCode, 3)
                End If
            Else
                If IsValueInAccCurrency Then
                    Return oClnPrms.strClnCurrency
                Else
                    Return CurInstrument.Currency
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PosValue() As Double
        Get
            Dim PosValue_loc As Double
            Dim Error_loc As DTError

            ' FX outside spread betting: the quantity already is the value in the base currency,
            ' unless the account-currency view is on and the base differs. In that case the
            ' notional is converted from the instrument currency. Other kinds use quantity times
            ' average price, optionally converted.
            If (CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses) And Not Company.SpreadBetting Then
                If IsValueInAccCurrency And Left(CurInstrument.FeedCode, 3) <> oClnPrms.strClnCurrency Then
                    PosValue_loc = calc.CurrConvert(CurInstrument.Currency, dblPosCount * dblAverPrice, oClnPrms.strClnCurrency, "BS", Error_loc)
                Else
                    PosValue_loc = dblPosCount
                End If
            Else
                If IsValueInAccCurrency Then
                    PosValue_loc = calc.CurrConvert(CurInstrument.Currency, dblPosCount * dblAverPrice, oClnPrms.strClnCurrency, "BS", Error_loc)
                Else
                    PosValue_loc = dblPosCount * dblAverPrice
                End If
            End If

            Return Math.Round(PosValue_loc, 2)
        End Get
    End Property

    Dim _PosValueInPercent As Double
    Public Property PosValueInPercent() As Double
        Get
            Return _PosValueInPercent
        End Get
        Set(ByVal value As Double)
            If _PosValueInPercent <> value Then
                _PosValueInPercent = value
                OnPropertyChanged("PosValueInPercent")
            End If
        End Set
    End Property

    Public Property strCurIDTax() As String
        Get
            Return strCurIDTax_loc
        End Get
        Set(ByVal Value As String)
            strCurIDTax_loc = Value
        End Set
    End Property

    Public Property Fee As Double
        Get
            Return Math.Round(_Fee, 2)
        End Get
        Set(ByVal value As Double)
            If _Fee <> value Then
                _Fee = value
                OnPropertyChanged("Fee")
            End If
        End Set
    End Property

    Public Property LastInterestVal As Double
        Get
            Return Math.Round(_LastInterestVal, 2)
        End Get
        Set(ByVal value As Double)
            If _LastInterestVal <> value Then
                _LastInterestVal = value
                OnPropertyChanged("LastInterestVal")
            End If
        End Set
    End Property

    Public Property dblWinTotal() As Double
        Get
            Return dblWinTotal_loc
        End Get
        Set(ByVal Value As Double)
            If dblWinTotal_loc <> Value Then
                dblWinTotal_loc = Value
                OnPropertyChanged("dblWinTotal")
                OnPropertyChanged("PosHistoryResult")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lifetime result in client currency: open P/L minus total fees plus the realised dblWinTotal
    ''' converted from the instrument currency. GetPL resets Error_loc before the conversion reuses
    ''' it.
    ''' </summary>
    Public ReadOnly Property PosHistoryResult() As Double
        Get
            Dim res As Double
            Dim Error_loc As DTError = DTError.NoError
            res = GetPL(Error_loc) - posFeeTotal

            res = Math.Round(calc.CurrConvert(CurInstrument.Currency, dblWinTotal, oClnPrms.strClnCurrency, "BS", Error_loc), 2) + res
            res = Math.Round(res, 2)

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Distance from the average price to the market in the favourable direction; intMul flips the
    ''' sign for shorts. FX is scaled to pips: long at 1.1000, price 1.1025, intRound_Pips 4 gives
    ''' 0.0025*10^4 = 25. Other kinds return the raw price difference.
    ''' </summary>
    Public ReadOnly Property ResultInPips() As Double
        Get
            Dim Error_loc As DTError = DTError.NoError
            Dim intMul As Integer = 1
            Dim strDir As String = "B"
            Dim dblPrice As Double = 0
            Dim Result As Double = 0

            If dblPosCount_loc = 0 Then
                Return 0
            End If

            If Not oMrkt Is Nothing And Not oFM Is Nothing Then
                Error_loc = DTError.NoError
                'sell direction is when the position qtty is negative
                If dblPosCount_loc < 0 Then
                    strDir = "S"
                    intMul = -1 * intMul
                End If


                dblPrice = calc.GetMrktPrxOf(oMrkt, strDir, Error_loc)

            End If

            If CurInstrument.Kind = InstrumentKind.Crosses Or CurInstrument.Kind = InstrumentKind.Majors Then
                Result = intMul * (dblPrice - dblAverPrice) * (10 ^ CurInstrument.intRound_Pips)
                Result = Math.Round(Result, 2)
            Else
                Result = intMul * (dblPrice - dblAverPrice)
                Result = Math.Round(Result, 2)
            End If

            Return Result
        End Get
    End Property

    Public Property dblPosLPrx() As Double
        Get
            Return dblPosLPrx_loc
        End Get
        Set(ByVal Value As Double)
            If dblPosLPrx_loc <> Value Then
                dblPosLPrx_loc = Value
                OnPropertyChanged("dblPosLPrx")
                OnPropertyChanged("TakeProfitResultCell")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text form of TakeProfitResultCell with its currency code. The rate lookup only checks for an
    ''' error, and the numeric conversion happens in TakeProfitResultCell. The numeric returns
    ''' become the string "0".
    ''' </summary>
    Public ReadOnly Property strPosLResult() As String
        Get
            If Me.dblPosLPrx = 0 Then Return 0

            If IsResultInAccountCurrency Then
                Dim Error_loc As DTError = DTError.NoError
                Dim dblMrktToAccRate As Double

                If Not oFM Is Nothing Then
                    dblMrktToAccRate = calc.GetFMMrktPrx(oFM, "BS", Error_loc)

                    If Error_loc <> DTError.NoError Then Return 0

                    Return String.Format("{0:###,##0.00} {1}", TakeProfitResultCell, oClnPrms.strClnCurrency)

                Else
                    Return 0
                End If
            Else
                Return String.Format("{0:###,##0.00} {1}", TakeProfitResultCell, strPosCurrID)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Result if the limit price were hit: (limit - average) * quantity, converted to account
    ''' currency when requested. The sign of the quantity handles shorts: short 1000 at 1.10 with
    ''' limit 1.08 gives (-0.02)*(-1000) = 20. Returns 0 when no limit is set or no rate is
    ''' available.
    ''' </summary>
    Public ReadOnly Property TakeProfitResultCell() As Double
        Get
            If Me.dblPosLPrx = 0 Then Return 0

            If IsResultInAccountCurrency Then
                Dim Error_loc As DTError = DTError.NoError
                Dim dblMrktToAccRate As Double

                If Not oFM Is Nothing Then
                    dblMrktToAccRate = calc.GetFMMrktPrx(oFM, "BS", Error_loc)

                    If Error_loc <> DTError.NoError Then Return 0

                    Return Math.Round((dblPosLPrx - dblAverPrice) * dblPosCount * dblMrktToAccRate, 2)
                Else
                    Return 0
                End If

            Else
                Return Math.Round((dblPosLPrx - dblAverPrice) * dblPosCount, 2)
            End If
        End Get

    End Property

    ''' <summary>
    ''' Value of one tick, 0.1^intRound_Pips per unit times quantity, converted from the position
    ''' currency to client currency. Example: intRound_Pips 4 and quantity 10000 give 1 before
    ''' conversion.
    ''' </summary>
    Public ReadOnly Property strChangePerTick() As String
        Get
            Dim Error_loc As DTError = DTError.NoError
            Dim dblChanagePerTick As Double = 0
            dblChanagePerTick = Math.Pow(0.1, CurInstrument.intRound_Pips) * dblPosCount_loc
            dblChanagePerTick = calc.CurrConvert(strPosCurrID, dblChanagePerTick, oClnPrms.strClnCurrency, "BS", Error_loc)
            Return String.Format("{0:###,##0.00###} {1}", Math.Round(dblChanagePerTick, CurInstrument.intRound_Pips), oClnPrms.strClnCurrency)
        End Get
    End Property

    Public Property dblPosSPrx() As Double
        Get
            Return dblPosSPrx_loc
        End Get
        Set(ByVal Value As Double)
            If dblPosSPrx_loc <> Value Then
                dblPosSPrx_loc = Value
                OnPropertyChanged("dblPosSPrx")
                OnPropertyChanged("StopLossResultCell")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text form of StopLossResultCell; the rate lookup only detects errors, and numeric returns
    ''' become "0".
    ''' </summary>
    Public ReadOnly Property strPosSResult() As String
        Get
            If dblPosSPrx = 0 Then Return 0

            If IsResultInAccountCurrency Then

                If Not oFM Is Nothing Then
                    Dim error_loc As DTError = DTError.NoError
                    Dim dblMrktToAccRate As Double

                    dblMrktToAccRate = calc.GetFMMrktPrx(oFM, "BS", error_loc)
                    If error_loc <> DTError.NoError Then
                        Return 0
                    End If

                    Return String.Format("{0:###,##0.00} {1}", StopLossResultCell, oClnPrms.strClnCurrency)
                Else
                    Return 0
                End If
            Else
                Return String.Format("{0:###,##0.00} {1}", StopLossResultCell, strPosCurrID)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Result if the stop price were hit, built like TakeProfitResultCell. A long stopped below its
    ''' average price gives a negative value.
    ''' </summary>
    Public ReadOnly Property StopLossResultCell() As Double
        Get
            If dblPosSPrx = 0 Then Return 0

            If IsResultInAccountCurrency Then

                If Not oFM Is Nothing Then
                    Dim error_loc As DTError = DTError.NoError
                    Dim dblMrktToAccRate As Double

                    dblMrktToAccRate = calc.GetFMMrktPrx(oFM, "BS", error_loc)
                    If error_loc <> DTError.NoError Then
                        Return 0
                    End If

                    Return Math.Round((dblPosSPrx - dblAverPrice) * dblPosCount * dblMrktToAccRate, 2)
                Else
                    Return 0
                End If
            Else
                Return Math.Round((dblPosSPrx - dblAverPrice) * dblPosCount, 2)
            End If
        End Get
    End Property

    Public Property dblPosSPrxOnSrvr() As Double
        Get
            Return dblPosSPrxOnSrvr_loc
        End Get
        Set(ByVal Value As Double)
            If dblPosSPrxOnSrvr_loc <> Value Then
                dblPosSPrxOnSrvr_loc = Value
                OnPropertyChanged("dblPosSPrxOnSrvr")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not reset the trailing counter; MoveTrStopPrice resets its own state only
    ''' when the stop price is 0.
    ''' </summary>
    Public Property intTrPips() As Double
        Get
            Return intTrPips_loc
        End Get
        Set(ByVal Value As Double)

            If intTrPips_loc <> Value Then
                intTrPips_loc = Value
                OnPropertyChanged("intTrPips")
            End If
        End Set
    End Property

    Public Property IntIsVisble() As Integer
        Get
            Return IntIsVisble_loc
        End Get
        Set(ByVal Value As Integer)
            IntIsVisble_loc = Value
            OnPropertyChanged("IntIsVisble")
        End Set
    End Property

    ''' <summary>
    ''' Raises notifications on every set, even when the value is the same, and stores the choice in
    ''' UserSettings, which the constructor of each new position reads.
    ''' </summary>
    Public Property IsResultInAccountCurrency() As Boolean
        Get
            Return _isResultInAccountCurrency
        End Get
        Set(ByVal Value As Boolean)
            _isResultInAccountCurrency = Value
            OnPropertyChanged("IsResultInAccountCurrency")
            OnPropertyChanged("dblResult")
            OnPropertyChanged("ResultInPips")
            OnPropertyChanged("PosCurrID")
            OnPropertyChanged("StopLossResultCell")
            OnPropertyChanged("TakeProfitResultCell")
            OnPropertyChanged("CurrentPositionTooltip")

            UserSettings.IsResultInAccCurr = Value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as IsResultInAccountCurrency, for the value columns.
    ''' </summary>
    Public Property IsValueInAccCurrency() As Boolean
        Get
            Return _IsValueInAccCurrency
        End Get
        Set(ByVal Value As Boolean)
            _IsValueInAccCurrency = Value
            OnPropertyChanged("IsValueInAccCurrency")
            OnPropertyChanged("PosValue")
            OnPropertyChanged("PosValueCurrency")

            UserSettings.IsValueInAccCurrency = Value
        End Set
    End Property

    Public Property IntKind() As Integer
        Get
            Return _intKind
        End Get
        Set(ByVal Value As Integer)
            _intKind = Value
            OnPropertyChanged("IntKind")
        End Set
    End Property

    ''' <summary>
    ''' Price at which the position would close: Bid for a long, Ask for a short, 0 when flat.
    ''' </summary>
    Public ReadOnly Property dblCurPrice() As Double
        Get
            If oMrkt Is Nothing Then Return 0
            If dblPosCount > 0 Then
                Return oMrkt.dblBid
            ElseIf dblPosCount < 0 Then
                Return oMrkt.dblAsk
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property dblResult() As Double
        Get
            ' Account-currency mode goes through GetPL and its conversion; otherwise the result is
            ' the plain price difference in the instrument currency.
            If IsResultInAccountCurrency Then
                Dim Error_loc As DTError = DTError.NoError
                Dim dblRes As Double = (GetPL(Error_loc))
                Return Math.Round(dblRes, 2)
            Else
                Return Math.Round((dblCurPrice - dblAverPrice) * dblPosCount, 2)
            End If
        End Get
    End Property

    Public ReadOnly Property PosCurrID() As String
        Get
            If IsResultInAccountCurrency Then
                Return oClnPrms.strClnCurrency
            Else
                Return strPosCurrID
            End If
        End Get
    End Property

    Public ReadOnly Property ClnCurrency As String
        Get
            Return oClnPrms.strClnCurrency
        End Get
    End Property

    Public ReadOnly Property isMasterAccount() As Boolean
        Get
            Return oClnPrms.isMasterAccount
        End Get
    End Property

    Public ReadOnly Property dblPosMargin() As Double
        Get
            Dim posMargin As Double
            Dim Error_loc As DTError = DTError.NoError

            ' Any margin calculation error is shown as 0.
            posMargin = GetUsedMargin(dblPosCount_loc, Error_loc)
            If Error_loc = DTError.NoError Then
                Return posMargin
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property LogicPosDateTimeGrid() As String
        Get
            If _isLogicalPos Then
                Return LogicPosDateTime.ToString
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property LogicPosDateTime() As DateTime
        Get
            Return dtLogicPosDateTime
        End Get
        Set(ByVal Value As DateTime)
            dtLogicPosDateTime = Value
            OnPropertyChanged("LogicPosDateTime")
            OnPropertyChanged("LogicPosDateTimeGrid")
        End Set
    End Property

    Public ReadOnly Property HiddenField() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Setting this refreshes the instrument-dependent bindings but does not subscribe to price
    ''' ticks; only the strDispCode setter does.
    ''' </summary>
    Property CurInstrument As clsInstr
        Get
            Return _curInstrument
        End Get
        Set(value As clsInstr)
            _curInstrument = value
            OnPropertyChanged("CurInstrument")
            OnPropertyChanged("posFeeTotal")
            OnPropertyChanged("posInstrName")
            OnPropertyChanged("InstrumentName")
            OnPropertyChanged("isFutures")
        End Set
    End Property

    Public Property IsLogicalPos() As Boolean
        Get
            Return _isLogicalPos
        End Get
        Set(ByVal Value As Boolean)
            _isLogicalPos = Value
            OnPropertyChanged("IsLogicalPos")
        End Set
    End Property

    Public Property MergeThisPos() As Boolean
        Get
            Return _mergeThisPos
        End Get
        Set(ByVal Value As Boolean)
            _mergeThisPos = Value
            OnPropertyChanged("MergeThisPos")
        End Set
    End Property

    Public Property LogicalPositions As ObservableCollectionEx(Of clsPosition)
        Get
            Return collLogicPositions
        End Get
        Set(value As ObservableCollectionEx(Of clsPosition))
            collLogicPositions = value
        End Set
    End Property

    Public ReadOnly Property isFutures As Boolean
        Get
            If CurInstrument.intKind = InstrumentKind.Futures Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property posInstrName() As String
        Get
            Return CurInstrument.strDispCode & " " & "(" & CurInstrument.strName & ")"
        End Get
    End Property

    Public ReadOnly Property InstrumentName() As String
        Get
            Return CurInstrument.strName
        End Get
    End Property

    Public ReadOnly Property AFR() As String
        Get
            ' Display text for the client's automatic futures rollover setting; AFRChangeInfo
            ' refreshes it when DeltaEvents.AFRChange fires.
            If oClnPrms.clnAutoFuturesRollover = True Then
                Return My.Resources.Resources.Activated
            Else
                Return My.Resources.Resources.Deactivated
            End If

        End Get
    End Property

    Public ReadOnly Property CurrentPositionTooltip() As String
        Get
            If IsResultInAccountCurrency Then
                ' Quantity, average price, P/L and current price in one tooltip line, labelled in
                ' the same currency dblResult uses.
                Return dblPosCount & " x " & dblAverPrice & "   P/L " & dblResult & " " & oClnPrms.strClnCurrency & "  at  " & dblCurPrice
            Else
                Return dblPosCount & " x " & dblAverPrice & "   P/L " & dblResult & " " & CurInstrument.Currency & "  at  " & dblCurPrice
            End If

        End Get
    End Property

    Public Property IsTakeProfitStopLossInResult As Boolean
        Get
            Return _IsTakeProfitStopLossInResult
        End Get
        Set(value As Boolean)
            _IsTakeProfitStopLossInResult = value
            OnPropertyChanged("IsTakeProfitStopLossInResult")
            OnPropertyChanged("TakeProfitCell")
            OnPropertyChanged("StopLossCell")

            UserSettings.IsTakeProfitStopLossInResult = value
        End Set
    End Property

    ''' <summary>
    ''' Shows either the limit price or its would-be result, depending on the shared display toggle.
    ''' </summary>
    Public ReadOnly Property TakeProfitCell() As Double
        Get
            If IsTakeProfitStopLossInResult Then
                Return TakeProfitResultCell
            Else
                Return dblPosLPrx
            End If
        End Get
    End Property

    Public ReadOnly Property StopLossCell() As Double
        Get
            If IsTakeProfitStopLossInResult Then
                Return StopLossResultCell
            Else
                Return dblPosSPrx
            End If
        End Get
    End Property

    Dim _PositionOpenOrdId As Long
    Public Property PositionOpenOrdId As Long
        Get
            Return _PositionOpenOrdId
        End Get
        Set(value As Long)
            _PositionOpenOrdId = value
            OnPropertyChanged("PositionOpenOrdId")
        End Set
    End Property

    Dim _PositionTypeOpenOrd As Integer
    Public Property PositionTypeOpenOrd As Integer
        Get
            Return _PositionTypeOpenOrd
        End Get
        Set(value As Integer)
            _PositionTypeOpenOrd = value
            OnPropertyChanged("PositionTypeOpenOrd")
        End Set
    End Property

    Public ReadOnly Property isFromCondOrder() As Boolean
        Get
            ' True only for positions opened by an order of the OpnPosOrd type.
            Return PositionOpenOrdId > 0 And PositionTypeOpenOrd = e_UpdLSPtype.OpnPosOrd
        End Get
    End Property

    Public Property DontShowClosePosButton() As Boolean
        Get
            Return _DontShowClosePosButton
        End Get
        Set(ByVal value As Boolean)
            _DontShowClosePosButton = value
            OnPropertyChanged("DontShowClosePosButton")
        End Set
    End Property

    Public Property DontShowRootClosePosButton() As Boolean
        Get
            Return _DontShowRootClosePosButton
        End Get
        Set(ByVal value As Boolean)
            _DontShowRootClosePosButton = value
            OnPropertyChanged("DontShowRootClosePosButton")
        End Set
    End Property

#End Region 'properties part

#Region "events part"

    ''' <summary>
    ''' Exceptions from listeners are swallowed so setters never fail. A throwing handler still
    ''' stops the remaining handlers of that raise.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try

    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Runs on logout so pending local trailing moves reach the server before the session ends.
    ''' </summary>
    Private Sub SaveTrailingStop(s As Object, e As EventArgs)
        Try
            If intTrStopIsMoved > 0 And intTrPips > 0 And dblPosCount <> 0 And oPosData IsNot Nothing Then
                ' if the trailing stop order had triggered, then to send a delayed stoploss request to the dealing server
                oPosData.SendLSP(lngClnPosID, dblPosLPrx_loc, dblPosSPrx_loc, LSP_TYPE.StopLoss, intTrPips_loc, _isLogicalPos, 0, 0, True)
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub AFRChangeInfo(s As Object, e As EventArgs)
        OnPropertyChanged("AFR")
    End Sub

#End Region 'events part

#Region "destructor part"

    ''' <summary>
    ''' Detaches from the instrument and from the DeltaEvents events. Those event sources hold
    ''' references to this instance through the handlers, so it must be called when the position is
    ''' discarded.
    ''' </summary>
    Public Sub DisposeMe()
        Dim clnInst As clsInstr
        clnInst = oInstData.getInstrByDCode(strDispCode_loc)

        If clnInst IsNot Nothing Then
            RemoveHandler clnInst.PropertyChanged, AddressOf CurInstrumentPropertyChanged
        End If
        RemoveHandler DeltaEvents.LogOutEvent, AddressOf SaveTrailingStop
        RemoveHandler DeltaEvents.AFRChange, AddressOf AFRChangeInfo
        RemoveHandler DeltaEvents.QuotesReceived, AddressOf QuotesInitialized

        Me.Finalize()
    End Sub

#End Region 'destructor part

    ''' <summary>
    ''' Subscribes to logout, rollover-setting and quote events, then applies the user's saved
    ''' display choices through the property setters, which raise their notifications.
    ''' </summary>
    Public Sub New()
        AddHandler DeltaEvents.LogOutEvent, AddressOf SaveTrailingStop
        AddHandler DeltaEvents.AFRChange, AddressOf AFRChangeInfo

        IsResultInAccountCurrency = UserSettings.IsResultInAccCurr
        IsValueInAccCurrency = UserSettings.IsValueInAccCurrency

        AddHandler DeltaEvents.QuotesReceived, AddressOf QuotesInitialized
    End Sub

End Class
