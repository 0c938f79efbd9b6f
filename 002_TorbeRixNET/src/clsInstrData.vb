' Keeps the client's instrument list and its live prices in step with the trading server over
' HTTP. LoadInstruments fetches the instrument list, and ParsInstr creates or updates clsInstr
' objects in the main observable collection. A CollectionChanged handler mirrors adds and removes
' into two extended collections that begin with two sentinel rows. After a successful load the
' quote timer starts; each tick runs a background worker whose response ParsQuotes applies to
' prices, spreads, trend and market-move state, then to trailing server commands such as interval
' changes, reload triggers and order signals. A one-second activity timer reads system idle time
' to slow quote polling while the user is away, and logout sends changed tab-membership masks back
' to the server.
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports TorbeRix.NET.Classes

Public Class clsInstrData
    Private Const TIMER_QUOTE_DEFAULT_INT As Integer = 500
    Private Const TIMER_QUOTE_MINIMUM_INT As Integer = 300 'In previous release there is default value but is changable 300 on our live service demo and live. (5x300>1500 same as in previous solution)

    ''' <summary>
    ''' Positions of the fields inside one "*"-separated instrument row. ParsInstr reads fields 0 to
    ''' 20 with the same numbers written as literals and fields 21 to 27 through these names, so a
    ''' layout change must be made in both places.
    ''' </summary>
    Private Const INSTR_FEED_CODE As Integer = 0
    Private Const INSTR_ID As Integer = 1
    Private Const ISNTR_DISP_CODE As Integer = 2
    Private Const ISNTR_ROUND As Integer = 3
    Private Const ISNTR_CURRENCY As Integer = 4
    Private Const ISNTR_KIND As Integer = 5
    Private Const ISNTR_SPREAD As Integer = 6
    Private Const ISNTR_NAME As Integer = 7
    Private Const ISNTR_URL As Integer = 8
    Private Const ISNTR_MARGIN As Integer = 9
    Private Const ISNTR_NO_SHORT_POS As Integer = 10
    Private Const ISNTR_FEE_TYPE As Integer = 11
    Private Const ISNTR_LINKED_INSTR_ID As Integer = 12
    Private Const ISNTR_SHOW_ORDER As Integer = 13
    Private Const ISNTR_OPEN_MARKET As Integer = 14
    Private Const ISNTR_CLOSE_MARKET As Integer = 15
    Private Const ISNTR_MON_OPEN_MRKT As Integer = 16
    Private Const ISNTR_OCMS_ID As Integer = 17
    Private Const ISNTR_OCMS_BODY As Integer = 18
    Private Const ISNTR_NO_LONG_POS As Integer = 19
    Private Const ISNTR_CW_TAB As Integer = 20
    Private Const ISNTR_SpreadQty As Integer = 21
    Private Const ISNTR_SpreadStep As Integer = 22
    Private Const ISNTR_SpreadBettingSize As Integer = 23
    Private Const ISNTR_instGroupMargID As Integer = 24
    Private Const ISNTR_instSprMaxStep As Integer = 25
    Private Const ISNTR_Country As Integer = 26
    Private Const ISNTR_ExpDate As Integer = 27

    ''' <summary>
    ''' Main collection holding one clsInstr per server feed code; lookups, quote parsing and the
    ''' mirroring handler in the constructor all work on this instance.
    ''' </summary>
    Private instrCollection As New ObservableCollectionEx(Of clsInstr)
    ''' <summary>
    ''' Holds the same clsInstr objects as the main collection, preceded by the "All instruments"
    ''' (id -1) and " Result" (id -2) sentinel rows added in the constructor.
    ''' </summary>
    Private instrCollectionExtended As New ObservableCollectionEx(Of clsInstr)
    ''' <summary>
    ''' Lightweight clsInstrBase copies with their own strings, plus the same two sentinel rows;
    ''' removals find the copy by instrument id because it is a different object from the removed
    ''' clsInstr.
    ''' </summary>
    Private instrCollectionExtended2 As New ObservableCollectionEx(Of clsInstrBase)
    Private flgClearQuotes As Integer
    ''' <summary>
    ''' Set by the "n" quote command on the worker thread and consumed, then cleared, in
    ''' workerUpdateQuotes_AsyncCompleted.
    ''' </summary>
    Private updateNews As Boolean
    ''' <summary>
    ''' Built by Save_cwTabIndx immediately before starting WorkerSaveTabIndexes, which reads it as
    ''' its request URL.
    ''' </summary>
    Private strSaveIndexesURL As String
    ''' <summary>
    ''' Quote polling timer; its interval is changed by ActivityTimer_Tick, by the "r" quote command
    ''' and by ForceQuotes, and it is started only from LoadInstruments.
    ''' </summary>
    Private timerQuotes As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Stamped just before each quote request; ParsQuotes runs market-move tracking only while this
    ''' is at most 60 seconds old.
    ''' </summary>
    Private lastQuotesGet As Date
    Private WorkerSaveTabIndexes As New BackgroundWorker
    Private workerUpdateQuotes As New BackgroundWorker
    Private workerLoadInstruments As New BackgroundWorker
    ''' <summary>
    ''' Becomes 1 after the first quote batch that matched a known instrument has triggered the
    ''' one-time positions and accounts refresh in ParsQuotes.
    ''' </summary>
    Private intInitPosAcc As Integer = 0
    ''' <summary>
    ''' Sent as the F query parameter; it starts as "1" so the first quote request is "?F=1", and is
    ''' set to 0 once that request is created, so later requests send "?F=0".
    ''' </summary>
    Private flgSendFullQ As Object = "1"
    Public flgRemoveInstruments As Boolean = False

    Private broiach As Integer
    ''' <summary>
    ''' Times only the GetResponse call of a quote request; the result goes to
    ''' LastQuotesResponseTime.
    ''' </summary>
    Private stopWatch1 As New Stopwatch
    Public flgFirstCall As Integer = 0
    Private flagFirstInstrLoad As Boolean
    ''' <summary>
    ''' Last values seen in the four "#"-separated numbers of the "z" quote command; a difference in
    ''' any one triggers a reload. Starting at 0, the first "z" message with a nonzero value causes
    ''' a reload.
    ''' </summary>
    Public zMsgID1 As Int64 = 0
    Public zMsgID2 As Int64 = 0
    Public zMsgID3 As Int64 = 0
    Public zMsgID4 As Int64 = 0

    ''' <summary>
    ''' Layout passed to user32 GetLastInputInfo: cbSize must hold the structure size before the
    ''' call, and dwTime receives the tick count, in milliseconds, of the last keyboard or mouse
    ''' input.
    ''' </summary>
    Public Structure LASTINPUTINFO

        <MarshalAs(UnmanagedType.U4)> _
        Public cbSize As Integer

        <MarshalAs(UnmanagedType.U4)> _
        Public dwTime As Integer
    End Structure

    Public Declare Function GetLastInputInfo Lib "user32.dll" (ByRef plii As LASTINPUTINFO) As Boolean

    Public Event InstrumentLoaded(ByVal errMessage As String)
    ''' <summary>
    ''' Wires the timers, workers and events. The quote timer gets its interval here but is started
    ''' later by LoadInstruments; the activity timer starts right away. The sentinel rows are added
    ''' before the mirroring handler is attached, so they appear only in the extended collections.
    ''' </summary>
    Public Sub New()
        Try

            AddHandler timerQuotes.Tick, AddressOf Tim_Tick
            timerQuotes.Interval = TIMER_QUOTE_DEFAULT_INT

            ' ActivityTimer is a field with an initializer, and field initializers run before this
            ' constructor body, so the object already exists here.
            AddHandler ActivityTimer.Tick, AddressOf ActivityTimer_Tick
            ActivityTimer.Start()

            AddHandler WorkerSaveTabIndexes.DoWork, AddressOf WorkerSaveTabIndexes_DoWork
            AddHandler WorkerSaveTabIndexes.RunWorkerCompleted, AddressOf WorkerSaveTabIndexes_AsyncCompleted


            AddHandler workerLoadInstruments.DoWork, AddressOf workerLoadInstrument_DoWork
            AddHandler workerLoadInstruments.RunWorkerCompleted, AddressOf workerLoadInstrument_AsyncCompleted

            ' On logout, Save_cwTabIndx sends tab-membership changes that have not yet been
            ' reported to the server.
            AddHandler Globals.DeltaEvents.LogOutEvent, AddressOf Save_cwTabIndx

            CollectionExtended.Add(New clsInstr With {.DispCode = My.Resources.AllInstruments, .lngInstrID = -1})
            CollectionExtended.Add(New clsInstr With {.DispCode = " Result", .lngInstrID = -2, .strFeedCode = "Result", .intRound = 2, .intRound_Pips = 2})
            CollectionExtended2.Add(New clsInstrBase With {.DispCode = My.Resources.AllInstruments, .lngInstrID = -1})
            CollectionExtended2.Add(New clsInstrBase With {.DispCode = " Result", .lngInstrID = -2, .strFeedCode = "Result", .intRound = 2, .intRound_Pips = 2})

            ' Mirrors only Add and Remove actions of the main collection; a Reset or Replace
            ' leaves both extended collections untouched.
            AddHandler Collection.CollectionChanged, Sub(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
                                                         'update the extended instruments collection
                                                         If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                                                             For Each item In e.NewItems
                                                                 ' item is typed Object, so these member accesses are
                                                                 ' late bound; String.Copy gives the base copy its
                                                                 ' own string instances.
                                                                 Dim instr As New clsInstrBase With {.DispCode = String.Copy(item.DispCode), .strFeedCode = String.Copy(item.strFeedCode), .lngInstrID = item.lngInstrID, .strName = String.Copy(item.strName)}
                                                                 CollectionExtended2.Add(instr)
                                                                 CollectionExtended.Add(DirectCast(item, clsInstr))
                                                             Next
                                                         End If


                                                         If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                                                             For Each Item As Object In e.OldItems
                                                                 Try
                                                                     ' Listeners hear of the removal before the extended
                                                                     ' collections are updated.
                                                                     Globals.DeltaEvents.RaiseInstrumentRemoved(Item)
                                                                     Dim instr As clsInstrBase

                                                                     ' The base copy is located by instrument id; if the
                                                                     ' lookup returns Nothing, for example when two
                                                                     ' copies share an id, the base collection keeps its
                                                                     ' entry.
                                                                     instr = getInstrBaseByInstrID(Item.lngInstrID)
                                                                     If Not instr Is Nothing Then
                                                                         CollectionExtended2.Remove(instr)
                                                                     End If


                                                                     CollectionExtended.Remove(DirectCast(Item, clsInstr))
                                                                 Catch ex As Exception
                                                                     Util1.WriteToErrorLog("Error while removing item from Extended instruments collection : " & ex.Message)
                                                                 End Try
                                                             Next
                                                         End If
                                                     End Sub

            AddHandler workerUpdateQuotes.DoWork, AddressOf workerUpdateQuotes_DoWork
            AddHandler workerUpdateQuotes.RunWorkerCompleted, AddressOf workerUpdateQuotes_AsyncCompleted
        Catch ex As Exception
            WriteToErrorLog("Error in instrData constructor: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Produces two price pairs: oMrktOrig gets the feed prices, optionally narrowed by the client
    ''' spread factor, and oMrkt gets the displayed prices after the tight-spread rule. Returns
    ''' NoError, or -27 if an exception occurs.
    ''' </summary>
    Private Function ChngSpread(ByVal dblFeedBid As Double, ByVal dblFeedAsk As Double, ByRef oMrktOrig As clsMrktPrx, ByRef oMrkt As clsMrktPrx, ByVal intInstRound As Integer, ByVal intInstKind As Integer, ByVal dblClnSpread As Double, ByVal dblInstSpread As Double) As Integer
        Dim dblSpread As Double = 0
        Dim dblSpreadInit As Double = 0
        Dim dblCurrSpread As Double = 0
        Dim dblNewSpread As Double = 0

        Dim dblBidExact As Double = 0
        Dim dblAskExact As Double = 0
        Try
            oMrktOrig.dblBid = dblFeedBid
            oMrktOrig.dblAsk = dblFeedAsk
            ' The client factor applies only when it lies strictly between 0 and 1 and the
            ' instrument is a major or cross. Example at 5 decimals: bid 1.10000, ask 1.10020,
            ' factor 0.5 gives spread 0.00010, half of the removed 0.00010 is 0.00005, so bid
            ' 1.10005 and ask 1.10015.
            If dblClnSpread > 0 And dblClnSpread < 1 And (intInstKind = InstrumentKind.Majors Or intInstKind = InstrumentKind.Crosses) Then
                dblSpreadInit = Math.Round(dblFeedAsk - dblFeedBid, 7)
                dblSpread = dblSpreadInit * dblClnSpread
                dblSpread = Math.Round(dblSpread, intInstRound)

                dblSpreadInit = Math.Round((dblSpreadInit - dblSpread) / 2, intInstRound)
                oMrktOrig.dblBid = Math.Round(dblFeedBid + dblSpreadInit, intInstRound)
                oMrktOrig.dblAsk = Math.Round(oMrktOrig.dblBid + dblSpread, intInstRound)
            End If

            dblBidExact = oMrktOrig.dblBid
            dblAskExact = oMrktOrig.dblAsk

            ' Tight spread replaces only the instrument's own spread component with the per-kind
            ' client factor times that component; kinds without a factor get 0, which leaves the
            ' prices from the first step.
            If Globals.oClnPrms.intHasTightSpread Then
                dblBidExact = oMrktOrig.dblBid
                dblAskExact = oMrktOrig.dblAsk
                If intInstKind = InstrumentKind.Shares Then
                    dblSpread = Globals.oClnPrms.dblClnSpredShares
                ElseIf intInstKind = InstrumentKind.Majors Then
                    dblSpread = Globals.oClnPrms.dblClnSpreadMajors
                ElseIf intInstKind = InstrumentKind.Indeces Then
                    dblSpread = Globals.oClnPrms.dblClnSpreadIndeces
                ElseIf intInstKind = InstrumentKind.Crosses Then
                    dblSpread = Globals.oClnPrms.dblClnSpreadCrosses
                ElseIf intInstKind = InstrumentKind.Metals Then
                    dblSpread = Globals.oClnPrms.dblClnSpreadMetals
                ElseIf intInstKind = InstrumentKind.Oils Then
                    dblSpread = Globals.oClnPrms.dblClnSpreadOils
                Else
                    dblSpread = 0
                End If

                ' Metals use twice the instrument spread as the component being rescaled.
                If intInstKind = InstrumentKind.Metals Then
                    dblInstSpread = 2 * dblInstSpread
                End If

                ' Example at 5 decimals: current spread 0.00030, instrument spread 0.00020, factor
                ' 0.5 gives new component 0.00010 and new spread 0.00030 - 0.00020 + 0.00010 =
                ' 0.00020. Bid rises by half of the 0.00010 difference and ask is that bid plus
                ' 0.00020, so the pair stays centred.
                dblNewSpread = Math.Round(dblInstSpread * dblSpread, intInstRound)
                If dblNewSpread > 0 Then
                    dblCurrSpread = Math.Round(oMrktOrig.dblAsk - oMrktOrig.dblBid, intInstRound)
                    dblNewSpread = dblCurrSpread - dblInstSpread + dblNewSpread
                    dblBidExact = Math.Round(dblBidExact + (dblCurrSpread - dblNewSpread) / 2, intInstRound)
                    dblNewSpread = Math.Round(dblNewSpread, intInstRound)
                    dblAskExact = dblBidExact + dblNewSpread

                End If
            End If
            oMrkt.dblBid = Math.Round(dblBidExact, intInstRound)
            oMrkt.dblAsk = Math.Round(dblAskExact, intInstRound)
            Return DTError.NoError
        Catch ex As Exception
            Return -27
        End Try

    End Function

    ''' <summary>
    ''' Centres a Level 2 spread of dblDSSpread inside the given market prices. Example: bid 1.1000,
    ''' ask 1.1010, spread 0.0004 at 4 decimals gives (0.0010 - 0.0004)/2 = 0.0003, so big bid
    ''' 1.1003 and big ask 1.1007. Returns 1 when no offers object is passed and -27 on an
    ''' exception.
    ''' </summary>
    Private Function ChngL2Spread(ByVal dblMrktBid As Double, ByVal dblMrktAsk As Double, ByRef oL2Offers As clsL2Offers, ByVal intInstRound As Integer) As Integer
        Dim dblSpread As Double = 0
        Dim dblSpreadInit As Double = 0
        Dim dblCurrSpread As Double = 0
        Dim dblNewSpread As Double = 0


        Try
            If oL2Offers Is Nothing Then Return 1
            dblSpread = oL2Offers.dblDSSpread
            dblCurrSpread = dblMrktAsk - dblMrktBid
            dblNewSpread = Math.Round(dblSpread, intInstRound)
            dblCurrSpread = Math.Round((dblCurrSpread - dblNewSpread) / 2, intInstRound)
            oL2Offers.dblDSBigBid = Math.Round(dblMrktBid + dblCurrSpread, intInstRound)
            oL2Offers.dblDSBigAsk = Math.Round(dblMrktBid + dblCurrSpread + dblNewSpread, intInstRound)
            Return DTError.NoError
        Catch ex As Exception
            WriteToErrorLog("*** ChngL2Spread: Unexpected error " & ex.Message & ".")
            Return -27
        End Try
    End Function

    ''' <summary>
    ''' Derives the linked cash share's prices from its partner: half of the partner's fee spread is
    ''' removed from each side and half of the cash fee spread is added. Example: partner
    ''' 10.00/10.10, partner spread 0.04, cash spread 0.10 gives cash 10.00 + 0.02 - 0.05 = 9.97 and
    ''' 10.10 - 0.02 + 0.05 = 10.13.
    ''' </summary>
    Private Function SetCashShareQuotes(ByRef oInstrProt As clsInstr, ByRef oInstrCash As clsInstr) As Integer
        Dim ProtDsp As Double = oInstrProt.oMrkt.dblBid
        Dim ProtOffr As Double = oInstrProt.oMrkt.dblAsk
        Dim ProtFeeSpread As Double = oInstrProt.dblSpread

        Dim CashFeeSpread As Double = oInstrCash.dblSpread
        ' Captured before the cash bid is overwritten so Trend can measure the move.
        Dim CashOldDsp As Double = oInstrCash.oMrkt.dblBid

        Try
            ' Halves are rounded to one digit beyond the pip precision, away from zero, before the
            ' final rounding to pip precision, so a half-pip fee is not lost.
            ProtFeeSpread = Math.Round(ProtFeeSpread / 2, oInstrProt.intRound_Pips + 1, MidpointRounding.AwayFromZero)
            CashFeeSpread = Math.Round(CashFeeSpread / 2, oInstrCash.intRound_Pips + 1, MidpointRounding.AwayFromZero)

            ProtDsp = oInstrProt.oMrkt.dblBid + ProtFeeSpread - CashFeeSpread
            ProtOffr = oInstrProt.oMrkt.dblAsk - ProtFeeSpread + CashFeeSpread
            oInstrCash.oMrkt.dblBid = Math.Round(ProtDsp, oInstrCash.intRound_Pips, MidpointRounding.AwayFromZero)
            oInstrCash.oMrkt.dblAsk = Math.Round(ProtOffr, oInstrCash.intRound_Pips, MidpointRounding.AwayFromZero)
            oInstrCash.Bid = oInstrCash.oMrkt.dblBid
            oInstrCash.Ask = oInstrCash.oMrkt.dblAsk

            oInstrCash.dblBidOrig = Math.Round(oInstrProt.dblBidOrig + ProtFeeSpread - CashFeeSpread, oInstrCash.intRound_Pips, MidpointRounding.AwayFromZero)
            oInstrCash.dblAskOrig = Math.Round(oInstrProt.dblAskOrig - ProtFeeSpread + CashFeeSpread, oInstrCash.intRound_Pips, MidpointRounding.AwayFromZero)
            ' Session statistics are taken unchanged from the partner instrument.
            oInstrCash.Low = oInstrProt.dblLow
            oInstrCash.High = oInstrProt.dblHi
            oInstrCash.dblTotal = oInstrProt.dblTotal
            oInstrCash.Open = oInstrProt.dblOpen
            oInstrCash.Close = oInstrProt.dblClose
            ' Change is computed only when both Open and Close are nonzero, which keeps both
            ' divisions defined. Majors, crosses and metals compare the mid price with Open; other
            ' kinds compare it with Close.
            If (oInstrCash.Open <> 0) And (oInstrCash.Close <> 0) Then

                Dim diff As Double = 0
                If oInstrCash.Kind = InstrumentKind.Crosses Or oInstrCash.Kind = InstrumentKind.Majors Or oInstrCash.Kind = InstrumentKind.Metals Then
                    ' Example: bid 1.1010, ask 1.1012, open 1.1000 gives mid 1.1011, diff 0.0011
                    ' and Change 0.1 percent.
                    diff = ((oInstrCash.Bid + oInstrCash.Ask) / 2) - oInstrCash.Open
                    oInstrCash.Change = (diff / oInstrCash.Open) * 100
                Else
                    ' For cross rates change is compared to previous day closing price.
                    diff = ((oInstrCash.Bid + oInstrCash.Ask) / 2) - oInstrCash.Close
                    oInstrCash.Change = (diff / oInstrCash.Close) * 100
                End If

                'ChangePips is based on Change
                If oInstrCash.Kind = InstrumentKind.Majors Or oInstrCash.Kind = InstrumentKind.Crosses Then
                    ' With PropertyRoundPips 4, a diff of 0.0011 becomes 11.0 pips; other kinds
                    ' keep the raw price difference.
                    oInstrCash.ChangePips = Math.Round(diff * Math.Pow(10, oInstrCash.PropertyRoundPips), 1)
                Else
                    oInstrCash.ChangePips = diff
                End If
            End If

            ' Kinds 1, 3 and 6 use spread mode 0 and the rest use mode 1.
            If oInstrCash.intKind = 1 Or oInstrCash.intKind = 3 Or oInstrCash.intKind = 6 Then
                oInstrCash.Spread = oInstrCash.GetSpread(0)
            Else
                oInstrCash.Spread = oInstrCash.GetSpread(1)
            End If
            oInstrCash.frozen = 0

            ' Cash ticks are recorded on every call, whereas ParsQuotes records ticks for the main
            ' instrument only when its tick-saving flags are set.
            oInstrCash.AddToPriceActivityColl(oInstrCash.Bid, oInstrCash.Ask)

            ' A zero previous bid means this is the first price, so no trend is set. Example: 9.95
            ' to 9.97 with 2 pip digits gives 0.02 times 100 = 2.
            If CashOldDsp > 0 Then
                oInstrCash.Trend = Math.Round(oInstrCash.oMrkt.dblBid - CashOldDsp, oInstrCash.intRound)
                oInstrCash.Trend = Math.Round(oInstrCash.Trend * Math.Pow(10, oInstrCash.intRound_Pips), 2)
            End If

            ' Sentiment figures are shared with the partner instrument.
            oInstrCash.SentimentAllBuy = oInstrProt.SentimentAllBuy
            oInstrCash.SentimentAllSell = oInstrProt.SentimentAllSell
            oInstrCash.SentimentAllPosBuy = oInstrProt.SentimentAllPosBuy
            oInstrCash.SentimentAllPosSell = oInstrProt.SentimentAllPosSell
            oInstrCash.SentimentTopBuy = oInstrProt.SentimentTopBuy
            oInstrCash.SentimentTopSell = oInstrProt.SentimentTopSell
            oInstrCash.SentimentTopPosBuy = oInstrProt.SentimentTopPosBuy
            oInstrCash.SentimentTopPosSell = oInstrProt.SentimentTopPosSell

            Return DTError.NoError
        Catch ex As Exception
            WriteToErrorLog("*** SetCashSChareQuotes: Unexpected error" & ex.Message & "" & _
                                    vbNewLine & "while is filling instr. cash data from " & oInstrProt.strDispCode & "" & _
                                    "  to " & oInstrCash.strDispCode & ".")
            Return -27
        End Try
    End Function

    ''' <summary>
    ''' Skips a tick while the previous quote request is still running, so requests do not overlap
    ''' and a slow server lowers the effective polling rate.
    ''' </summary>
    Private Sub Tim_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not workerUpdateQuotes.IsBusy Then
            workerUpdateQuotes.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the TLS stack reported no policy errors.
    ''' </summary>
    Public Function CertificateValidationCallBack( _
    ByVal sender As Object, _
    ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
    ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
    ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) _
    As Boolean

        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None

    End Function

    ''' <summary>
    ''' Sends the tab-index update as a GET with the session cookies; e.Result holds the
    ''' ParsCwTabIndx code, or the exception message if the request fails.
    ''' </summary>
    Private Sub WorkerSaveTabIndexes_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            Dim WebRequestSaveInstTab As HttpWebRequest = WebRequest.Create(strSaveIndexesURL)
            WebRequestSaveInstTab.CookieContainer = Globals.CookieContainer
            Dim WebResponseSaveInstTan As HttpWebResponse = WebRequestSaveInstTab.GetResponse()

            Dim ResponseStreamObjectSaveInstTab As StreamReader = New StreamReader(WebResponseSaveInstTan.GetResponseStream())
            Dim strFromServer As String = ResponseStreamObjectSaveInstTab.ReadToEnd()

            WebResponseSaveInstTan.Close()
            ResponseStreamObjectSaveInstTab.Close()

            e.Result = ParsCwTabIndx(strFromServer)
        Catch ex As Exception
            WriteToErrorLog("*** WorkerSaveTabIndexs_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = ex.Message
        End Try
    End Sub

    Private Sub WorkerSaveTabIndexes_AsyncCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

    End Sub

    ''' <summary>
    ''' Requests one quote batch, parses it, and on a session interruption or web error logs in
    ''' again and reloads instruments, accounts and positions. Runs on the worker thread, so the
    ''' calls it makes here run there too.
    ''' </summary>
    Private Sub workerUpdateQuotes_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim WebRequestQuote As HttpWebRequest
        Dim WebResponseQuote As HttpWebResponse
        Dim strFromServer As String

        Dim strURLQuote As String = "?F=" & CStr(flgSendFullQ)

        Dim dtErr As DTError
        Try
            If Not IsNothing(Globals.oLevel2Data) Then
                ' Level 2 parameters are appended when the user is not away, or when settings
                ' exist and EcoModeStartTime is 0; a user marked away with a nonzero start time
                ' gets quotes without them.
                If Not UserAway Or Not (Globals.UserSettings Is Nothing OrElse Globals.UserSettings.EcoModeStartTime <> 0) Then ' 6762: OPEN L2 CHARGE - If L2 window is openned following EcoMode run L2 forever
                    strURLQuote = strURLQuote & Globals.oLevel2Data.GetQuoteAspParameters
                End If
            End If


            ' Taken before the request, so ParsQuotes measures freshness from the moment the
            ' request was sent.
            lastQuotesGet = Now

            WebRequestQuote = WebRequest.Create(Globals.strURLServerQuotes & Globals.URL_QCurr & strURLQuote)
            ' Ten-second timeout; a timeout raises a WebException and goes to the relogin path
            ' below.
            WebRequestQuote.Timeout = 10000
            ' Cleared before the response arrives, so a failed first request still leaves later
            ' requests asking for the reduced set.
            flgSendFullQ = 0
            WebRequestQuote.CookieContainer = Globals.CookieContainer
            stopWatch1.Reset()
            stopWatch1.Start()
            WebResponseQuote = WebRequestQuote.GetResponse()
            stopWatch1.Stop()
            Globals.oClnPrms.LastQuotesResponseTime = stopWatch1.ElapsedMilliseconds

            Using ResponseStreamObjectQuote As StreamReader = New StreamReader(WebResponseQuote.GetResponseStream())
                strFromServer = ResponseStreamObjectQuote.ReadToEnd()
                ResponseStreamObjectQuote.Close()
            End Using

            WebResponseQuote.Close()

            If Not IsNothing(strFromServer) Then
                dtErr = ParsQuotes(strFromServer)
            End If

            ' A successful parse restores the connection-alive flag after an earlier failure.
            If dtErr = DTError.NoError AndAlso Globals.oClnPrms.IsUserConnectionAlive = False Then
                Globals.oClnPrms.IsUserConnectionAlive = True
            End If
            If dtErr = DTError.SessionInterrupted Then
                Globals.oClnPrms.IsUserConnectionAlive = False
                ' TryingToLogin keeps this worker from starting a second login while one is in
                ' progress; the reload comes before accounts and positions because those depend on
                ' the instrument list.
                If Not Globals.oLoginData.TryingToLogin Then
                    If Globals.oLoginData.ReLogin(True) = DTError.NoError Then
                        Dim loadResult As DTError = ReloadInstruments()
                        If loadResult = DTError.NoError Then
                            Globals.oAccData.UpdateAccounts()
                            Globals.oPosData.UpdatePositions(False)
                        Else
                            Globals.DeltaEvents.RaiseInstrumentsNotLoaded()
                            WriteToErrorLog("Reload instruments: Instruments not loaded, error: " & loadResult.ToString())
                        End If
                    End If
                End If
            End If
        Catch ex As WebException
            Globals.oClnPrms.IsUserConnectionAlive = False
            If Not Globals.oLoginData.TryingToLogin Then
                If Globals.oLoginData.ReLogin(False) = DTError.NoError Then
                    If ReloadInstruments() = DTError.NoError Then
                        Globals.oAccData.UpdateAccounts()
                        Globals.oPosData.UpdatePositions(False)
                    Else
                        Globals.DeltaEvents.RaiseInstrumentsNotLoaded()
                        WriteToErrorLog("Reload instruments: Instruments not loaded")
                    End If
                End If
            End If
            WriteToErrorLog("*** clsInstrData_workerUpdateQuotes_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = ex.Message
        End Try

        e.Result = Nothing

    End Sub

    ''' <summary>
    ''' Finishes a quote cycle: raises a news refresh if ParsQuotes asked for one, recomputes
    ''' account totals on alternate cycles, then announces that quotes were received, including
    ''' after a failed request.
    ''' </summary>
    Private Sub workerUpdateQuotes_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If updateNews Then
            Globals.DeltaEvents.RaiseUpdateNewsCollection()
            updateNews = False
        End If

        Dim intError As DTError = DTError.NoError

        ' UpdateOnQuotes is negated after each cycle, so when it moves between 1 and -1 the totals
        ' are recomputed on every second cycle: 1 computes and becomes -1, the next cycle skips
        ' and it returns to 1.
        If Globals.UpdateOnQuotes = 1 Then
            Globals.oClnPrms.TotalPL = calc.GetTotalPL(intError)
            Globals.oClnPrms.ClientEquity = calc.GetTotalResult(intError)
            Globals.oClnPrms.TotalUsedMargin = calc.GetTotalUM(intError)
            Globals.oClnPrms.TotalFreeMargin = calc.GetTotalFM(intError)
        End If

        Globals.UpdateOnQuotes = Globals.UpdateOnQuotes * -1

        Globals.DeltaEvents.RaiseQuotesReceivedEvent()
    End Sub

    ''' <summary>
    ''' Expands a compressed hex string into arrOCSbyte in place. Outside a run, each pair of hex
    ''' digits is one byte; a run "#count#hh#" writes byte hh count times. Example: "0A#3#FF#" gives
    ''' 0A, FF, FF, FF. Returns "" on success and an error text on failure.
    ''' </summary>
    Private Function ConvOCShex2OCSbyte(ByVal strOCShex As String, ByRef arrOCSbyte() As Byte) As String
        Dim intCounter As Integer = 0
        Dim intDecNum As Integer = 0
        Dim intBegArr As Integer = 0
        Dim intStage As Integer = 0
        Dim strDecNum As String = ""
        Dim strHexNum As String = ""
        Dim chrTmp As String = ""

        Try
            While strOCShex.Length > 0
                chrTmp = Left(strOCShex, 1)
                strOCShex = Right(strOCShex, strOCShex.Length - 1)
                ' The last character is handled as a separator whatever it is, which is how a
                ' final run gets written; an encoding therefore ends with "#".
                If chrTmp = "#" Or strOCShex.Length = 0 Then
                    If intStage = 0 Then
                        intStage = 1
                        strDecNum = ""
                        strHexNum = ""
                    ElseIf intStage = 1 Then
                        intStage = 2
                    ElseIf intStage = 2 Then
                        intCounter = CInt(strDecNum)
                        intDecNum = Convert.ToByte(strHexNum, 16)
                        While intCounter > 0
                            ' The array is not resized; it must already be large enough, and an
                            ' index overflow is caught and reported through the returned text.
                            arrOCSbyte(intBegArr) = CByte(intDecNum)
                            intBegArr += 1
                            intCounter -= 1
                        End While
                        intStage = 0
                    End If
                Else
                    If intStage = 1 Then
                        strDecNum &= chrTmp
                    ElseIf intStage = 2 Then
                        strHexNum &= chrTmp
                    Else
                        strHexNum &= chrTmp
                        If strHexNum.Length = 2 Then
                            intDecNum = Convert.ToByte(strHexNum, 16)
                            arrOCSbyte(intBegArr) = CByte(intDecNum)
                            intBegArr += 1
                            strHexNum = ""
                        End If
                    End If
                End If
            End While
            Return ""
        Catch ex As Exception
            Return "*** ConvOCShex2OCSbyteUnexpected an error occurred while converting compressed hex OCS to OCS array of bytes." & vbNewLine & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Parses the instrument list. The 12-character header and 6-character trailer are checked and
    ''' stripped, rows are split on "!" and fields on "*". Existing objects are updated by feed code
    ''' and new ones created; share pairs are linked, new objects are added, cross formulas are
    ''' resolved and stale items removed. Returns NoError or a negative code.
    ''' </summary>
    Private Function ParsInstr(ByVal strResponse As String) As Integer
        Dim strSplitRow() As String
        Dim strSplitField() As String

        Dim intRes As DTError

        Dim i As Integer = 0
        Dim k As Integer = 0

        Dim l As Integer = 0

        Dim oInst As clsInstr
        Dim oInstCash As clsInstr

        Dim intCwTabIndx As Integer

        Dim strLastError As String = ""

        intRes = DTError.NoError

        Dim sTemp As String = ""

        Try

            ' Rejects a response without the expected header and trailer, and also the exact
            ' login-error reply, with -28.
            If Not Left(strResponse, 12) = "*INSTR(end)*" Or Not Right(strResponse, 6) = "*endp*" Or strResponse = "*INSTR(end)**ERR:L**endp*" Then
                flgRemoveInstruments = False
                Return -28
            End If

            ' Example: "*INSTR(end)*ROW1!ROW2!MARGIN*endp*" becomes "ROW1!ROW2!MARGIN".
            strResponse = Right(strResponse, strResponse.Length - 12)
            strResponse = Left(strResponse, strResponse.Length - 6)

            If Left(strResponse, 7) = "*ERROR*" Then
                flgRemoveInstruments = False
                Return -30
            End If

            If String.IsNullOrEmpty(strResponse) Then
                Return -49
            End If

            strSplitRow = strResponse.Split("!")

            ' The last piece after the final "!" is not an instrument row; it is the
            ' additional-margin block handled after the loop. For "A!B!" the rows are A and B and
            ' the margin block is empty.
            i = strSplitRow.Length - 2
            k = 0

            For k = 0 To i
                strSplitField = strSplitRow(k).Split("*")
                sTemp = strSplitField(0)
                Dim Inserted As Boolean = False ' item already exist
                ' Matching by feed code keeps the same object across reloads, so bindings and
                ' links to it survive.
                oInst = GetInstrByFCode(sTemp)
                If oInst Is Nothing Then
                    oInst = New clsInstr
                    oInst.strFeedCode = sTemp
                    Inserted = True ' New item received
                End If
                ' Clearing the mark that ReloadInstruments sets tells the removal step below that
                ' the server still lists this instrument.
                oInst.removeThisItem = False
                oInst.ShowOrderChng = 0
                oInst.lngInstrID = CLng(strSplitField(1))
                oInst.strDispCode = strSplitField(2)
                oInst.DispCode = oInst.strDispCode
                oInst.intRound = CInt(strSplitField(3))
                oInst.strCurrency = strSplitField(4)
                oInst.intKind = CInt(strSplitField(5))
                oInst.dblSpread = calc.Srv2LocDbl(strSplitField(6))
                oInst.strName = strSplitField(7)
                oInst.strURL = strSplitField(8)
                oInst.dblMargin = calc.Srv2LocDbl(strSplitField(9))

                oInst.strNoShortPos = strSplitField(10)
                oInst.strNoLongPos = strSplitField(19)

                oInst.intFeeType = CInt(strSplitField(11))
                oInst.lngLinkedInstrID = CLng(strSplitField(12))
                oInst.lngIsVisible = CLng(strSplitField(13))
                oInst.strOpenMarket = strSplitField(14)
                oInst.strCloseMarket = strSplitField(15)
                oInst.strMonOpenMrkt = strSplitField(16)


                oInst.oOCMS.lngID = CLng(strSplitField(17))

                ' A decode failure sets the scheme id to 0, which selects the plain open/close
                ' text below.
                strLastError = ConvOCShex2OCSbyte(strSplitField(18), oInst.oOCMS.arrScheme)
                If Len(strLastError) <> 0 Then
                    oInst.oOCMS.lngID = 0
                End If
                ' Scheme id 100 selects the closed-for-holiday text; another nonzero id builds the
                ' hours from the decoded scheme.
                If oInst.oOCMS.lngID = 100 Then
                    oInst.MarketTradingHours = My.Resources.MarketIsClosedHoliday
                ElseIf oInst.oOCMS.lngID <> 0 Then
                    oInst.MarketTradingHours = oInst.GetMarketTradingHoursDigScheme
                Else
                    oInst.MarketTradingHours = oInst.GetMarketOpenClose()
                End If

                intCwTabIndx = CInt(strSplitField(20))
                ' The server's tab mask is applied only while intOldCwTabIndxs is -1; after that,
                ' local tab changes stay and are reported by Save_cwTabIndx.
                If oInst.intOldCwTabIndxs = -1 Then
                    oInst.CwTabIndxs = intCwTabIndx
                    oInst.intOldCwTabIndxs = intCwTabIndx
                End If


                oInst.SpreadQty = calc.Srv2LocDbl(strSplitField(ISNTR_SpreadQty))
                oInst.SpreadStep = calc.Srv2LocDbl(strSplitField(ISNTR_SpreadStep))
                oInst.SpreadBettingSize = CInt(calc.Srv2LocDbl(strSplitField(ISNTR_SpreadBettingSize)))
                oInst.instGroupMargID = CInt(calc.Srv2LocDbl(strSplitField(ISNTR_instGroupMargID)))
                oInst.instSprMaxStep = CInt(calc.Srv2LocDbl(strSplitField(ISNTR_instSprMaxStep)))
                oInst.Country = strSplitField(ISNTR_Country)
                oInst.ExpiryDate = calc.Srv2LocDT(strSplitField(ISNTR_ExpDate))

                oInst.intRound_Pips = calc.GetInstRoundInPip(oInst.intKind, oInst.intRound)
                ' Shares are paired by a "100" suffix on the feed code: "ABC" links to "ABC100" as
                ' its cash instrument, and when "ABC100" arrives after "ABC" the link is set on
                ' "ABC", so the pair ends up linked in either order.
                If oInst.intKind = InstrumentKind.Shares And Right(oInst.strFeedCode, 3) <> "100" Then
                    sTemp = oInst.strFeedCode & "100"
                    oInstCash = GetInstrByFCode(sTemp)
                    If oInstCash IsNot Nothing Then
                        oInst.oCashInstr = oInstCash
                    End If
                ElseIf oInst.intKind = InstrumentKind.Shares And Right(oInst.strFeedCode, 3) = "100" Then
                    sTemp = Left(oInst.strFeedCode, oInst.strFeedCode.Length - 3)
                    oInstCash = GetInstrByFCode(sTemp)
                    If oInstCash IsNot Nothing Then
                        oInstCash.oCashInstr = oInst
                    End If
                End If

                ' Only new objects are added, so the mirroring handler sees each instrument once.
                If Inserted Then
                    instrCollection.Add(oInst)
                End If


            Next
            ' The margin block is parsed only when it is non-empty and additional margining is
            ' enabled for the client.
            If strSplitRow(i + 1) <> "" And Globals.oClnPrms.IsClnAdditionalMargin Then
                ParseAdditionalMargin(strSplitRow(i + 1))
            End If

            For Each item As clsInstr In Me.instrCollection
                ' intMultiply -2 marks a conversion formula not yet resolved; the first failure
                ' returns that error at once and leaves the instruments after it unresolved.
                If item.oFM.intMultiply = -2 Then
                    l = calc.GetFullMatch(item.strCurrency, Globals.oClnPrms.strClnCurrency, item.oFM, intRes)
                    If intRes <> DTError.NoError Then
                        WriteToErrorLog("*** ParsInstr: Misiing cross formula from " & item.strCurrency & " / " & Globals.oClnPrms.strClnCurrency & " while parsing data. Attention, incorrect calcualted data!!!")
                        Return intRes
                    End If
                End If
            Next


            ' Items still marked for removal are dropped unless a position exists for their
            ' display code. ToList copies the query first, because removing from the collection
            ' being enumerated would fail.
            Dim toBeRemoved = From p In Collection Where p.removeThisItem
            For Each x In toBeRemoved.ToList
                If Globals.oPosData.GetPosItem(x.DispCode) Is Nothing Then
                    Collection.Remove(x)
                End If
            Next

            Return DTError.NoError

        Catch ex As Exception
            flgRemoveInstruments = False
            WriteToErrorLog("*** ParsInstr:Unexpected error occurre while quote data pasing." & vbNewLine & " " & ex.Message & ".")
            Return -27

        Finally
            ' Runs on every exit path, including the early returns, so tab positions are
            ' renumbered after each parse attempt.
            SynchronizeInstrTabPositions()
        End Try
    End Function

    ''' <summary>
    ''' Parses a quote reply shaped as header, instrument section, "[", command section, trailer.
    ''' Instrument entries are "!"-separated; field 1 is the feed code and later fields are
    ''' letter-prefixed values. Commands are "*"-separated, each a letter followed by its payload.
    ''' Returns 0, -27 or -28.
    ''' </summary>
    Private Function ParsQuotes(ByVal strResponse As String) As Integer
        Dim strSplitRow() As String
        Dim strSplitField() As String
        Dim strSplitInst() As String

        Dim strSplitL2() As String
        Dim dblFirstBid As Double
        Dim dblFirstAsk As Double

        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer = 0

        Dim intRes As Integer

        Dim dblBid As Double

        Dim strFromServer As String
        Dim strTmp As String = ""
        Dim strTmp1 As String = ""
        Dim strTmp02 As String = ""
        Dim s3 As String = ""
        Dim strID As String = ""
        Dim auth As String = ""

        Dim oMrkt As New clsMrktPrx
        Dim oInstr As clsInstr = Nothing

        Dim strResReloadInstr As String

        Try
            If Not Left(strResponse, 12) = "*QUOTE(end)*" Or Not Right(strResponse, 6) = "*endp*" Then
                oMrkt = Nothing
                Return -27
            End If

            If strResponse = "*QUOTE(end)**ERR:L**endp*" Then
                WriteToErrorLog("*** ParsQuotes: Session timeout.")
                oMrkt = Nothing
                Return -28
            End If

            ' Mid from character 13 with length minus 18 strips the 12-character header and
            ' 6-character trailer in one step.
            strResponse = Mid(strResponse, 13, Len(strResponse) - 18)

            strSplitRow = Split(strResponse, "[")

            If Not String.IsNullOrEmpty(strSplitRow(0)) Then
                strSplitInst = strSplitRow(0).Split("!")
                i = 0
                For i = 0 To strSplitInst.Length - 1
                    strSplitField = Split(strSplitInst(i), "*")

                    ' Field 0 is not read; unknown feed codes are skipped without error.
                    strTmp = strSplitField(1)
                    oInstr = GetInstrByFCode(strTmp)

                    If oInstr IsNot Nothing Then
                        oInstr.frozen = 0
                        j = strSplitField.Length - 1
                        dblFirstBid = oInstr.oMrkt.dblBid
                        dblFirstAsk = oInstr.oMrkt.dblAsk

                        ' Example: "b1.10010" sets dblBidOrig to 1.10010. Fields that are missing
                        ' keep their previous values, and unknown letters are ignored.
                        For k = 2 To j
                            strTmp02 = Left(strSplitField(k), 1)
                            strTmp1 = Mid(strSplitField(k), 2)
                            If strTmp02 = "b" Then

                                oInstr.dblBidOrig = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "a" Then

                                oInstr.dblAskOrig = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "l" Then

                                oInstr.Low = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "h" Then

                                oInstr.High = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "o" Then

                                oInstr.Open = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "c" Then

                                oInstr.Close = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "t" Then

                                oInstr.dblTotal = calc.Srv2LocDbl(strTmp1)
                            ElseIf strTmp02 = "s" Then

                                ' Sentiment carries four "#"-separated buy percentages; -1 means
                                ' no data and zeroes both sides, otherwise sell is 100 minus buy,
                                ' so 62 gives 38. With fewer than four values the field is
                                ' ignored.
                                Dim strSplit() As String = strTmp1.Split("#")
                                If UBound(strSplit) >= 3 Then

                                    oInstr.SentimentAllBuy = calc.Srv2LocDbl(strSplit(0))
                                    If oInstr.SentimentAllBuy = -1 Then
                                        oInstr.SentimentAllBuy = 0
                                        oInstr.SentimentAllSell = 0
                                    Else
                                        oInstr.SentimentAllSell = 100 - oInstr.SentimentAllBuy
                                    End If

                                    oInstr.SentimentTopBuy = calc.Srv2LocDbl(strSplit(1))
                                    If oInstr.SentimentTopBuy = -1 Then
                                        oInstr.SentimentTopBuy = 0
                                        oInstr.SentimentTopSell = 0
                                    Else
                                        oInstr.SentimentTopSell = 100 - oInstr.SentimentTopBuy
                                    End If


                                    oInstr.SentimentAllPosBuy = calc.Srv2LocDbl(strSplit(2))
                                    If oInstr.SentimentAllPosBuy = -1 Then
                                        oInstr.SentimentAllPosBuy = 0
                                        oInstr.SentimentAllPosSell = 0
                                    Else
                                        oInstr.SentimentAllPosSell = 100 - oInstr.SentimentAllPosBuy
                                    End If

                                    oInstr.SentimentTopPosBuy = calc.Srv2LocDbl(strSplit(3))
                                    If oInstr.SentimentTopPosBuy = -1 Then
                                        oInstr.SentimentTopPosBuy = 0
                                        oInstr.SentimentTopPosSell = 0
                                    Else
                                        oInstr.SentimentTopPosSell = 100 - oInstr.SentimentTopPosBuy
                                    End If
                                End If

                            End If
                        Next

                        ' oMrkt is a scratch object: ChngSpread writes the narrowed feed prices
                        ' into it and the displayed prices into oInstr.oMrkt; the scratch values
                        ' are stored back as dblBidOrig and dblAskOrig below.
                        intRes = ChngSpread(oInstr.dblBidOrig, oInstr.dblAskOrig, oMrkt, oInstr.oMrkt, oInstr.intRound, oInstr.intKind, Globals.oClnPrms.dblClnSpread, oInstr.dblSpread)

                        ' The cash share is refreshed right after its partner, from the partner's
                        ' new prices.
                        If oInstr.oCashInstr IsNot Nothing Then
                            intRes = SetCashShareQuotes(oInstr, oInstr.oCashInstr)
                        End If

                        ' Trend is in pips and uses the displayed prices from before this batch; a
                        ' zero move keeps the previous trend. Example at 5 decimals with 4 pip
                        ' digits: 1.10010 to 1.10030 gives 2.
                        If dblFirstBid > 0 Then
                            dblBid = Math.Round(oInstr.oMrkt.dblBid - dblFirstBid, oInstr.intRound)
                            dblBid = Math.Round(dblBid * Math.Pow(10, oInstr.intRound_Pips), 2)
                            If dblBid <> 0 Then oInstr.Trend = dblBid
                        End If
                        If dblFirstAsk > 0 Then
                            Dim dblOffer = Math.Round(oInstr.oMrkt.dblAsk - dblFirstAsk, oInstr.intRound)
                            dblOffer = Math.Round(dblOffer * Math.Pow(10, oInstr.intRound_Pips), 2)
                            If dblOffer <> 0 Then oInstr.TrendA = dblOffer
                        End If

                        oInstr.dblBidOrig = oMrkt.dblBid
                        oInstr.dblAskOrig = oMrkt.dblAsk


                        ' Called for its effect on the instrument's market-open state; the return
                        ' value is not used.
                        oInstr.IsMrktOpen()

                        ' Change and Spread are recomputed only when the displayed price changed.
                        If oInstr.Bid <> oInstr.oMrkt.dblBid Or oInstr.Ask <> oInstr.oMrkt.dblAsk Then

                            oInstr.Bid = oInstr.oMrkt.dblBid
                            oInstr.Ask = oInstr.oMrkt.dblAsk
                            If (oInstr.Open <> 0) And (oInstr.Close <> 0) Then
                                Dim diff As Double = 0
                                If oInstr.Kind = InstrumentKind.Crosses Or oInstr.Kind = InstrumentKind.Majors Or oInstr.Kind = InstrumentKind.Metals Then
                                    diff = ((oInstr.Bid + oInstr.Ask) / 2) - oInstr.Open
                                    oInstr.Change = (diff / oInstr.Open) * 100
                                Else
                                    ' For cross rates change is compared to previous day closing price.
                                    diff = ((oInstr.Bid + oInstr.Ask) / 2) - oInstr.Close
                                    oInstr.Change = (diff / oInstr.Close) * 100
                                End If

                                'ChangePips is based on Change
                                If oInstr.Kind = InstrumentKind.Majors Or oInstr.Kind = InstrumentKind.Crosses Then
                                    oInstr.ChangePips = Math.Round(diff * Math.Pow(10, oInstr.PropertyRoundPips), 1)
                                Else
                                    oInstr.ChangePips = diff
                                End If
                            End If

                            ' Kinds 1, 3, 5 and 6 use spread mode 0 here.
                            If oInstr.intKind = 1 Or oInstr.intKind = 3 Or oInstr.intKind = 6 Or oInstr.intKind = 5 Then
                                oInstr.Spread = oInstr.GetSpread(0)
                            Else
                                oInstr.Spread = oInstr.GetSpread(1)
                            End If
                        End If

                        If oInstr.SaveTickData Or oInstr.SaveTickDataForm Then
                            oInstr.AddToPriceActivityColl(oInstr.Bid, oInstr.Ask)
                        End If



                        ' Low is extended by the ask and High by the bid from this batch.
                        If oInstr.dblAskOrig < oInstr.dblLow Then
                            oInstr.Low = oInstr.dblAskOrig
                        End If
                        If oInstr.dblHi < oInstr.dblBidOrig Then
                            oInstr.High = oInstr.dblBidOrig
                        End If

                        ' Market-move tracking works in two phases. Without a big change, the
                        ' largest move from StartBid inside Interval1 seconds is tracked, and
                        ' IsBigChange switches to the second phase and restarts the clock; once
                        ' the window lapses the baseline resets. In the second phase, after
                        ' Interval2 seconds, a move that still qualifies opens a notification
                        ' once; otherwise tracking starts over.
                        If Globals.oClnPrms.IsInDS AndAlso DateDiff(DateInterval.Second, lastQuotesGet, Now) <= 60 AndAlso (Not Globals.UserSettings Is Nothing AndAlso Globals.UserSettings.MarketMoveSettings.Enabled) Then
                            If oInstr.BigChange Then


                                If DateDiff(DateInterval.Second, oInstr.StartDateMarketMove, Now) > CLng(Globals.UserSettings.MarketMoveSettings.Interval2) Then

                                    If Not oInstr.IsBigChangeOpen Then 'If Not open yet, try open it

                                        If Util1.IsBigChange(oInstr.StartBid, oInstr.Bid, oInstr.Kind, oInstr.OriginalSpread) = True Then 'Still Big Change = Need to open again
                                            oInstr.IsBigChangeOpen = True
                                            Globals.MarketMoveNotificationManager.EnqueueMessage(oInstr)
                                        Else 'No Is BigChange -> startiing again the method...
                                            oInstr.BigChange = False
                                            oInstr.StartBid = oInstr.Bid
                                            oInstr.Move = 0
                                            oInstr.StartDateMarketMove = Now
                                        End If

                                    Else 'Was already open. Just Update the Move
                                        oInstr.Move = Math.Round(oInstr.Bid - oInstr.StartBid, oInstr.intRound)
                                    End If

                                End If
                            Else
                                If DateDiff(DateInterval.Second, oInstr.StartDateMarketMove, Now) <= CLng(Globals.UserSettings.MarketMoveSettings.Interval1) Then
                                    If oInstr.StartBid = 0 Then
                                        oInstr.StartBid = oInstr.Bid
                                    End If
                                    ' Move is replaced only by a larger absolute move. Example:
                                    ' StartBid 1.1000, bids 1.1030 then 1.1010 leave Move at
                                    ' 0.0030.
                                    If Math.Abs(oInstr.Bid - oInstr.StartBid) > Math.Abs(oInstr.Move) Then
                                        oInstr.Move = Math.Round(oInstr.Bid - oInstr.StartBid, oInstr.intRound)

                                        If Util1.IsBigChange(oInstr.StartBid, oInstr.Bid, oInstr.Kind, oInstr.OriginalSpread) Then
                                            oInstr.BigChange = True
                                            oInstr.StartDateMarketMove = Now
                                        End If
                                    End If

                                Else
                                    oInstr.StartBid = oInstr.Bid
                                    oInstr.Move = 0
                                    oInstr.StartDateMarketMove = Now
                                End If
                            End If
                        End If

                        ' j doubles as the field loop bound; setting it to 1 after a matched
                        ' instrument lets the check after the loop tell whether any known
                        ' instrument was in this batch.
                        j = 1
                        oInstr = Nothing
                    End If
                Next i
            End If

            ' Each command is one letter plus payload; commands with an empty payload are skipped.
            If strSplitRow.Length > 0 Then
                If Not String.IsNullOrEmpty(strSplitRow(1)) Then
                    strSplitField = strSplitRow(1).Split("*")
                    i = 0
                    For i = 0 To strSplitField.Length - 1
                        strFromServer = Left(strSplitField(i), 1)
                        strTmp02 = Mid(strSplitField(i), 2)

                        If Not String.IsNullOrEmpty(strTmp02) Then
                            ' "u" and "k" refresh positions, orders, GAT orders and accounts,
                            ' skipping any data object that does not exist yet.
                            If strFromServer = "u" OrElse strFromServer = "k" Then
                                'update positions
                                If Not Globals.oPosData Is Nothing Then Globals.oPosData.UpdatePositions(False)
                                'update Orders
                                If Not Globals.oOrdrData Is Nothing Then Globals.oOrdrData.UpdateOrders("")
                                If Not Globals.oGATOrdersData Is Nothing Then Globals.oGATOrdersData.UpdateOrders()
                                'update accounts
                                If Not Globals.oAccData Is Nothing Then Globals.oAccData.UpdateAccounts()
                            ElseIf strFromServer = "d" Then
                                Globals.oLevel2Data.UpdateDSOffers(strTmp02)
                            ElseIf strFromServer = "f" Then
                                Globals.oLevel2Data.UpdateLevel2Offers(strTmp02)
                            ElseIf strFromServer = "p" Then ' new Position open
                                strSplitL2 = Split(strTmp02, "#")
                                strID = strSplitL2(0)
                                s3 = strSplitL2(1)
                                auth = strSplitL2(2)
                            ElseIf strFromServer = "x" Then
                                ' Chat requests are passed on only for live accounts or when demo
                                ' chat is enabled; a failure here is logged without stopping the
                                ' other commands.
                                Try
                                    If Globals.oClnPrms.accType = AccountType.Live Or Globals.oClnPrms.DemoChat Then
                                        Globals.DeltaEvents.RaiseChatRequestReceived(strTmp02)
                                    End If
                                Catch ex As Exception
                                    WriteToErrorLog("ParsQuotes New chatRequest received: " & ex.Message)
                                End Try

                            ElseIf strFromServer = "s" Then 'saving all execution signal messages e.g. rejections, Accepts
                                ' Signal payload is id#status#auth#price. Status "2" maps auth 0
                                ' to 9 to an executed limit order, 12 to an executed market order,
                                ' 10, 11 and 14 to cancelled, 13 to confirmed, and any other value
                                ' leaves NotSent; status "5" refreshes positions, orders, Level 2
                                ' orders and accounts.
                                strSplitL2 = Split(strTmp02, "#")
                                strID = strSplitL2(0)
                                s3 = strSplitL2(1)
                                auth = strSplitL2(2)
                                Dim ExecPrice As Double = calc.Srv2LocDbl(strSplitL2(3))
                                If s3 = "2" Then 'There is Confirmation message from Server
                                    Dim sStatus As OrdStatus = OrdStatus.NotSent
                                    Select Case Convert.ToInt32(auth)
                                        Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9
                                            sStatus = OrdStatus.Executed
                                            Globals.DeltaEvents.RaiseSignalReceivedEvent(
                                                My.Resources.OrderID &
                                                strID.ToString() &
                                                " " &
                                                sStatus.ToString(), OrdType.Limit,
                                                False)
                                        Case 12
                                            sStatus = OrdStatus.Executed
                                            Globals.DeltaEvents.RaiseSignalReceivedEvent(
                                                My.Resources.OrderID &
                                                strID.ToString() &
                                                " " &
                                                sStatus.ToString(), OrdType.Market,
                                                False)
                                        Case 10, 11, 14
                                            sStatus = OrdStatus.Cancelled
                                        Case 13
                                            sStatus = OrdStatus.Confirmed
                                    End Select

                                    If Not Globals.oNewOrdsData Is Nothing Then
                                        Globals.oNewOrdsData.UpdateOrderStatus(CLng(strID), sStatus, ExecPrice)
                                    End If
                                ElseIf s3 = "5" Then 'Level 2 New Order
                                    'Refresh Level2 when there is new order
                                    If Not Globals.oPosData Is Nothing Then Globals.oPosData.UpdatePositions(False)
                                    If Not Globals.oOrdrData Is Nothing Then Globals.oOrdrData.UpdateOrders("")
                                    If Not Globals.oLevel2OrdersData Is Nothing Then
                                        Globals.oLevel2OrdersData.UpdateOrders()
                                    End If
                                    If Not Globals.oAccData Is Nothing Then Globals.oAccData.UpdateAccounts()
                                End If
                                strSplitL2 = Nothing
                            ElseIf strFromServer = "r" Then
                                ' Interval in milliseconds, raised to at least 300: "r250" becomes
                                ' 300. It is applied when it differs and the user is present, or,
                                ' for an away user with a nonzero eco start time, only when it is
                                ' longer.
                                Dim refreshInterval As Integer = CInt(strTmp02)
                                If refreshInterval <= TIMER_QUOTE_MINIMUM_INT Then refreshInterval = TIMER_QUOTE_MINIMUM_INT
                                If Not Globals.UserSettings Is Nothing Then
                                    If (refreshInterval <> timerQuotes.Interval And Not UserAway) Or (refreshInterval > timerQuotes.Interval And Globals.UserSettings.EcoModeStartTime <> 0) Then
                                        If Not System.Windows.Application.Current Is Nothing Then
                                            ' The timer belongs to the UI thread, so the change is
                                            ' posted through the WPF dispatcher instead of being
                                            ' made from this worker thread.
                                            System.Windows.Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal,
                                                                                                       Sub()
                                                                                                           timerQuotes.Interval = refreshInterval
                                                                                                       End Sub)
                                        End If

                                    End If
                                End If

                            ElseIf strFromServer = "n" Then 'need to update news
                                updateNews = True
                            ElseIf strFromServer = "1" Then
                                Globals.oClnPrms.ServerDateTime = calc.Srv2LocDT(strTmp02)
                            ElseIf strFromServer = "2" Then 'server reloaded indBase dll
                                Globals.oClnPrms.BaseServerDateTime = calc.Srv2LocDT(strTmp02)
                            ElseIf strFromServer = "z" Then
                                strSplitL2 = Split(strTmp02, "#")
                                strResReloadInstr = ""
                                Dim Clnabitity As Int64 = calc.Srv2LocDbl(strSplitL2(0))
                                Dim Clnlevel As Int64 = calc.Srv2LocDbl(strSplitL2(1))
                                Dim IndBase As Int64 = calc.Srv2LocDbl(strSplitL2(2))
                                Dim AdditionalMargin As Int64 = calc.Srv2LocDbl(strSplitL2(3))

                                ' Any changed value triggers a reload; a changed fourth value also
                                ' turns on additional margining and adds "?Z=4" to the load
                                ' request.
                                If Not (Clnabitity = zMsgID1) Or Not (Clnlevel = zMsgID2) Or Not (IndBase = zMsgID3) Or Not (AdditionalMargin = zMsgID4) Then

                                    If Not AdditionalMargin = zMsgID4 Then
                                        strResReloadInstr = "?Z=4"  ' Initial value depends on the setting to use additional margining in calculations
                                        Globals.oClnPrms.IsClnAdditionalMargin = True
                                    End If
                                    Dim loadResult As DTError = ReloadInstruments(strResReloadInstr)
                                    If loadResult = DTError.NoError Then
                                        Globals.oAccData.UpdateAccounts()
                                        Globals.oPosData.UpdatePositions(False)
                                    Else
                                        Globals.DeltaEvents.RaiseInstrumentsNotLoaded()
                                        WriteToErrorLog("Reload instruments (Quotes Z Msg): Instruments not loaded, error: " & loadResult.ToString())
                                    End If
                                    ' The stored values are updated even when the reload failed,
                                    ' so the same message does not trigger another reload.
                                    zMsgID1 = Clnabitity
                                    zMsgID2 = Clnlevel
                                    zMsgID3 = IndBase
                                    zMsgID4 = AdditionalMargin
                                End If
                            End If
                        End If
                    Next i
                End If
            End If


            ' The one-time positions and accounts refresh waits until the account, position and
            ' order data objects all exist; until then it is retried on later batches.
            If j = 1 Then
                If intInitPosAcc = 0 Then
                    If Not Globals.oAccData Is Nothing And Not Globals.oPosData Is Nothing And Not Globals.oOrdrData Is Nothing Then
                        Globals.oPosData.UpdatePositions(False)
                        Globals.oAccData.UpdateAccounts()
                        intInitPosAcc = 1
                    End If
                End If
            End If
            strResponse = Nothing
            oMrkt = Nothing
            strSplitInst = Nothing
            strSplitField = Nothing
            strSplitL2 = Nothing
            ParsQuotes = 0
        Catch ex As Exception
            ParsQuotes = -27
            WriteToErrorLog("*** ParsQuotes: Unexpected error occurre while quote data pasing." & vbNewLine & ex.Message & ".")
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Builds "id-mask" pairs joined by "!" for instruments whose tab mask changed, for example
    ''' "12-5!40-1", and marks them as reported, so a later Save_cwTabIndx does not send them again.
    ''' </summary>
    Public Function GetInstrWithChangedTabIndx() As String
        Dim sVal As String = ""
        For Each instr As clsInstr In instrCollection
            If instr.CwTabIndxs <> instr.intOldCwTabIndxs Then
                If sVal.Length > 0 Then sVal &= "!"
                sVal &= instr.lngInstrID & "-" & instr.CwTabIndxs
                instr.intOldCwTabIndxs = instr.CwTabIndxs
            End If
        Next
        Return sVal
    End Function

    ''' <summary>
    ''' Sends changed tab masks as "?I=12-5!40-1" on the save worker. If that worker is busy,
    ''' nothing is collected, so the changes remain marked for a later call.
    ''' </summary>
    Private Sub Save_cwTabIndx()
        Dim strTmp As String = ""
        On Error Resume Next

        If Not WorkerSaveTabIndexes.IsBusy Then
            Dim instr As clsInstr
            For Each instr In instrCollection
                If instr.CwTabIndxs <> instr.intOldCwTabIndxs Then
                    If Len(strTmp) > 0 Then strTmp &= "!"
                    strTmp &= instr.lngInstrID & "-" & instr.CwTabIndxs
                    instr.intOldCwTabIndxs = instr.CwTabIndxs
                End If
            Next

            If strTmp <> "" Then
                strSaveIndexesURL = Globals.strURLServer & Globals.URL_SaveInstTab & "?I=" & strTmp
                WorkerSaveTabIndexes.RunWorkerAsync()
            End If
        Else
            Util1.WriteToErrorLog("Tab indexes not saved on logout, busyWoker")
        End If

    End Sub

    ''' <summary>
    ''' Result codes: 0 for "OK", -1 for a missing header or trailer, -28 for a session timeout, -30
    ''' for a server error and -4 for any other body.
    ''' </summary>
    Private Function ParsCwTabIndx(ByVal strResponse As String) As Integer

        If Not Left(strResponse, 12) = "*SIT__(end)*" Or Not Right(strResponse, 6) = "*endp*" Then
            Return -1
        End If
        If strResponse = "*SIT__(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsCwTabIndx: Session timeout.")
            Return -28
        End If

        strResponse = Right(strResponse, Len(strResponse) - 12)
        strResponse = Left(strResponse, Len(strResponse) - 6)

        If Left(strResponse, 7) = "*ERROR*" Then
            Return -30
        End If

        If strResponse = "OK" Then
            Return 0
        End If

        Return -4
    End Function

    ''' <summary>
    ''' Replaces the client's additional-margin table with records shaped as group*qty*margin and
    ''' separated by "}"; the piece after the last "}" is ignored. Example: "3*10*0.5}4*20*1}"
    ''' yields two records. Data without "}" is logged and the old table is kept.
    ''' </summary>
    Private Sub ParseAdditionalMargin(ByVal strRes As String)
        Dim strSplitRow() As String
        Dim strSplitField() As String
        Try
            If Globals.oAddMargin Is Nothing Then
                Globals.oAddMargin = New clsAdditionalMargin
            End If
            If InStr(strRes, "}", CompareMethod.Binary) < 1 Then
                WriteToErrorLog("*** ParseAdditionalMargin: Corrupt data additional margin")
                Exit Sub
            End If
            ' The table is cleared before parsing, so a bad record part-way through leaves only
            ' the records read before it.
            Globals.oAddMargin.ClnMarginADDColletction.Clear()
            strSplitRow = strRes.Split("}")
            For i As Integer = 0 To strSplitRow.Length - 2
                strSplitField = strSplitRow(i).Split("*")
                Dim oMrgnAdd As New clsAdditionalMargin
                oMrgnAdd.GrpID = CInt(strSplitField(0))
                Globals.oAddMargin.ClnMarginADDColletction.Add(oMrgnAdd)
                oMrgnAdd.Qty = calc.Srv2LocDbl(strSplitField(1))
                oMrgnAdd.MarginAdd = calc.Srv2LocDbl(strSplitField(2))
            Next
        Catch ex As Exception
            Err.Clear()
            WriteToErrorLog("*** ParseAdditionalMargin:  " & ex.Message & ".")
        End Try
    End Sub


    ''' <summary>
    ''' Loads the instrument list synchronously and parses it; it is called from the load worker and
    ''' from ReloadInstruments. On success the quote timer is started through a blocking dispatcher
    ''' call because it belongs to the UI thread.
    ''' </summary>
    Public Function LoadInstruments(Optional ByVal URLParameters As String = "") As DTError
        Try
            Dim WebRequestQuote As HttpWebRequest = WebRequest.Create(Globals.strURLServer & Globals.URL_GInstr & URLParameters)
            WebRequestQuote.CookieContainer = Globals.CookieContainer
            Dim strFromServer As String
            Using WebResponseQuote As HttpWebResponse = WebRequestQuote.GetResponse()
                Using ResponseStreamObjectQuote As StreamReader = New StreamReader(WebResponseQuote.GetResponseStream())
                    strFromServer = ResponseStreamObjectQuote.ReadToEnd()
                End Using
            End Using

            Dim res As DTError = ParsInstr(strFromServer)
            If res = DTError.NoError Then
                If Not timerQuotes.Enabled Then
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             timerQuotes.Start()
                                                                         End Sub)
                End If
                calc.ParseDelayedResp(6)
            End If
            Return res
        Catch ex As Exception
            WriteToErrorLog("*** clsInstrData_WorkerLoadInstruments_DoWork: Unexpected error " & ex.Message & ".")

            If timerQuotes.Enabled Then
                System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                              timerQuotes.Start()
                                                                          End Sub)
            End If

            Return DTError.UnexpectedError
        End Try
    End Function

    ''' <summary>
    ''' Makes up to four load attempts with a one-second pause after each failure. Before each
    ''' attempt every instrument is marked for removal, so ParsInstr drops the ones the server no
    ''' longer lists. Called from the quote worker, whose pauses also hold back further quote ticks.
    ''' </summary>
    Public Function ReloadInstruments(Optional ByVal urlParams As String = "") As DTError
        Dim loadResult As DTError = DTError.NoError
        Dim attempts As Integer = 0
        On Error Resume Next
        attempts = 0

        Do
            'mark items for remove to be removed if the new is not loaded
            For Each instr As clsInstr In Me.Collection
                instr.removeThisItem = True
            Next

            loadResult = LoadInstruments(urlParams)
            If loadResult = DTError.NoError Then Return loadResult
            Threading.Thread.Sleep(1000)
            attempts += 1
        Loop While attempts <= 3
        Return loadResult
    End Function


    ''' <summary>
    ''' Starts an asynchronous load and returns at once; the load result is not passed back, and
    ''' BackgroundWorkerBusy is returned while a load is already running.
    ''' </summary>
    Public Function UpdateInstrsFromDS(Optional ByVal urlParam As String = "") As DTError
        Try

            If Not workerLoadInstruments.IsBusy Then
                workerLoadInstruments.RunWorkerAsync(urlParam)
            Else
                Return DTError.BackgroundWorkerBusy
            End If
        Catch ex As Exception
            Return DTError.UnexpectedError
        End Try
        Return DTError.NoError
    End Function

    ''' <summary>
    ''' Searches the main collection by id, the same way as getInstrByInstrID. SingleOrDefault
    ''' throws on a duplicate id, and the catch turns that into Nothing.
    ''' </summary>
    Public Function getInstrFromExtendedCollByInstrID(ByVal lngInstrID As Int64) As clsInstr
        Try
            If instrCollection.Count > 0 Then
                Return (From instr As clsInstr In instrCollection Where instr.lngInstrID = lngInstrID).SingleOrDefault
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getInstrByInstrID(ByVal lngInstrID As Int64) As clsInstr
        Try
            If instrCollection.Count > 0 Then
                Return (From instr As clsInstr In instrCollection Where instr.lngInstrID = lngInstrID).SingleOrDefault
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches strDispCode exactly; Nothing for no match, a duplicate or an empty collection.
    ''' </summary>
    Public Function getInstrByDCode(ByVal strDispCode As String) As clsInstr
        Try
            If instrCollection.Count > 0 Then
                Return (From instr As clsInstr In instrCollection Where instr.strDispCode = strDispCode).SingleOrDefault
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Feed codes are the identity used by both parsers; a duplicate feed code makes this return
    ''' Nothing, so ParsInstr would then create another object.
    ''' </summary>
    Public Function GetInstrByFCode(ByVal strFeedCode As String) As clsInstr
        Try
            If instrCollection.Count > 0 Then
                Return (From instr In instrCollection Where instr.strFeedCode = strFeedCode).SingleOrDefault
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches the base copies, which share instrument ids with the main objects.
    ''' </summary>
    Public Function getInstrBaseByInstrID(ByVal lngInstrID As Int64) As clsInstrBase
        Try
            If instrCollectionExtended2.Count > 0 Then
                Return (From instr As clsInstrBase In instrCollectionExtended2 Where instr.lngInstrID = lngInstrID).SingleOrDefault
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetInstrItem(ByVal strFeedCode As String) As clsInstr
        Return GetInstrByFCode(strFeedCode)
    End Function


    ''' <summary>
    ''' The mirroring handler stays on the instance held at construction; a collection assigned
    ''' through this setter is not mirrored into the extended collections.
    ''' </summary>
    Public Property Collection() As ObservableCollectionEx(Of clsInstr)
        Get
            Return instrCollection
        End Get
        Set(ByVal value As ObservableCollectionEx(Of clsInstr))
            instrCollection = value
        End Set
    End Property

    Public Property CollectionExtended() As ObservableCollectionEx(Of clsInstr)
        Get
            Return instrCollectionExtended
        End Get
        Set(ByVal value As ObservableCollectionEx(Of clsInstr))
            instrCollectionExtended = value
        End Set
    End Property

    Public Property CollectionExtended2() As ObservableCollectionEx(Of clsInstrBase)
        Get
            Return instrCollectionExtended2
        End Get
        Set(ByVal value As ObservableCollectionEx(Of clsInstrBase))
            instrCollectionExtended2 = value
        End Set
    End Property


    ''' <summary>
    ''' Durations in milliseconds: 300000, 600000, 1200000 and 1800000.
    ''' </summary>
    Public Enum EcoModeStages
        Stage1 = 1000 * 60 * 5
        Stage2 = 1000 * 60 * 10
        Stage3 = 1000 * 60 * 20
        Stage4 = 1000 * 60 * 30
    End Enum

    ''' <summary>
    ''' Intervals in milliseconds: 5000, 10000, 20000 and 30000.
    ''' </summary>
    Public Enum EcoModeTimerIntervals
        Interval1 = 1000 * 5
        Interval2 = 1000 * 10
        Interval3 = 1000 * 20
        Interval4 = 1000 * 30
    End Enum

    ''' <summary>
    ''' Period of the activity timer; ActivityTimer_Tick also raises the quote interval in 1000 ms
    ''' steps.
    ''' </summary>
    Private Const ECO_MODE_STEP As Integer = 1000
    Private Const MAX_QUOTE_INTERVAL As Integer = 30000

    ''' <summary>
    ''' Shortens the current interval to a fifth when the result stays above 50 ms: 500 becomes 100,
    ''' while 200 would give 40 and is left unchanged. The activity timer or a later "r" command can
    ''' set it again.
    ''' </summary>
    Public Sub ForceQuotes()
        Try

            If (timerQuotes.Interval / 5) > 50 Then

                timerQuotes.Interval = CInt(timerQuotes.Interval / 5)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UpdateUpcomingEvents()
        For i As Integer = 0 To Collection.Count - 1
            Collection.Item(i).UpdateEcal()
        Next
    End Sub

