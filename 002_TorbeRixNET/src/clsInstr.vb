' Holds one tradable instrument's quote and schedule state for data binding, raising
' PropertyChanged from most setters so grids and panels refresh. Prices arrive through the rounded
' Bid/Ask setters, which remember the previous value. Each QuotesReceived event then runs
' SetQuoteVisualState, which turns those moves into up/down highlight states that fade after a
' number of events. Quantity-adjusted bid/ask and spread values are derived on request from the
' current prices and the SpreadQty, SpreadStep and instSprMaxStep settings. Market-open status and
' the next open/close time come from a per-minute weekday bit scheme in oOCMS when it has an ID,
' and otherwise from open/close time strings; the result is cached per minute in
' intMarketStateChckMinute and LastIsMarketOpen, and a bounded tick history is kept in
' PriceActivityCollection.
Imports TorbeRix.NET.Classes
Imports System.ComponentModel

Public Class clsInstr
    Implements INotifyPropertyChanged

    Public strFeedCode As String = ""
    Public lngInstrID As Long = 0
    Public strDispCode As String = ""
    ''' <summary>
    ''' intRound is the number of decimals every price setter rounds to, and intRound_Pips is the
    ''' power of ten that turns a price difference into pips; with intRound 4 and intRound_Pips 4, a
    ''' move of 0.0003 is 3 pips.
    ''' </summary>
    Public intRound As Integer = 0
    Public intRound_Pips As Integer = 0
    Public strCurrency As String = ""
    Public intKind As Integer = 0
    ''' <summary>
    ''' dblSpread is a plain public field; the Spread property reads and writes dblRealSpread
    ''' instead, so the two hold separate values.
    ''' </summary>
    Public dblSpread As Double = 0
    Dim dblRealSpread As Double = 0
    Private _strName As String = ""
    Private _MarketOpenCloseHour As String = ""
    Public lngIsVisible As Long = 0
    ''' <summary>
    ''' ShowOrderChng, and oCashInstr further down, are declared without a type and so are Object.
    ''' </summary>
    Public ShowOrderChng = 0
    Public strURL As String = ""
    Public dblMargin As Double = 0
    Public strNoShortPos As String = ""
    Public strNoLongPos As String = ""
    Public intFeeType As Integer = 0
    Public lngLinkedInstrID As Long = 0
    Public strFormatStr As String = ""
    Public strFormatStr_1 As String = ""
    Public strFormatStr_2 As String = ""
    ''' <summary>
    ''' GetSpread reads its bid and ask from this object, not from the rounded Bid/Ask of this
    ''' class.
    ''' </summary>
    Public oMrkt As New clsMrktPrx
    Public dblTrend As Double = 0
    Public dblTrendA As Double = 0

    ''' <summary>
    ''' Backing fields of Bid and Ask; assigning them directly skips rounding, previous-value
    ''' tracking and change notification.
    ''' </summary>
    Public gridBid As Double
    Public gridAsk As Double
    ''' <summary>
    ''' Second price pair read by GetBidAskOrigByQty; the quantity-based widening there is applied
    ''' to these instead of Bid and Ask.
    ''' </summary>
    Public dblBidOrig As Double = 0.0
    Public dblAskOrig As Double = 0.0
    Public dblLow As Double = 0.0
    Public dblHi As Double = 0.0
    Public dblTotal As Double = 0.0
    Public dblOpen As Double = 0.0
    Public dblClose As Double = 0.0
    Public oCashInstr = Nothing
    ''' <summary>
    ''' When its lngID is above zero, its arrScheme is indexed by minute of day (0 to 1439) and each
    ''' entry is a bit mask of the weekdays open in that minute; IsMrktOpen, GetMarketOpenCloseHour
    ''' and GetMarketTradingHoursDigScheme all read it.
    ''' </summary>
    Public Property oOCMS As New clsInstOCS
    ''' <summary>
    ''' Market times held as strings; IsMrktOpen compares them with the current time text as
    ''' strings, so they must share one fixed-width time format for the comparison to order
    ''' correctly.
    ''' </summary>
    Public strOpenMarket As String = ""
    Public strCloseMarket As String = ""
    Public strMonOpenMrkt As String = ""
    ''' <summary>
    ''' Extra Friday cutoff used by the string path of IsMrktOpen in addition to strCloseMarket.
    ''' </summary>
    Public strFriCloseMrkt As String = "23:00:00"
    Public oFM As New clsFullMatch
    Public frozen As Integer
    Public dblChange As Double
    Public dblChangePips As Double
    Private boolIsChangeInPips As Boolean
    Private intCwTabIndxs As Integer = 0
    Public intOldCwTabIndxs As Integer = -1
    ''' <summary>
    ''' Minute of day of the last IsMrktOpen evaluation; -1 means none yet, and while the minute is
    ''' unchanged IsMrktOpen returns LastIsMarketOpen without recomputing.
    ''' </summary>
    Public intMarketStateChckMinute As Integer = -1
    Public intIsL2 As Integer = 0
    Public oL2Offers As clsL2Offers
    Public removeThisItem As Boolean = True
    Public PositionInTab As Integer() = {9999, 9999, 9999, 9999}

    ''' <summary>
    ''' Tick history filled by AddToPriceActivityColl and trimmed from the front to
    ''' UserSettings.MaxSavedQuotes entries; exposed as PriceActivityCollection.
    ''' </summary>
    Private _priceActivityCollection As New ObservableCollectionEx(Of clsMrktPrxHistoryItem)
    ''' <summary>
    ''' Background of quote in Quotes Grid
    ''' </summary>
    Private _intQuoteBackground As Integer = 0
    ''' <summary>
    ''' Set by TrendA from the sign of its value (1, -1 or 0), in the same way that Trend sets
    ''' _intQuoteBackground.
    ''' </summary>
    Private _intQuoteBackgroundA As Integer = 0

    Private _isDragging As Boolean
    Private _level2Bid As Double
    Private _level2Ask As Double
    Private _SpreadQty As Double
    Private _SpreadStep As Double
    Private _SpreadBettingSize As Integer
    Private _instGroupMargID As Integer
    Private _instSprMaxStep As Integer

    ''' <summary>
    ''' Backing fields for the eight Sentiment properties below.
    ''' </summary>
    Private dblSentimentAllBuy As Double
    Private dblSentimentAllSell As Double
    Private dblSentimentAllPosSell As Double
    Private dblSentimentAllPosBuy As Double
    Private dblSentimentTopBuy As Double
    Private dblSentimentTopSell As Double
    Private dblSentimentTopPosSell As Double
    Private dblSentimentTopPosBuy As Double
    Private _StartBid As Double
    Private _Move As Double
    Private _BigChange As Boolean
    Private _IsBigChangeOpen As Boolean

    Private _StartDateMarketMove As DateTime
    Private _Country As String

    Private _ExpiryDate As DateTime
    Private _SaveTickData As Boolean
    Private _SaveTickDataForm As Boolean
    Private _MarketTradingHours As String = ""

    Public Property SaveTickData() As Boolean
        Get
            Return _SaveTickData
        End Get
        Set(ByVal value As Boolean)
            _SaveTickData = value
        End Set
    End Property

    Public Property SaveTickDataForm() As Boolean
        Get
            Return _SaveTickDataForm
        End Get
        Set(ByVal value As Boolean)
            _SaveTickDataForm = value
        End Set
    End Property

    ''' <summary>
    ''' Each new instance subscribes to the shared QuotesReceived event, so SetQuoteVisualState runs
    ''' for every instrument created each time that event is raised.
    ''' </summary>
    Public Sub New()
        'Initialaze current instrument visual state property ( clear)
        AddHandler Globals.DeltaEvents.QuotesReceived, AddressOf Me.SetQuoteVisualState
    End Sub

    ''' <summary>
    ''' Spread of oMrkt in price units, spread-bet units or pips. inPips = 1 gives the raw spread
    ''' times 10^intRound_Pips, rounded to 2 places: Ask 1.2350 and Bid 1.2345 with intRound 4 and
    ''' intRound_Pips 4 give 0.0005, then 5. Any other inPips gives the raw spread or, when the
    ''' company uses spread betting, the raw spread times SpreadBettingSize (a size of 10 gives
    ''' 0.005). Any exception, such as oMrkt being Nothing, yields 0.
    ''' </summary>
    Public Function GetSpread(Optional ByVal inPips As Integer = 0) As Double

        Dim dblCurrSpread As Double = 0.0

        Try
            dblCurrSpread = Math.Round(oMrkt.dblAsk - oMrkt.dblBid, intRound)

            ' This branch is skipped when inPips is 1, so the pip value always starts from the
            ' unscaled spread.
            If Globals.Company.SpreadBetting And inPips <> 1 Then
                dblCurrSpread = Math.Round((oMrkt.dblAsk - oMrkt.dblBid) * _
                                    Me.SpreadBettingSize, intRound)
            End If

            If inPips = 1 Then
                dblCurrSpread = Math.Round(dblCurrSpread * (10 ^ intRound_Pips), 2)
            End If
        Catch ex As Exception
            dblCurrSpread = 0.0
        End Try

        Return dblCurrSpread

    End Function
    ''' <summary>
    ''' Bid or ask widened by an extra spread that grows with order size. The step count is |ordQty|
    ''' \ SpreadQty, capped at instSprMaxStep, times SpreadStep. Half the extra is taken off the
    ''' bid, and the ask is rebuilt from that bid plus the current spread plus the full extra, so it
    ''' ends half the extra above Ask. Example: Bid 1.2345, Ask 1.2347, qty 250000, SpreadQty
    ''' 100000, SpreadStep 0.0001, intRound 4 give 2 steps, extra 0.0002, bid 1.2344 and ask 1.2348.
    ''' </summary>
    Public Function GetBidAskByQty(ByVal ordQty As Long, ByVal BA As BidAsk) As Double

        Dim dblCurrSpread As Double = 0.0
        Dim dblBidFinal As Double
        Dim dblAskFinal As Double
        ' With On Error Resume Next, a failing statement is skipped and execution goes on, so no
        ' exception leaves this function.
        On Error Resume Next

        ' Without positive prices, a non-zero quantity, both spread settings and client
        ' parameters, the unchanged Bid or Ask is returned.
        If (Bid > 0.0 And Ask > 0.0) And _
        ordQty <> 0 And _
        SpreadQty <> 0.0 And _
        SpreadStep <> 0.0 And _
        Not Globals.oClnPrms Is Nothing Then

            ' The \ operator converts its operands to whole numbers before dividing. If
            ' instSprMaxStep is 0, any quantity of at least one step yields an extra of 0, so the
            ' plain prices come back.
            If (Math.Abs(ordQty) \ SpreadQty) > instSprMaxStep Then
                dblCurrSpread = instSprMaxStep * SpreadStep
            Else
                dblCurrSpread = ((Math.Abs(ordQty) \ SpreadQty) * SpreadStep)
            End If

            ' A quantity below one SpreadQty gives 0 steps and no extra, so the Else branch
            ' returns the plain prices.
            If dblCurrSpread > 0.0 Then
                Dim dblCurrSpreadCurrent As Double
                dblCurrSpreadCurrent = Math.Abs(Ask - Bid)

                dblCurrSpread = Math.Round(dblCurrSpread, intRound)
                dblBidFinal = Math.Round(Bid - (Math.Round((dblCurrSpread / 2), intRound)), intRound)

                If BA = BidAsk.Bid Then
                    Return dblBidFinal
                End If

                ' Built from the adjusted bid: 1.2344 + 0.0002 + 0.0002 = 1.2348 in the example
                ' above, half the extra above Ask.
                dblAskFinal = dblBidFinal + dblCurrSpreadCurrent + dblCurrSpread

                If BA = BidAsk.Ask Then
                    Return dblAskFinal
                End If

            Else

                If BA = BidAsk.Bid Then
                    Return Bid
                ElseIf BA = BidAsk.Ask Then
                    Return Ask
                End If
            End If

        Else

            If BA = BidAsk.Bid Then
                Return Bid
            ElseIf BA = BidAsk.Ask Then
                Return Ask
            End If

        End If

        ' Reached only when BA is neither Bid nor Ask.
        Return 0.0

    End Function

    ''' <summary>
    ''' Same quantity-based widening as GetBidAskByQty, applied to dblBidOrig and dblAskOrig. Both
    ''' must be above zero, or the stored pair is returned unchanged.
    ''' </summary>
    Public Function GetBidAskOrigByQty(ByVal ordQty As Long, ByVal BA As BidAsk) As Double
        Dim dblCurrSpread As Double = 0.0
        Dim dblBidFinal As Double
        Dim dblAskFinal As Double
        On Error Resume Next

        If (dblBidOrig > 0.0 And dblAskOrig > 0.0) And _
        ordQty <> 0 And _
        SpreadQty <> 0.0 And _
        SpreadStep <> 0.0 And _
        Not Globals.oClnPrms Is Nothing Then

            If (Math.Abs(ordQty) \ SpreadQty) > instSprMaxStep Then
                dblCurrSpread = instSprMaxStep * SpreadStep
            Else
                dblCurrSpread = ((Math.Abs(ordQty) \ SpreadQty) * SpreadStep)
            End If

            If dblCurrSpread > 0.0 Then
                Dim dblCurrSpreadCurrent As Double
                dblCurrSpreadCurrent = Math.Abs(dblAskOrig - dblBidOrig)

                dblCurrSpread = Math.Round(dblCurrSpread, intRound)
                dblBidFinal = Math.Round(dblBidOrig - (Math.Round((dblCurrSpread / 2), intRound)), intRound)

                If BA = BidAsk.Bid Then
                    Return dblBidFinal
                End If

                dblAskFinal = dblBidFinal + dblCurrSpreadCurrent + dblCurrSpread

                If BA = BidAsk.Ask Then
                    Return dblAskFinal
                End If

            Else

                If BA = BidAsk.Bid Then
                    Return dblBidOrig
                ElseIf BA = BidAsk.Ask Then
                    Return dblAskOrig
                End If
            End If

        Else

            If BA = BidAsk.Bid Then
                Return dblBidOrig
            ElseIf BA = BidAsk.Ask Then
                Return dblAskOrig
            End If

        End If

        Return 0.0

    End Function


    ''' <summary>
    ''' Whether the market is open at the current minute of Globals.oClnPrms.BaseServerDateTime.
    ''' With an oOCMS scheme, the weekday bit of that minute decides. Otherwise the current time
    ''' text is compared with the open/close strings. The result is cached for the minute in
    ''' intMarketStateChckMinute and LastIsMarketOpen, and MarketOpenCloseHour is refreshed as a
    ''' side effect.
    ''' </summary>
    Public Function IsMrktOpen() As Boolean

        Dim strDay As String = ""
        Dim today As DateTime = Globals.oClnPrms.BaseServerDateTime ' copied from server time at login
        Dim schemeHour As Integer = 0
        Dim schemeMask As Integer = 0
        Dim marketState As Boolean = False
        Dim trdMinutes As Integer = today.Hour * 60 + today.Minute
        ' Cache hit: within the same minute of day, the stored result is returned, so changes to
        ' the scheme or the market strings are seen only from the next minute on.
        If intMarketStateChckMinute = trdMinutes Then
            Return LastIsMarketOpen
        End If

        Dim dtStartDate As String = calc.Loc2SrvTime(today)
        Dim dayOfWeek As Integer = today.DayOfWeek

        Try
            If oOCMS.lngID > 0 Then
                schemeHour = Me.oOCMS.arrScheme(trdMinutes)
                ' The weekday bit is 2^(DayOfWeek+1), which is Sunday 2, Monday 4 and so on up to
                ' Saturday 128. Example: Wednesday 10:00 reads arrScheme(600) with mask 16 and is
                ' open only if that bit is set.
                schemeMask = CInt(2 ^ (dayOfWeek + 1))

                marketState = (schemeHour And schemeMask) = schemeMask
            Else

                If dayOfWeek = 1 Then                   ' monday is 1 not 2 !!!

                    ' On Monday, a non-empty strMonOpenMrkt other than "00:00:00" replaces
                    ' strOpenMarket as the opening time. The close bound is inclusive on Monday
                    ' but exclusive on the other weekdays.
                    If Me.strMonOpenMrkt <> "" And Me.strMonOpenMrkt <> "00:00:00" Then

                        marketState = ((strMonOpenMrkt <= dtStartDate) And (dtStartDate <= Me.strCloseMarket))

                    Else

                        marketState = ((strOpenMarket <= dtStartDate) And (dtStartDate <= Me.strCloseMarket))

                    End If

                ElseIf dayOfWeek = 5 Then      'friday

                    ' Friday must also be before strFriCloseMrkt, so the earlier of the two
                    ' closing times wins.
                    marketState = ((strOpenMarket <= dtStartDate) And (dtStartDate < Me.strFriCloseMrkt) And (dtStartDate < strCloseMarket))

                ElseIf dayOfWeek = 6 Or dayOfWeek = 0 Then

                    ' Saturday and Sunday are always closed on this path; only the scheme path can
                    ' report them open.
                    marketState = False

                Else

                    marketState = ((strOpenMarket <= dtStartDate) And (dtStartDate < Me.strCloseMarket))

                End If

            End If

            ' Runs before LastIsMarketOpen is updated, because it compares the new state with the
            ' previous one; the label is recomputed only when it is empty or the state has just
            ' flipped.
            If Me.MarketOpenCloseHour = "" Or LastIsMarketOpen <> marketState Then
                Me.MarketOpenCloseHour = GetMarketOpenCloseHour(marketState)
            End If

            If marketState Then
                If intMarketStateChckMinute <> trdMinutes Then
                    intMarketStateChckMinute = trdMinutes

                End If

                If Not LastIsMarketOpen Then
                    LastIsMarketOpen = True
                End If
                Return True
            Else
                If intMarketStateChckMinute <> trdMinutes Then
                    intMarketStateChckMinute = trdMinutes

                End If
                If LastIsMarketOpen Then
                    LastIsMarketOpen = False
                End If
                Return False
            End If
        Catch ex As Exception
            ' On any error the market is reported open, and the cached minute and state are left
            ' as they were.
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Text of the next time the market state will differ from CurrentMarketState. With a scheme,
    ''' it steps forward one minute at a time from now, rolling past midnight into the next day,
    ''' until the weekday bit changes. Example: open on Tuesday at 21:58 with Tuesday's bit cleared
    ''' from minute 1320, it stops at 1320 and gives "22:00". A change on a later day gets the
    ''' localized day name as a prefix. Without a scheme, the loop is skipped and the current hh:mm
    ''' is returned; exceptions yield "NaN".
    ''' </summary>
    Public Function GetMarketOpenCloseHour(CurrentMarketState As Boolean) As String
        Dim strDay As String = ""
        Dim today As DateTime = Globals.oClnPrms.BaseServerDateTime

        Dim schemeHour As Integer = 0
        Dim schemeMask As Integer = 0
        Dim ttime As TimeSpan
        Dim searchDay As Boolean = False
        Dim result As String = ""
        Dim From3 As DateTime = New Date(1970, 1, 4)
        Dim trdMinutes As Integer = today.Hour * 60 + today.Minute

        Dim intDayOfWeek As Integer = today.DayOfWeek
        Dim dayCount As Integer = 0
        Dim dtStartDate As String = calc.Loc2SrvTime(today)
        Try
            ' Returns empty when the base server time equals the fixed date held in From3.
            If today = From3 Then
                Return ""
            End If

            If Me.oOCMS.lngID > 0 Then
                Dim bln As Boolean = CurrentMarketState
                While (bln = CurrentMarketState)
                    trdMinutes = trdMinutes + 1

                    ' Midnight rollover: minute 1440 becomes minute 0 of the next day, which has
                    ' its own weekday bit. After more than five rollovers the search gives up and
                    ' returns empty, so a scheme that never changes state cannot loop forever.
                    If trdMinutes >= 1440 Then
                        today = DateAdd(DateInterval.Day, 1, today)
                        intDayOfWeek = today.DayOfWeek
                        trdMinutes = 0
                        searchDay = True
                        dayCount = dayCount + 1
                        If (dayCount > 5) Then
                            Return ""
                        End If
                    End If

                    schemeHour = Me.oOCMS.arrScheme(trdMinutes)

                    schemeMask = CInt(2 ^ (intDayOfWeek + 1))

                    bln = ((schemeHour And schemeMask) = schemeMask)

                End While
            End If

            ' trdMinutes stays below 1440, so the TimeSpan has no day part and Hours/Minutes give
            ' the clock time.
            ttime = New TimeSpan(0, trdMinutes, 0)
            Dim sD As String = ""
            ' A day prefix is added only when the search crossed midnight.
            If searchDay Then
                Select Case intDayOfWeek
                    Case DayOfWeek.Monday
                        sD = My.Resources.Monday

                    Case DayOfWeek.Tuesday
                        sD = My.Resources.Tuesday

                    Case DayOfWeek.Wednesday
                        sD = My.Resources.Wednesday

                    Case DayOfWeek.Thursday
                        sD = My.Resources.Thursday

                    Case DayOfWeek.Friday
                        sD = My.Resources.Friday

                    Case DayOfWeek.Saturday
                        sD = My.Resources.Saturday

                    Case DayOfWeek.Sunday
                        sD = My.Resources.Sunday
                End Select

                sD = sD + " "
            End If



            result = sD + Format(ttime.Hours, "00") + ":" + Format(ttime.Minutes, "00")
        Catch ex As Exception
            result = "NaN"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Minute of day to "HH:mm": 90 gives "01:30" and 1439 gives "23:59". The parameter and result
    ''' are untyped (Object), and values outside 0 to 1439 are not wrapped.
    ''' </summary>
    Public Function ConvertIntMinToTime(ByVal intMinute)
        Dim Hour As Integer = intMinute \ 60
        Dim Minute As Integer = intMinute Mod 60
        ConvertIntMinToTime = String.Format("{0:00}", Hour) + ":" + String.Format("{0:00}", Minute)
        Return ConvertIntMinToTime
    End Function

    ''' <summary>
    ''' Builds one text line per weekday listing the open intervals from oOCMS.arrScheme, shifted by
    ''' Globals.Company.TimeShift minutes. Slots 1 to 7 of arrRes follow VB Weekday numbering (1
    ''' Sunday to 7 Saturday), and bit 2^slot marks that day in a scheme entry, matching the masks
    ''' IsMrktOpen uses. Each day starts as the localized "market closed" text and is rewritten as
    ''' "start - end" pieces joined by " | ". The result is the seven lines joined by CRLF; any
    ''' exception is logged and gives an empty string.
    ''' </summary>
    Public Function GetMarketTradingHoursDigScheme() As String
        Dim schemeHour As Integer

        Dim result As String = ""
        Dim arrDays2(8) As String
        Dim arrRes(8) As String
        Dim ttime As String = ""
        Dim ttimeLast As String = ""
        Dim ix As Integer
        Dim dayOfWeek As Integer
        Dim dayOfWeekPrevious As Integer
        Dim strMarketClosed As String


        Try
            Dim clntShift As Integer = Globals.Company.TimeShift

            ttime = "0"

            ' Initialize arrays: arrDays2 is used as a flag of if the market is open on that day or not. arrRes contains
            ' days of week and market status (close or not) string - 
            ' "Sunday  - Market is Closed | Monday  - 00:00 - 22:00 | Tuesday  - Market is Closed | Wednesday  - Market is Closed| Thursday  - Market is Closed| Friday  - Market is Closed| Saturday  - Market is Closed "

            For ix = 0 To 8
                ' arrDays2 holds 0 or 1 per day slot: 1 while an open interval has been started
                ' for that slot and not yet closed.
                arrDays2(ix) = 0
                arrRes(0) = ""
            Next ix

            strMarketClosed = My.Resources.MarketIsClosed

            arrRes(0) = ""
            arrRes(1) = strMarketClosed
            arrRes(2) = strMarketClosed
            arrRes(3) = strMarketClosed
            arrRes(4) = strMarketClosed
            arrRes(5) = strMarketClosed
            arrRes(6) = strMarketClosed
            arrRes(7) = strMarketClosed


            ' Only slots 2 to 7 (Monday to Saturday) are scanned; Sunday's slot 1 gets text only
            ' from Monday minutes that the shift moves back across midnight.
            For dayOfWeek = 2 To 7
                Dim i As Integer = 0
                For i = 0 To UBound(oOCMS.arrScheme, 1)

                    schemeHour = oOCMS.arrScheme(i)
                    ttimeLast = ttime

                    ' Minutes before the shift belong to the previous slot. With clntShift 120,
                    ' minute 0 becomes 1439 - 120 = 1319 ("21:59") and minute 119 becomes 1438
                    ' ("23:58"), and Monday's early minutes land in slot 1. From minute 120 on,
                    ' the time is i - clntShift, so minute 120 is "00:00".
                    If i < clntShift Then
                        dayOfWeekPrevious = dayOfWeek - 1
                        If dayOfWeekPrevious < 1 Then
                            dayOfWeekPrevious = 7
                        End If
                        ttime = ConvertIntMinToTime(1439 - (clntShift - i))
                    Else
                        dayOfWeekPrevious = dayOfWeek
                        ' On a closed minute the time is taken one minute earlier, so an interval
                        ' ends at its last open minute rather than at the first closed one.
                        If ((schemeHour And (2 ^ dayOfWeek)) <> (2 ^ dayOfWeek)) Then
                            ttime = ConvertIntMinToTime((i - clntShift - 1))
                        Else
                            ttime = ConvertIntMinToTime((i - clntShift))
                        End If
                    End If

                    ' Open minute: if no interval is running for the slot, a new one is started.
                    ' On the last scheme minute, a running interval is closed with the current
                    ' time.
                    If (schemeHour And (2 ^ dayOfWeek)) = (2 ^ dayOfWeek) Then

                        If arrDays2(dayOfWeekPrevious) = 0 Then
                            ' When the slot already has intervals, a new one is normally separated
                            ' by " | ". When the previous end was "21:59" or the new start is
                            ' "22:00", the last end time is cut off instead, so the two pieces
                            ' merge into one interval across that boundary. If the slot still
                            ' reads "market closed", that text is removed first.
                            If Not (Right(arrRes(dayOfWeekPrevious), Len(strMarketClosed)) = strMarketClosed) Then
                                If Not (ttimeLast = "21:59") And Not (ttime = "22:00") Then
                                    arrRes(dayOfWeekPrevious) = arrRes(dayOfWeekPrevious) + " | "
                                Else
                                    arrRes(dayOfWeekPrevious) = Left(arrRes(dayOfWeekPrevious), Len(arrRes(dayOfWeekPrevious)) - Len(ttimeLast))
                                End If
                            Else
                                arrRes(dayOfWeekPrevious) = Replace(arrRes(dayOfWeekPrevious), strMarketClosed, "")
                            End If

                            ' In the merge case no new start is written, which leaves "start - "
                            ' waiting for the next end time.
                            If Not (ttimeLast = "21:59") And Not (ttime = "22:00") Then
                                arrRes(dayOfWeekPrevious) = arrRes(dayOfWeekPrevious) + ttime + " - "
                            End If

                            arrDays2(dayOfWeekPrevious) = 1
                        ElseIf i = UBound(oOCMS.arrScheme, 1) Then
                            arrRes(dayOfWeekPrevious) = arrRes(dayOfWeekPrevious) + ttime
                            arrDays2(dayOfWeekPrevious) = 0
                        End If
                    Else
                        ' A closed minute after an open run ends the interval with the time
                        ' computed above.
                        If arrDays2(dayOfWeekPrevious) = 1 Then
                            arrRes(dayOfWeekPrevious) = arrRes(dayOfWeekPrevious) + ttime
                            arrDays2(dayOfWeekPrevious) = 0
                        End If
                    End If
                Next i
            Next dayOfWeek

            ' Intervals still open after the scan are closed at "23:59" on slots 1 to 5 and at
            ' "20:59" on slot 6 (Friday). A Friday end of "21:00" is also shown as "20:59", and
            ' slot 7 is left as it stands.
            For dayOfWeek = 1 To 7
                If Right(arrRes(dayOfWeek), 3) = " - " Then
                    If (dayOfWeek >= 1 And dayOfWeek < 6) Then
                        arrRes(dayOfWeek) = arrRes(dayOfWeek) + " 23:59"
                    ElseIf dayOfWeek = 6 Then
                        arrRes(dayOfWeek) = arrRes(dayOfWeek) + " 20:59"
                    End If

                End If

                If dayOfWeek = 6 Then
                    arrRes(dayOfWeek) = Replace(arrRes(dayOfWeek), " - 21:00", " - 20:59")
                End If

                result = result + arrRes(dayOfWeek) + vbCrLf

            Next dayOfWeek

            ' Weekday returns 1 to 7 starting from Sunday, the same numbering as arrRes, so this
            ' picks today's line and keeps the part after its first "-".
            Dim tmpS As String = arrRes(Weekday(Today()))
            tmpS = Trim(Right(tmpS, tmpS.Length - InStr(tmpS, "-")))

            ' Calling IsMrktOpen here also refreshes the per-minute cache, LastIsMarketOpen and
            ' MarketOpenCloseHour.
            If IsMrktOpen() = False Then

                Dim result2() As String = tmpS.Split("|")
                Dim dateRes() As String

                For im = 0 To result2.Length - 1
                    dateRes = result2(im).Split("-")
                Next

            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("GetMarketTradingHoursDigScheme: " & ex.Message)
            result = ""
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Two lines, "Open:  &lt;strOpenMarket&gt;" and "Close:  &lt;strCloseMarket&gt;", using
    ''' localized labels; the strings are shown as stored, without any time conversion.
    ''' </summary>
    Public Function GetMarketOpenClose()

        Dim result As String = ""
        Try
            result = String.Format("{0}:  {1}{2}", My.Resources.Open, strOpenMarket, vbCrLf)
            result += String.Format("{0}:  {1}", My.Resources.Close, strCloseMarket)
            Return result
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Lists open and close as weekday plus time. Each stored time is joined to a fixed reference
    ''' date written as day.month.year text, converted by calc.Srv2LocDT and moved back by timeShift
    ''' minutes. GetDayOfWeek then labels it with the weekday it lands on, so a shift across
    ''' midnight changes the day shown. The output is open and close for one reference day, a "..."
    ''' line, then the close for a later reference day; any error gives an empty string.
    ''' </summary>
    Public Function GetMarketOpenCloseExt()

        Dim result As String = ""
        Try
            ' A shift of 120 minutes of its own; the company's TimeShift stays as it is.
            Dim timeShift As Integer = 120
            Dim sDate As DateTime

            If result <> "" Then

                sDate = calc.Srv2LocDT("09.04.2013 " & strOpenMarket)
                ' Example: a converted time of 01:00 moved back 120 minutes becomes 23:00 on the
                ' day before, and GetDayOfWeek then names that earlier day.
                sDate = DateAdd(DateInterval.Minute, timeShift * -1, sDate)
                result += Me.GetDayOfWeek(sDate, My.Resources.Open)

                sDate = calc.Srv2LocDT("09.04.2013 " & strCloseMarket)
                sDate = DateAdd(DateInterval.Minute, timeShift * -1, sDate)
                result += Me.GetDayOfWeek(sDate, My.Resources.Close)

            Else

                sDate = calc.Srv2LocDT("08.04.2013 " & strOpenMarket)
                sDate = DateAdd(DateInterval.Minute, timeShift * -1, sDate)
                result = Me.GetDayOfWeek(sDate, My.Resources.Open)

                sDate = calc.Srv2LocDT("08.04.2013 " & strCloseMarket)
                sDate = DateAdd(DateInterval.Minute, timeShift * -1, sDate)
                result += Me.GetDayOfWeek(sDate, My.Resources.Close)

            End If

            result += "..." + vbCrLf

            sDate = calc.Srv2LocDT("12.04.2013 " & strCloseMarket)
            sDate = DateAdd(DateInterval.Minute, timeShift * -1, sDate)
            result += Me.GetDayOfWeek(sDate, My.Resources.Close)


            Return result
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Formats "&lt;OC&gt;:  &lt;weekday&gt; - &lt;hh:mm:ss&gt;" plus CRLF, with the weekday name
    ''' from resources; TimeOfDay.ToString gives text such as "21:00:00".
    ''' </summary>
    Private Function GetDayOfWeek(ByVal ttime As DateTime, ByVal OC As String) As String

        Dim result As String = String.Empty

        Try

            Select Case ttime.DayOfWeek
                Case DayOfWeek.Monday
                    result = My.Resources.Monday + " - " + ttime.TimeOfDay.ToString()

                Case DayOfWeek.Tuesday
                    result = My.Resources.Tuesday + " - " + ttime.TimeOfDay.ToString()

                Case DayOfWeek.Wednesday
                    result = My.Resources.Wednesday + " - " + ttime.TimeOfDay.ToString()

                Case DayOfWeek.Thursday
                    result = My.Resources.Thursday + " - " + ttime.TimeOfDay.ToString()

                Case DayOfWeek.Friday
                    result = My.Resources.Friday + " - " + ttime.TimeOfDay.ToString()

                Case DayOfWeek.Saturday
                    result = My.Resources.Saturday + " - " + ttime.TimeOfDay.ToString()

                Case DayOfWeek.Sunday
                    result = My.Resources.Sunday + " - " + ttime.TimeOfDay.ToString()

            End Select

            result = String.Format("{0}:  {1}{2}", OC, result, vbCrLf)

            Return result
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Appends a tick when this instrument's Bid and Ask are both positive and the sent prices
    ''' moved. Each move is measured in pips against the last stored item as round(new - last,
    ''' intRound) × 10^intRound_Pips, rounded to 2. Example: last ask 1.2345 and sent ask 1.2348
    ''' with intRound 4 and intRound_Pips 4 give 3. The moves are stored as dblTrendA (ask) and
    ''' dblTrendB (bid), and the first tick stores 0 for both.
    ''' </summary>
    Public Sub AddToPriceActivityColl(ByVal sendedBid As Double, ByVal sendedAsk As Double)
        ' The guard checks the current Bid and Ask properties, not sendedBid and sendedAsk.
        If (Me.Bid > 0.0 And Me.Ask > 0.0) Then

            Dim sendedDiff As Double = 0.0
            Dim sendedBidDif As Double = 0.0
            If _priceActivityCollection.Count > 0 Then
                Dim sendedLast As Double = _priceActivityCollection.Item(_priceActivityCollection.Count - 1).dblAsk
                Dim sendedBidLast As Double = _priceActivityCollection.Item(_priceActivityCollection.Count - 1).dblBid
                sendedDiff = Math.Round(Math.Round(sendedAsk - sendedLast, Me.intRound) * (10 ^ Me.intRound_Pips), 2)
                sendedBidDif = Math.Round(Math.Round(sendedBid - sendedBidLast, Me.intRound) * (10 ^ Me.intRound_Pips), 2)

                ' A tick equal to the last one on both sides, after rounding, is not stored.
                If (sendedDiff = 0 And sendedBidDif = 0) Then
                    Exit Sub
                End If

            End If

            _priceActivityCollection.Add(New clsMrktPrxHistoryItem With {.tickDate = Globals.oClnPrms.ServerDateTime, .dblBid = sendedBid, .dblAsk = sendedAsk, .dblTrendA = sendedDiff, .dblTrendB = sendedBidDif})
        End If
        ' Remove prices from collection if overlimit adding new
        If (Not Globals.UserSettings Is Nothing AndAlso _priceActivityCollection.Count > Globals.UserSettings.MaxSavedQuotes) Then
            Try
                ' The trim check runs on every call, even when nothing was added, and is skipped
                ' when UserSettings is Nothing. It removes the oldest items from the front: with
                ' MaxSavedQuotes 100 and 103 items, three are removed.
                Dim remCount As Integer = _priceActivityCollection.Count - Globals.UserSettings.MaxSavedQuotes
                For i As Integer = 1 To remCount
                    _priceActivityCollection.RemoveAt(0)
                Next

            Catch ex As Exception
                Util1.WriteToErrorLog("Error while removing element from price activity collection : " & ex.Message)
            End Try

        End If
    End Sub

    Public Sub UpdateEcal()
        ' Ecal is looked up on every read, so raising its change notification makes bound views
        ' fetch it again.
        OnPropertyChanged("Ecal")
    End Sub

    Public ReadOnly Property Ecal() As clsEcal
        Get
            ' The lookup key is Kind, the two currencies derived from DispCode (or strCurrency)
            ' and Country.
            Return Globals.oECalData.getECalByInstrument(Me.Kind, Me.FirstCurrency, Me.SecondCurrency, Me.Country)
        End Get
    End Property
    Public ReadOnly Property FeedCode() As String
        Get
            Return strFeedCode
        End Get

    End Property


    Public Property Country() As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            If value <> Me._Country Then
                Me._Country = value
                OnPropertyChanged("Country")
            End If
        End Set
    End Property

    Public Property DispCode() As String

        Get
            Return strDispCode
        End Get
        Set(ByVal value As String)
            ' DispCodeAndName is built from DispCode and strName, so both setters also raise its
            ' notification.
            If value <> Me.strDispCode Then
                Me.strDispCode = value
                OnPropertyChanged("DispCode")
                OnPropertyChanged("DispCodeAndName")
            End If
        End Set
    End Property
    Public ReadOnly Property DispCodeAndName() As String
        Get
            ' Example: DispCode "EURUSD" and name "Euro" give "EURUSD - Euro".
            Return String.Format("{0} - {1}", DispCode, strName)
        End Get
    End Property
    Public Property strName() As String
        Get
            Return _strName
        End Get
        Set(ByVal value As String)
            If value <> Me._strName Then
                Me._strName = value
                OnPropertyChanged("strName")
                OnPropertyChanged("DispCodeAndName")
            End If
        End Set
    End Property

    Public Property MarketOpenCloseHour() As String
        Get
            Return _MarketOpenCloseHour
        End Get
        Set(ByVal value As String)
            ' Written by IsMrktOpen with the result of GetMarketOpenCloseHour.
            If value <> Me._MarketOpenCloseHour Then
                Me._MarketOpenCloseHour = value
                OnPropertyChanged("MarketOpenCloseHour")
            End If
        End Set
    End Property
    Public Property Bid() As Double
        Get
            Return Me.gridBid
        End Get
        Set(ByVal value As Double)
            ' Values are rounded to intRound before being compared and stored, so intRound must be
            ' set before prices arrive; with the default 0, 1.2345 would be stored as 1. On a real
            ' change the old value goes to previousBid, which SetQuoteVisualState compares
            ' against. History is raised too because it returns the same bid.
            If Me.gridBid <> Math.Round(value, Me.intRound) Then
                previousBid = Me.gridBid
                Me.gridBid = Math.Round(value, Me.intRound)

                OnPropertyChanged("Bid")
                OnPropertyChanged("History")
            End If
        End Set
    End Property

    Public Property Ask() As Double
        Get
            Return Me.gridAsk
        End Get
        Set(ByVal value As Double)
            ' Same rounding and previous-value tracking as Bid, without a History notification.
            If Me.gridAsk <> Math.Round(value, Me.intRound) Then
                previousAsk = Me.gridAsk
                Me.gridAsk = Math.Round(value, Me.intRound)
                OnPropertyChanged("Ask")
            End If
        End Set
    End Property
    Public Property Level2Bid() As Double
        Get
            Return _level2Bid
        End Get
        Set(ByVal value As Double)
            ' Level 2 prices are stored as given, without rounding.
            If (value <> _level2Bid) Then
                _level2Bid = value
                OnPropertyChanged("Level2Bid")
            End If
        End Set
    End Property
    Public Property Level2Ask() As Double
        Get
            Return _level2Ask
        End Get
        Set(ByVal value As Double)
            If (value <> _level2Ask) Then
                _level2Ask = value
                OnPropertyChanged("Level2Ask")
            End If
        End Set
    End Property
    Public Property High() As Double
        Get
            Return dblHi
        End Get
        Set(ByVal value As Double)
            ' High, Low, Open and Close round to intRound like Bid and raise their notification
            ' only when the rounded value differs.
            If Me.dblHi <> Math.Round(value, Me.intRound) Then
                Me.dblHi = Math.Round(value, Me.intRound)
                OnPropertyChanged("High")
            End If
        End Set
    End Property
    Public Property Low() As Double
        Get
            Return dblLow
        End Get
        Set(ByVal value As Double)
            If Me.dblLow <> Math.Round(value, Me.intRound) Then
                Me.dblLow = Math.Round(value, Me.intRound)
                OnPropertyChanged("Low")
            End If
        End Set
    End Property
    Public Property Open() As Double
        Get
            Return dblOpen
        End Get
        Set(ByVal value As Double)
            If Me.dblOpen <> Math.Round(value, Me.intRound) Then
                Me.dblOpen = Math.Round(value, Me.intRound)
                OnPropertyChanged("Open")
            End If
        End Set
    End Property
    Public Property Close() As Double
        Get
            Return dblClose
        End Get
        Set(ByVal value As Double)
            If Me.dblClose <> Math.Round(value, Me.intRound) Then
                Me.dblClose = Math.Round(value, Me.intRound)
                OnPropertyChanged("Close")
            End If
        End Set
    End Property

    Public Property SentimentAllBuy() As Double
        Get
            ' The eight Sentiment properties store values as given and raise only on change; their
            ' getters assign to the property name instead of using Return.
            SentimentAllBuy = dblSentimentAllBuy
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentAllBuy Then
                dblSentimentAllBuy = value
                OnPropertyChanged("SentimentAllBuy")
            End If
        End Set
    End Property
    Public Property SentimentAllSell() As Double
        Get
            SentimentAllSell = dblSentimentAllSell
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentAllSell Then
                dblSentimentAllSell = value
                OnPropertyChanged("SentimentAllSell")
            End If
        End Set
    End Property
    Public Property SentimentAllPosBuy() As Double
        Get
            SentimentAllPosBuy = dblSentimentAllPosBuy
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentAllPosBuy Then
                dblSentimentAllPosBuy = value
                OnPropertyChanged("SentimentAllPosBuy")
            End If
        End Set
    End Property
    Public Property SentimentAllPosSell() As Double
        Get
            SentimentAllPosSell = dblSentimentAllPosSell
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentAllPosSell Then
                dblSentimentAllPosSell = value
                OnPropertyChanged("SentimentAllPosSell")
            End If
        End Set
    End Property
    Public Property SentimentTopBuy() As Double
        Get
            SentimentTopBuy = dblSentimentTopBuy
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentTopBuy Then
                dblSentimentTopBuy = value
                OnPropertyChanged("SentimentTopBuy")
            End If
        End Set
    End Property
    Public Property SentimentTopSell() As Double
        Get
            SentimentTopSell = dblSentimentTopSell
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentTopSell Then
                dblSentimentTopSell = value
                OnPropertyChanged("SentimentTopSell")
            End If
        End Set
    End Property
    Public Property SentimentTopPosBuy() As Double
        Get
            SentimentTopPosBuy = dblSentimentTopPosBuy
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentTopPosBuy Then
                dblSentimentTopPosBuy = value
                OnPropertyChanged("SentimentTopPosBuy")
            End If
        End Set
    End Property
    Public Property SentimentTopPosSell() As Double
        Get
            SentimentTopPosSell = dblSentimentTopPosSell
        End Get
        Set(ByVal value As Double)
            If value <> dblSentimentTopPosSell Then
                dblSentimentTopPosSell = value
                OnPropertyChanged("SentimentTopPosSell")
            End If
        End Set
    End Property

    Public Property Spread() As Double
        Get
            ' Backed by dblRealSpread and set from outside; unlike OriginalSpread and GetSpread,
            ' it is not derived from the current prices.
            Return dblRealSpread
        End Get
        Set(ByVal value As Double)
            If value <> Me.dblRealSpread Then
                Me.dblRealSpread = value
                OnPropertyChanged("Spread")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Trend
    ''' </summary>
    Public Property Trend() As Double
        Get
            Return dblTrend
        End Get
        Set(ByVal value As Double)
            ' The sign of the trend drives IntQuoteBackground: positive gives 1, negative -1 and
            ' zero 0. The background raises its own notification before Trend's.
            If value <> Me.dblTrend Then
                Me.dblTrend = value
                If value > 0 Then
                    Me.IntQuoteBackground = 1
                ElseIf (value < 0) Then
                    Me.IntQuoteBackground = -1
                Else
                    Me.IntQuoteBackground = 0
                End If
                OnPropertyChanged("Trend")
            End If
        End Set
    End Property

    Public Property TrendA() As Double
        Get
            Return dblTrendA
        End Get
        Set(ByVal value As Double)
            ' Same sign mapping as Trend, applied to IntQuoteBackgroundA.
            If value <> dblTrendA Then
                dblTrendA = value
                If value > 0 Then
                    Me.IntQuoteBackgroundA = 1
                ElseIf (value < 0) Then
                    Me.IntQuoteBackgroundA = -1
                Else
                    Me.IntQuoteBackgroundA = 0
                End If
                OnPropertyChanged("TrendA")
            End If
        End Set
    End Property

    Public Property IntQuoteBackground() As Integer
        Get
            Return _intQuoteBackground
        End Get
        Set(ByVal value As Integer)
            If value <> _intQuoteBackground Then
                _intQuoteBackground = value

                OnPropertyChanged("IntQuoteBackground")
            End If
        End Set
    End Property

    Public Property IntQuoteBackgroundA() As Integer
        Get
            Return _intQuoteBackgroundA
        End Get
        Set(ByVal value As Integer)
            If value <> _intQuoteBackgroundA Then
                _intQuoteBackgroundA = value

                OnPropertyChanged("IntQuoteBackgroundA")
            End If
        End Set
    End Property

    Public Property IsDragging() As Boolean
        Get
            Return _isDragging
        End Get
        Set(ByVal value As Boolean)
            If value <> _isDragging Then
                _isDragging = value

                OnPropertyChanged("IsDragging")
            End If
        End Set
    End Property

    Public Property Change() As Double
        Get
            Return dblChange
        End Get
        Set(ByVal value As Double)
            If value <> Me.dblChange Then
                Me.dblChange = value
                OnPropertyChanged("Change")
                ' GridChange shows ChangePips or Change depending on IsChangeInPips, so only the
                ' value currently shown raises GridChange.
                If Not Me.boolIsChangeInPips Then
                    OnPropertyChanged("GridChange")
                End If
            End If
        End Set
    End Property
    Public Property ChangePips() As Double
        Get
            Return dblChangePips
        End Get
        Set(ByVal value As Double)
            If value <> dblChangePips Then
                dblChangePips = value
                OnPropertyChanged("ChangePips")
                If Me.boolIsChangeInPips Then
                    OnPropertyChanged("GridChange")
                End If
            End If
        End Set
    End Property

    Public Property IsChangeInPips() As Boolean
        Get
            Return Me.boolIsChangeInPips
        End Get
        Set(ByVal value As Boolean)
            If value <> Me.boolIsChangeInPips Then
                Me.boolIsChangeInPips = value
                OnPropertyChanged("IsChangeInPips")
                ' Switching the mode changes which value GridChange returns, so GridChange is
                ' raised whenever the mode changes.
                OnPropertyChanged("GridChange")
            End If
        End Set
    End Property

    Public ReadOnly Property GridChange() As Double
        Get
            If (Me.boolIsChangeInPips) Then
                Return dblChangePips
            Else
                Return dblChange
            End If
        End Get
    End Property

    Public ReadOnly Property History() As Double
        Get
            ' Mirrors the bid and is notified from the Bid setter.
            Return gridBid
        End Get
    End Property

    Public ReadOnly Property PropertyRound() As Integer
        Get
            Return Me.intRound
        End Get
    End Property


    Public ReadOnly Property PropertyRoundPips() As Integer
        Get
            Return Me.intRound_Pips
        End Get
    End Property

    Public ReadOnly Property Kind() As InstrumentKind
        Get
            ' intKind is converted to InstrumentKind on each read.
            Return intKind
        End Get
    End Property

    Public ReadOnly Property FirstCurrency() As String
        Get
            ' For Crosses and Majors, the display code is read as two three-letter codes: "EURUSD"
            ' gives "EUR" here and "USD" in SecondCurrency. Other kinds return strCurrency for
            ' both.
            If Me.Kind = InstrumentKind.Crosses Or Me.Kind() = InstrumentKind.Majors Then
                Return Left(Me.DispCode, 3)
            Else
                Return strCurrency
            End If
        End Get
    End Property

    Public ReadOnly Property SecondCurrency() As String
        Get
            If Me.Kind = InstrumentKind.Crosses Or Me.Kind() = InstrumentKind.Majors Then
                Return Right(Me.DispCode, 3)
            Else
                Return strCurrency
            End If
        End Get
    End Property

    Public ReadOnly Property Currency() As String
        Get
            Return strCurrency
        End Get
    End Property

    Public Property CwTabIndxs() As Integer
        Get
            Return Me.intCwTabIndxs
        End Get
        Set(ByVal value As Integer)
            If value <> Me.intCwTabIndxs Then
                Me.intCwTabIndxs = value
                OnPropertyChanged("CwTabIndxs")
            End If
        End Set
    End Property
    Public ReadOnly Property OriginalSpread() As Double
        Get
            ' Uses the rounded Bid and Ask: 1.2347 - 1.2345 gives 0.0002 at 4 decimals.
            Return Math.Round(Ask - Bid, RoundProperty)
        End Get
    End Property

    Public ReadOnly Property RoundProperty() As Integer
        Get
            Return Me.intRound
        End Get
    End Property

    Public Property LastIsMarketOpen() As Boolean
        Get
            ' Set by IsMrktOpen, and also the value IsMrktOpen returns while its per-minute cache
            ' holds.
            Return Me._lastIsMarketOpen
        End Get
        Set(ByVal value As Boolean)
            If value <> Me._lastIsMarketOpen Then
                Me._lastIsMarketOpen = value
                OnPropertyChanged("LastIsMarketOpen")
            End If
        End Set
    End Property
    Dim _lastIsMarketOpen As Boolean

    Public ReadOnly Property IsMarketOpenBool() As Boolean
        Get
            ' Each read runs IsMrktOpen, which may update the cache, LastIsMarketOpen and
            ' MarketOpenCloseHour.
            Return Me.IsMrktOpen()
        End Get
    End Property
    Public Property MarketTradingHours() As String
        Get
            Return Me._MarketTradingHours
        End Get
        Set(ByVal value As String)

            If value <> Me._MarketTradingHours Then
                Me._MarketTradingHours = value
                OnPropertyChanged("MarketTradingHours")
            End If
        End Set
    End Property

    Public ReadOnly Property PriceActivityCollection() As ObservableCollectionEx(Of clsMrktPrxHistoryItem)
        Get
            ' Returns the live collection, so callers see, and can change, the same instance that
            ' AddToPriceActivityColl trims.
            Return _priceActivityCollection
        End Get
    End Property

    ''' <summary>
    ''' Fake property for grid grouping by kind. Empty group will be show if default group on DataPressenter was popuated. So we populate it with always invisible bogus and invisible
    ''' </summary>
    Public ReadOnly Property FakeProperty() As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property GeneralSettings() As TorbeRix.NET.DeltaUserSettings.clsUserSettings
        Get
            Return Globals.UserSettings
        End Get
    End Property

    Public ReadOnly Property CompanyInformation() As CompanyInfo
        Get
            Return Globals.Company
        End Get
    End Property

    Public Property SpreadQty() As Double
        Get
            ' SpreadQty, SpreadStep and instSprMaxStep feed GetBidAskByQty and GetBidAskOrigByQty
            ' as the quantity per step, the price added per step and the step cap.
            Return _SpreadQty
        End Get
        Set(ByVal value As Double)
            If value <> _SpreadQty Then
                _SpreadQty = value
                OnPropertyChanged("SpreadQty")
            End If
        End Set
    End Property


    Public Property SpreadStep() As Double
        Get
            Return _SpreadStep
        End Get
        Set(ByVal value As Double)
            If value <> _SpreadStep Then
                _SpreadStep = value
                OnPropertyChanged("SpreadStep")
            End If
        End Set
    End Property

    'SpreadBetting Contract Size
    Public Property SpreadBettingSize() As Integer
        Get
            ' The multiplier GetSpread applies to the spread when the company uses spread betting.
            Return _SpreadBettingSize
        End Get
        Set(ByVal value As Integer)
            If value <> _SpreadBettingSize Then
                _SpreadBettingSize = value
                OnPropertyChanged("SpreadBettingSize")
            End If
        End Set
    End Property


    Public Property instGroupMargID() As Integer
        Get
            Return _instGroupMargID
        End Get
        Set(ByVal value As Integer)
            If value <> _instGroupMargID Then
                _instGroupMargID = value
                OnPropertyChanged("instGroupMargID")
            End If
        End Set
    End Property


    Public Property instSprMaxStep() As Integer
        Get
            Return _instSprMaxStep
        End Get
        Set(ByVal value As Integer)
            If value <> _instSprMaxStep Then
                _instSprMaxStep = value
                OnPropertyChanged("instSprMaxStep")
            End If
        End Set
    End Property

    Public Property StartBid() As Double
        Get
            Return _StartBid
        End Get
        Set(ByVal value As Double)
            If value <> _StartBid Then
                _StartBid = value
                OnPropertyChanged("StartBid")
            End If
        End Set
    End Property

    Public Property Move() As Double
        Get
            Return _Move
        End Get
        Set(ByVal value As Double)
            If value <> _Move Then
                _Move = value
                OnPropertyChanged("Move")
            End If
        End Set
    End Property

    Public Property BigChange() As Boolean
        Get
            Return _BigChange
        End Get
        Set(ByVal value As Boolean)
            If value <> _BigChange Then
                _BigChange = value
                OnPropertyChanged("BigChange")
            End If
        End Set
    End Property

    Public Property IsBigChangeOpen() As Boolean
        Get
            Return _IsBigChangeOpen
        End Get
        Set(ByVal value As Boolean)
            If value <> _IsBigChangeOpen Then
                _IsBigChangeOpen = value
                OnPropertyChanged("IsBigChangeOpen")
            End If
        End Set
    End Property

    Public Property StartDateMarketMove() As DateTime

        Get
            Return _StartDateMarketMove
        End Get
        Set(ByVal value As DateTime)
            If value <> _StartDateMarketMove Then
                _StartDateMarketMove = value
                OnPropertyChanged("StartDateMarketMove")
            End If

        End Set
    End Property

    Public Property ExpiryDate() As DateTime
        Get
            Return _ExpiryDate
        End Get
        Set(ByVal value As DateTime)
            If value <> _ExpiryDate Then
                _ExpiryDate = value
                OnPropertyChanged("ExpiryDate")
            End If
        End Set
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal name As String)
        ' Any exception thrown by a handler is swallowed, so a failing subscriber never aborts the
        ' setter that raised the notification. The method is public, so callers may raise it for
        ' any name.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub


    Public Property AskQuoteVisualState() As QuotesVisualStates
        Get
            Return Me._askQuoteVisualState
        End Get
        Set(ByVal value As QuotesVisualStates)
            ' The four visual-state setters raise their notification on every assignment, even
            ' when the value is unchanged, unlike the value setters above.
            Me._askQuoteVisualState = value
            OnPropertyChanged("AskQuoteVisualState")
        End Set
    End Property
    Public Property BidQuoteVisualState() As QuotesVisualStates
        Get
            Return Me._bidQuoteVisualState
        End Get
        Set(ByVal value As QuotesVisualStates)
            Me._bidQuoteVisualState = value
            OnPropertyChanged("BidQuoteVisualState")
        End Set
    End Property

    Public Property L2AskQuoteVisualState() As QuotesVisualStates
        Get
            Return Me._l2askQuoteVisualState
        End Get
        Set(ByVal value As QuotesVisualStates)
            Me._l2askQuoteVisualState = value
            OnPropertyChanged("L2AskQuoteVisualState")
        End Set
    End Property
    Public Property L2BidQuoteVisualState() As QuotesVisualStates
        Get
            Return Me._l2bidQuoteVisualState
        End Get
        Set(ByVal value As QuotesVisualStates)
            Me._l2bidQuoteVisualState = value
            OnPropertyChanged("L2BidQuoteVisualState")
        End Set
    End Property

    Private Sub SetQuoteVisualState()

        ' Runs once per QuotesReceived event. A closed market clears the bid and ask states and
        ' returns without touching the counters. Otherwise each side's counter rises by one per
        ' event. A move up or down sets a background highlight, resets the counter and records the
        ' price as previous. While the price stays put, the background highlight becomes the
        ' matching text highlight on the third event, and the state is cleared after the 80th.
        ' Example: the bid rises, giving UpHighlightBackground with bidN 0; events 1 and 2 keep
        ' it, event 3 turns it to UpHighlightText and event 81 clears it.
        If Not Me.IsMarketOpenBool Then
            Me.BidQuoteVisualState = QuotesVisualStates.Clear
            Me.AskQuoteVisualState = QuotesVisualStates.Clear
            Return
        End If
        askN = askN + 1
        bidN = bidN + 1
        ' A previousBid of 0 means no earlier bid is known, so no highlight is set. Because the
        ' Bid setter also writes previousBid, a change since the last event is seen as a move
        ' against the bid held before that change. Afterwards previousBid is set to Bid, so later
        ' events see no move.
        If (Me.previousBid <> 0) Then
            If Me.previousBid = Me.Bid Then
                If (bidN > 2 And bidN <= CLEAR_TEXT_HIGHLIGHT_COUNT) Then
                    Select Case Me.BidQuoteVisualState
                        Case QuotesVisualStates.DownHighlightBackground
                            Me.BidQuoteVisualState = QuotesVisualStates.DownHighlightText
                        Case QuotesVisualStates.UpHighlightBackground
                            Me.BidQuoteVisualState = QuotesVisualStates.UpHighlightText
                    End Select
                ElseIf (bidN > CLEAR_TEXT_HIGHLIGHT_COUNT) Then
                    Me.BidQuoteVisualState = QuotesVisualStates.Clear
                End If
            ElseIf Me.Bid > Me.previousBid Then
                bidN = 0
                Me.BidQuoteVisualState = QuotesVisualStates.UpHighlightBackground
                Me.previousBid = Me.Bid
            ElseIf Me.Bid < Me.previousBid Then
                bidN = 0
                Me.BidQuoteVisualState = QuotesVisualStates.DownHighlightBackground
                Me.previousBid = Me.Bid
            End If
        End If

        ' The ask side follows the same rules with askN and previousAsk; the L2 states are not
        ' changed here.
        If (Me.previousAsk <> 0) Then

            If Me.previousAsk = Me.Ask Then
                If (askN > 2 And askN <= CLEAR_TEXT_HIGHLIGHT_COUNT) Then
                    Select Case Me.AskQuoteVisualState
                        Case QuotesVisualStates.DownHighlightBackground
                            Me.AskQuoteVisualState = QuotesVisualStates.DownHighlightText
                        Case QuotesVisualStates.UpHighlightBackground
                            Me.AskQuoteVisualState = QuotesVisualStates.UpHighlightText
                    End Select
                ElseIf (askN > CLEAR_TEXT_HIGHLIGHT_COUNT) Then
                    Me.AskQuoteVisualState = QuotesVisualStates.Clear
                End If
            ElseIf Me.Ask > Me.previousAsk Then
                askN = 0
                Me.AskQuoteVisualState = QuotesVisualStates.UpHighlightBackground
                Me.previousAsk = Me.Ask
            ElseIf Me.Ask < Me.previousAsk Then
                askN = 0
                Me.AskQuoteVisualState = QuotesVisualStates.DownHighlightBackground
                Me.previousAsk = Me.Ask
            End If
        End If

    End Sub

    ''' <summary>
    ''' Written by the Bid and Ask setters on each real change, and by SetQuoteVisualState after it
    ''' records a move.
    ''' </summary>
    Dim previousAsk, previousBid As Double
    Dim askN As Integer = 0, bidN As Integer = 0

    Const CLEAR_BACKGROUND_HIGHLIGHT_COUNT As Integer = 2
    ''' <summary>
    ''' Number of events without a price change after which a highlight is cleared; the switch from
    ''' background to text happens once the counter passes 2.
    ''' </summary>
    Const CLEAR_TEXT_HIGHLIGHT_COUNT As Integer = 80
    Dim _askQuoteVisualState As QuotesVisualStates = QuotesVisualStates.Clear, _bidQuoteVisualState As QuotesVisualStates = QuotesVisualStates.Clear, _l2askQuoteVisualState As QuotesVisualStates = QuotesVisualStates.Clear, _l2bidQuoteVisualState As QuotesVisualStates = QuotesVisualStates.Clear


End Class