#Region "Private Members"

    Private Sub clsInstrData_InstrumentLoaded(ByVal errMessage As String) Handles Me.InstrumentLoaded

    End Sub

    ''' <summary>
    ''' The load result is discarded; completion only asks the quotes list view to refresh.
    ''' </summary>
    Private Sub workerLoadInstrument_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        If Not e.Argument Is Nothing Then
            LoadInstruments(e.Argument)
        Else
            LoadInstruments()
        End If
    End Sub

    Private Sub workerLoadInstrument_AsyncCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Globals.DeltaEvents.RaiseRefreshQuotesLCV()
    End Sub

#End Region
    ''' <summary>
    ''' CwTabIndxs is a bit mask of tabs 0 to 3, so mask 5 means tabs 0 and 2. For each tab, its
    ''' instruments are renumbered 0, 1, 2 in their current order, closing gaps such as 3, 7, 10;
    ''' instruments outside a tab get 9999 there.
    ''' </summary>
    Public Sub SynchronizeInstrTabPositions()
        Try
            Dim tabIndx As Integer
            For tabIndx = 0 To 3
                Dim indx As Integer = 0
                Dim instrColl As IEnumerable(Of clsInstr) = From inst In instrCollection Where Not (inst.CwTabIndxs And Math.Pow(2, tabIndx)) = 0 Order By inst.PositionInTab(tabIndx)
                For Each instr As clsInstr In instrColl
                    instr.PositionInTab(tabIndx) = indx
                    indx += 1
                Next
            Next

            For Each instr As clsInstr In instrCollection
                For tabIndx = 0 To 3
                    If (instr.CwTabIndxs And Math.Pow(2, tabIndx)) = 0 Then instr.PositionInTab(tabIndx) = 9999
                Next
            Next
            Globals.DeltaEvents.RaiseRefreshQuotesLCV()
        Catch ex As Exception
            Util1.WriteToErrorLog("InstrData.SynchronizeInstrTabPositions error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Ticks once per second once the constructor starts it.
    ''' </summary>
    Private ActivityTimer As New System.Windows.Forms.Timer With {.Interval = ECO_MODE_STEP}
    Private LastActivityInfo As LASTINPUTINFO
    Private UserAway As Boolean
    ''' <summary>
    ''' Milliseconds since the last keyboard or mouse input, refreshed on each activity tick while
    ''' eco mode is on.
    ''' </summary>
    Private inactiveSince As Double = 0
    Public ReadOnly Property IsUserAway() As Boolean
        Get
            Return UserAway
        End Get
    End Property
    Public ReadOnly Property QuotesInterval() As Double
        Get
            Return timerQuotes.Interval
        End Get
    End Property

    ''' <summary>
    ''' Eco mode: while the user is idle past the configured minutes, the quote interval drops to
    ''' 1000 ms for the first minute and then grows by 1000 ms per tick toward roughly one sixtieth
    ''' of the extra idle time, capped at 30000 ms. When input returns, or eco mode is off, the
    ''' default 500 ms is restored.
    ''' </summary>
    Private Sub ActivityTimer_Tick()
        Try
            If Not Globals.UserSettings Is Nothing AndAlso Globals.UserSettings.EcoModeOn Then
                ' cbSize must be set before each call or GetLastInputInfo fails and dwTime stays
                ' 0.
                LastActivityInfo.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(LastActivityInfo)
                LastActivityInfo.dwTime = 0
                GetLastInputInfo(LastActivityInfo)
                inactiveSince = Environment.TickCount - LastActivityInfo.dwTime

                Dim newTime As Double
                Dim inactivitySet As Double
                Dim delta As Double

                newTime = timerQuotes.Interval
                inactivitySet = Globals.UserSettings.EcoModeStartTime * 60 * 1000

                ' A start time of 0 marks the user as away straight away, with a fixed 2000 ms
                ' interval.
                If inactivitySet = 0 Then
                    newTime = 2 * 1000
                    UserAway = True
                    If Not timerQuotes.Interval = newTime Then
                        timerQuotes.Interval = CInt(newTime)
                    End If
                    Exit Sub
                End If

                If inactiveSince >= inactivitySet Then
                    UserAway = True
                    delta = inactiveSince - inactivitySet
                    ' Example with a 5-minute threshold (300000 ms): idle 330000 gives delta
                    ' 30000, and 30000/60 = 500 is below 1000, so 1000 ms. Idle 420000 gives 2000,
                    ' above a current 1000, so the interval becomes 2000.
                    If delta / 60 < 1000 Then
                        newTime = 1 * 1000
                    ElseIf delta / 60 > newTime Then
                        If (newTime + (1 * 1000)) <= 30000 Then
                            newTime += 1 * 1000
                        End If
                    End If
                Else
                    ' Returning input restores the default immediately and ends this tick.
                    If UserAway Then ' MOVE TO DEFAULT
                        timerQuotes.Interval = TIMER_QUOTE_DEFAULT_INT
                        UserAway = False
                        Exit Sub
                    End If
                End If

                If Not timerQuotes.Interval = newTime Then
                    timerQuotes.Interval = CInt(newTime)
                    Exit Sub
                End If
            Else
                If UserAway Then ' MOVE TO DEFAULT
                    timerQuotes.Interval = TIMER_QUOTE_DEFAULT_INT
                    UserAway = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("Error ActivityTimerTick " & ex.Message)
        End Try
    End Sub

End Class
