Imports TorbeRix.NET
Imports Xunit

''' <summary>
''' One test a job of the client, through its data classes or its window's code-behind, against the
''' test server.
''' </summary>
Public Class JobTests
    Inherits ClientTest
    ''' <summary>
    ''' A positions reply with one record that two tests serve for "clnPos": the tests read from it
    ''' position 31 on EURUSD with a count of 2000. ClosingAnFXPositionOrdersItsUnitsAsLots turns
    ''' that 2000 into an order of 2 lots.
    ''' </summary>
    Private Const Pos31 = "*POS__(end)*1#EURUSD#2000#1.09#20#0#USD#0#0#0#31#0#0300#0#0#0*endp*"

    ''' <summary>
    ''' Clearing oClnPrms first shows that Login builds the client parameters anew from the server's
    ''' reply rather than keeping ones left by an earlier test. The base time of 10:00 set here is
    ''' the one the quotes test later sees moved to 11:00.
    ''' </summary>
    <Fact> Public Sub LoginParsesTheClientAndOpensTheSession()
        Globals.oClnPrms = Nothing
        Assert.Equal(DTError.NoError, Globals.oLoginData.Login("demo", "pw", AccountType.Demo, "", LoginTypesEnum.DT))
        Assert.Equal("USD", Globals.oClnPrms.strClnCurrency)
        Assert.Equal(1000, Globals.oClnPrms.lngOneLot)
        Assert.Equal(New DateTime(2024, 6, 3, 10, 0, 0), Globals.oClnPrms.BaseServerDateTime)
        Assert.Equal(Srv.Url, Globals.strURLServer)
        Assert.NotNull(Globals.oPosData)
    End Sub

    <Fact> Public Sub InstrumentsLoad()
        ' The reply carries two instruments separated by "!" in one INSTR section. The Collection
        ' must keep that order by display code, and a lookup by ID 9 must reach the second
        ' record's currency.
        Srv.Replies("GInstr") = "*INSTR(end)*" & Instr("EURUSD", 1, "EUR/USD", "USD", 2) & "!" & Instr("GER30", 9, "GER30", "EUR", 3) & "!*endp*"
        Dim data As New clsInstrData
        Assert.Equal(DTError.NoError, data.LoadInstruments())
        Assert.Equal({"EUR/USD", "GER30"}, data.Collection.Select(Function(i) i.DispCode))
        Assert.Equal("EUR", data.getInstrByInstrID(9).strCurrency)
    End Sub

    <Fact> Public Sub QuotesApplyPricesAndExecutionSignals()
        Dim signalled As OrdStatus
        ' The handler filters on order 900, so status events for any other order can't overwrite
        ' the value the test waits for.
        AddHandler Globals.oNewOrdsData.OrderStatusUpdated, Sub(id, status) If id = 900 Then signalled = status
        ' After "[" come the signals: "2" the base server time, "s" order 900 executed (2#12) at 1.1001.
        Srv.Replies("QCurr") = "*QUOTE(end)*0*EURUSD*b1.1*a1.1002[203.06.2024 11:00:00*s900#2#12#1.1001*endp*"
        ' A new instrument holder is loaded after the QCurr reply is set, and the test then waits
        ' with Until, because the prices and the signals arrive after LoadInstruments returns.
        Globals.oInstData = New clsInstrData
        Globals.oInstData.LoadInstruments()
        Dim eurusd = Globals.oInstData.GetInstrByFCode("EURUSD")
        Assert.True(Until(Function() eurusd.Ask = 1.1002 AndAlso signalled = OrdStatus.Executed))
        Assert.Equal(1.1, eurusd.Bid)
        Assert.Equal(New DateTime(2024, 6, 3, 11, 0, 0), Globals.oClnPrms.BaseServerDateTime)
    End Sub

    <Fact> Public Sub MarketOrderIsSentTrackedAndRequotedWhenCancelled()
        Srv.Replies("NewOrder") = "*NEWOR(end)*4711!0500!{ReqID}*endp*"
        Srv.Replies("NewOrderRequote") = "*NEWRE(end)*4711!0501*endp*"
        ' A market buy of 2 at 1.1002 with day validity. The NewOrder reply carries order ID 4711,
        ' which the order must take once it shows up in CollNewOrders.
        Dim order = Globals.oNewOrdsData.CreateNewOrder(1, "EUR/USD", BuySell.Buy, 2, 1.1002, 0, OrdType.Market, OrdValidity.Day, True, 0, 0, False, Now, False, 0, False, False)
        Assert.True(Until(Function() Globals.oNewOrdsData.CollNewOrders.Contains(order)))
        Assert.Equal(4711.0, order.lngOrdID)
        Assert.Equal(OrdStatus.Requested, order.OrderStatus)
        ' The prefix fixes the query's parameter order. A market order sends its price as Pr1 with
        ' Pr=0, and the codes are Type=1 for Market, Valid=1 for Day and BS=1 for Buy. The GTC
        ' limit order in TimedOrderIsSentAndTheTimedOrdersReload sends Type=2 and Valid=2 instead.
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("NewOrder.asp?Pr=0&Pr1=1.1002&Cnt=2&ICode=EUR/USD&Type=1&Valid=1&BS=1&"))
        ' A cancel status that comes with a price makes that price, 1.1005 here, the order's new
        ' RequestedPrice, which is what a re-quote executes at.
        Globals.oNewOrdsData.UpdateOrderStatus(4711, OrdStatus.Cancelled, 1.1005)
        Assert.Equal(1.1005, order.RequestedPrice)
        order.ReOrder() ' the re-quote window's Execute button
        ' ReOrder must both ask NewOrderRequote.asp with the order's ID and put the same order
        ' object back to Requested in CollNewOrders.
        Assert.True(Until(Function() order.OrderStatus = OrdStatus.Requested AndAlso Globals.oNewOrdsData.CollNewOrders.Contains(order)))
        Assert.Contains("NewOrderRequote.asp?OI=4711", Srv.Asked)
    End Sub

    <Fact> Public Sub PositionsLoadWithTheirLogicalPositions()
        Srv.Replies("clnPos") = Pos31
        Srv.Replies("ClnHpos") = "*HPOS_(end)*41#1#EURUSD#2000#1.09#0#0#0#0#0#USD#03.06.2024 10:00:00#0400#55#1*endp*"
        ' UpdatePositions is expected to load both the open positions (clnPos) and the logical
        ' history positions (ClnHpos). The test waits until an item from each is found.
        Globals.oPosData.UpdatePositions()
        Assert.True(Until(Function() Globals.oPosData.GetLogicalPosItemByID(41) IsNot Nothing AndAlso Globals.oPosData.GetPosItemByID(31) IsNot Nothing))
        Assert.Equal(2000, Globals.oPosData.GetPosItemByID(31).dblPosCount)
        ' The history reply's time-stamp field "0400" must be kept in strHPosTS, so the next
        ' history request can ask only for newer records.
        Assert.Equal("0400", Globals.oClnPrms.strHPosTS)
    End Sub

    ' Position 31, loaded by a new positions holder once EUR/USD is quoted.
    Private Function QuotedPos31() As clsPosition
        ' The reply must be in place before the new holder is built, because nothing here calls a
        ' load on it. The item is returned only after Until has seen it, so callers never get
        ' Nothing.
        Srv.Replies("clnPos") = Pos31
        Quoted()
        Globals.oPosData = New clsPositionsData
        Assert.True(Until(Function() Globals.oPosData.GetPosItemByID(31) IsNot Nothing))
        Return Globals.oPosData.GetPosItemByID(31)
    End Function

    <Fact> Public Sub LimitAndStopAreConfirmed()
        Srv.Replies("ReqLSP") = "*LSP__(end)*77!2!2!{ClnRID}*endp*"
        Dim limit As LSP_REQ_STATUS
        ' The handler's first argument, the limit's request status, is stored and then awaited as
        ' 2. The position comes from QuotedPos31, so SendLSP on ID 31 reaches that same item.
        AddHandler QuotedPos31().LSPStatusChangedEvent, Sub(l, s, t) limit = l
        Assert.Equal(DTError.NoError, Globals.oPosData.SendLSP(31, 1.2, 1.05, 0, 0, False, 0, 0, False))
        Assert.True(Until(Function() limit = 2))
        ' Limit 1.2 and stop 1.05 are sent as LP and SP, with the position ID as PI.
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("ReqLSP.asp?PI=31&LP=1.2&SP=1.05&WP=3&TR=0&II=1&RT=C"))
    End Sub

    <Fact> Public Sub AccountOperationsLoad()
        Srv.Replies("ClnAccOper") = "*ACCOP(end)*12#03.06.2024 09:30:00#Deposit#0#500#USD#wire!13#03.06.2024 09:40:00#Fee#2.5#0#USD#*endp*"
        ' No load is called, so building clsAccOperData alone has to request the operations. The
        ' two records are split on "!", and items are looked up by their ID as a string.
        Dim data As New clsAccOperData
        Assert.True(Until(Function() data.Collection.Count = 2))
        Assert.Equal(500, data.GetAccOperItem("12").operCredit)
        Assert.Equal(New DateTime(2024, 6, 3, 9, 40, 0), data.GetAccOperItem("13").operValior)
    End Sub

    <Fact> Public Sub NewsLoadOnTheQuotesSignal()
        Srv.Replies("News") = "*NEWS_(end)*3#03.06.2024 09:00:00#Old!4#03.06.2024 10:00:00#New!*endp*"
        ' The signal comes with the first quotes of the instruments loaded here alone (F=1).
        Srv.Replies("QCurr.asp?F=1") = "*QUOTE(end)*0*EURUSD*b1.1*a1.1002[n1*endp*"
        ' News is never asked for here. The "n" signal in the first quotes is what starts the
        ' load, and the assertion then expects the later item, "New", first.
        Quoted()
        ' Sorted once both are in (ApplyNews runs on the worker's thread here: the shim's BeginInvoke runs at once).
        Assert.True(Until(Function() Globals.oNewsData.Collection.Count = 2 AndAlso Globals.oNewsData.Collection(0).Title = "New"))
    End Sub

    <Fact> Public Sub SignalsLoad()
        Srv.Replies("Signals") = "*SIGNL(end)*8#EUR/USD#1#1.2#1#60#note#0!*endp*"
        ' The signal record's ID 8 and price 1.2 come from the first two numeric fields of the
        ' reply.
        Globals.oSignalsData.UpdateSignals("", False)
        Assert.True(Until(Function() Globals.oSignalsData.Collection.Any(Function(s) s.sigID = 8)))
        Assert.Equal(1.2, Globals.oSignalsData.Collection.Single(Function(s) s.sigID = 8).sigPrice)
    End Sub

    <Fact> Public Sub WithdrawalAccountsAndRequestsLoad()
        Srv.Replies("Withdrawal.asp?W=1") = "*WLACC(end)*5#DE00123#EUR#BC#Bank#SWIFTX!*endp*"
        Srv.Replies("Withdrawal.asp?W=9") = "*WLREQ(end)*6#250#04.06.2024 00:00:00#1#5#0#n#o#EUR#B!*endp*"
        ' The constructor requests both the accounts (W=1) and the requests (W=9). The test waits
        ' only for the requests and then reads the accounts at once.
        Dim data As New Withdrawal.clsWithdrawalData
        Assert.True(Until(Function() data.CollectionR.Count = 1))
        Assert.Equal("DE00123", data.CollectionA.Single().AccNum)
        Assert.Equal(250, data.CollectionR.Single().Amount)
    End Sub

    <Fact> Public Sub PositionHistoryAveragesTheOrders()
        ' Two orders arrive newest first: 1000 at 1.1 and, earlier, 1000 at 1.09. After both, the
        ' running count is 2000 and the average price is (1000 × 1.09 + 1000 × 1.1) / 2000 =
        ' 1.095, which the newest row, item 0, must show.
        Srv.Replies("PosHistory") = "*POSHI(end)*1000*56*B*1.1*03.06.2024 10:30:00*2000*0901!1000*55*B*1.09*03.06.2024 10:00:00*1000*0900!1!0!5!0!0*endp*"
        Dim history As New clsPosHistory(Globals.oInstData.getInstrBaseByInstrID(1))
        Assert.True(Until(Function() history.PosHistoryCollection.Count = 2 AndAlso Not history.IsLoadingData))
        Assert.Equal(2000, history.PosHistoryCollection(0).dblCurrPosCnt)
        ' The average is rounded to 5 places because the sum of the two doubles isn't exact.
        Assert.Equal(1.095, Math.Round(history.PosHistoryCollection(0).dblCurrPosAvrPr, 5))
        Assert.Equal(5, history.RealizedPL)
    End Sub

    <Fact> Public Sub TradingStatisticsLoad()
        Srv.Replies("PosStat") = "*POSTA(end)*1#EURUSD#EUR/USD#120000#USD#35.5#0700#2#USD#1.5!}}*endp*"
        Dim stats As New clsPosStatData
        Dim loaded As Boolean
        AddHandler stats.DataLoaded, Sub() loaded = True
        ' LoadData reports completion only through DataLoaded, so the flag set by the handler is
        ' what the test waits on.
        stats.LoadData(PositionStatisticPeriod.Total)
        Assert.True(Until(Function() loaded))
        Assert.Equal(35.5, stats.GetPosStatByFCode("EURUSD").Gain)
        Assert.Equal(120000, stats.GetPosStatByFCode("EURUSD").Volume)
    End Sub

    <Fact> Public Sub ChatRequestOpensASessionWithMessages()
        Srv.Replies("Chat.asp?N=2") = "*CHATS(end)*1*endp*"
        Srv.Replies("Chat.asp?N=4") = "*CHATG(end)*9*#*Hello*#*03.06.2024 10:00:00!#!*endp*"
        Dim chat As New Chat
        ' A chat request for ID 5 sends N=2 with cID=5. The session reply "1" is then expected to
        ' lead to the N=4 messages request, whose one message makes the chat Active.
        chat.ChatRequestReceived("5")
        Assert.True(Until(Function() chat.Messages.Count = 1))
        Assert.Equal(ChatStatus.Active, chat.Status)
        Assert.Equal("Hello", chat.Messages(0).Message)
        Assert.Contains("Chat.asp?N=2&cID=5", Srv.Asked)
    End Sub

    <Fact> Public Sub ConditionalOrderTreeLoads()
        Srv.Replies("CondOrdrs") = "*LCOND(end)*!x#60#1.2#0#1#03.06.2024 10:00:00#03.06.2024 10:00:00#2#-1#55#1000#1#0#55#EUR/USD#1*endp*"
        Dim model As New clsConditionalOrdersModel
        Dim loaded As Boolean
        AddHandler model.OrdersLoaded, Sub() loaded = True
        model.LoadFromBaseOrder(55)
        Assert.True(Until(Function() loaded))
        ' Node 60 comes from the record's fields: price 1.2, buy/sell -1, which must map to Sell,
        ' and parent 55.
        Dim node = model.GetOrdItem(60).CondOrderProp
        Assert.Equal(1.2, node.Price1)
        Assert.Equal(BuySell.Sell, node.OrdBuySell)
        Assert.Equal(55, node.ParentID)
    End Sub

    <Fact> Public Sub TimedOrderIsSentAndTheTimedOrdersReload()
        Srv.Replies("GATNewOrder") = "*NEWGATOrd_*88!0600!{ReqID}*endp*"
        ' Substring(2) drops Order55's first two characters, so the same order record leads with
        ' ID 88, the ID the GATNewOrder reply gave.
        Srv.Replies("GATOrders") = "*ORDRS(end)*88" & Order55.Substring(2) & "*endp*"
        ' The True flag with a valid-until time makes this a timed order. It must go to
        ' GATNewOrder.asp and CollNewGATOrders, and not to the market order list.
        Dim order = Globals.oNewOrdsData.CreateNewOrder(1, "EUR/USD", BuySell.Buy, 2, 1.09, 0, OrdType.Limit, OrdValidity.GTC, False, 0, 0, True, #6/4/2024 12:00#, False, 0, False, False)
        Assert.True(Until(Function() Globals.oGATOrdersData.GetOrdItem(88) IsNot Nothing))
        Assert.Contains(order, Globals.oNewOrdsData.CollNewGATOrders)
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("GATNewOrder.asp?Pr=1.09&Pr1=0&Cnt=2&ICode=EUR/USD&Type=2&Valid=2&BS=1&"))
    End Sub

    <Fact> Public Sub EconomicCalendarLoadsOnTheFirstQuotes()
        Srv.Replies("getECal") = "*ECCAL(end)*1#5#04.06.2024 14:30:00#USD#US#NFP#United States#3!*endp*"
        Globals.oECalData = New clsECalData
        ' Raising the quotes event by hand on a new holder shows that the calendar is loaded on
        ' that event, with no explicit load call.
        Globals.DeltaEvents.RaiseQuotesReceivedEvent()
        Assert.True(Until(Function() Globals.oECalData.eCalCollection.Count = 1))
        Assert.Equal("NFP", Globals.oECalData.eCalCollection(0).IndName)
        Assert.Equal(New DateTime(2024, 6, 4, 14, 30, 0), Globals.oECalData.eCalCollection(0).newsDate)
    End Sub

    <Fact> Public Sub MasterAccountSchemesLoad()
        Srv.Replies("MasterAccClients") = "*MACLN(end)*0#3#Main#Y#split!*EMPTY*EMPTY*2*0*EMPTY*endp*"
        Dim data As New clsMasterAccountData
        Dim loaded As Boolean
        AddHandler data.Loaded, Sub() loaded = True
        ' Load reports completion through Loaded. The single scheme and the pending-orders flag
        ' are both read from the one reply.
        data.Load()
        Assert.True(Until(Function() loaded))
        Assert.Equal("Main", data.Schemes.Single().Name)
        Assert.True(data.hasPendingOrders)
    End Sub

    <Fact> Public Sub Level2BookLoadsAndItsOrderIsExecuted()
        Srv.Replies("Level2LP") = "*L2SUB(end)*1#All#ALL#1#1#100!2#Bank#BNK#1#1#50*x#5#6#0.0002*03.06.2024 10:00:00{3{I1#BB#C2#P1.0998#O10#MA#L2|I1#BS#C1#P1.1004#O11#MA#L2*endp*"
        Srv.Replies("Level2NewOrder") = "*L2NOR(end)*500!{ReqID}*endp*"
        Srv.Replies("Level2Orders") = "*L2CHK(end)*500*3*1.0998*1.0998*0700*endp*"
        ' As from a distant server: a reply that came before the book's constructor had added its
        ' dealer offers would race it (clsLevel2ViewModel.New).
        Srv.Delays("Level2LP") = 500
        ' Quoted supplies the dealer's bid of 1.1, which the book lists as a buy offer before its
        ' own 1.0998 row.
        Dim eurusd = Quoted()
        Globals.oLevel2Data.Subscribe(eurusd)
        Assert.True(Until(Function() Globals.oLevel2Data.GetLevel2ViewModel(1) IsNot Nothing))
        Dim book = Globals.oLevel2Data.GetLevel2ViewModel(1)
        Assert.Equal({1.1, 1.0998}, book.BuyOffers.Select(Function(o) o.Price))
        Assert.Equal("BNK", book.SellOffers.Single(Function(o) o.ID = 11).StpName)
        ' A buy limit of 1 at 1.0998 must be sent as P, C, I=1, T=2 and BS=1. The Level2Orders
        ' reply is then expected to turn its status to Executed.
        Dim order = Globals.oLevel2Data.CreateNewOrder(eurusd, OrdType.Limit, BuySell.Buy, 1, 1.0998, 0)
        Assert.True(Until(Function() order.Status = OrdStatus.Executed))
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("Level2NewOrder.asp?P=1.0998&C=1&I=1&T=2&BS=1&"))
    End Sub

    <Fact> Public Sub InstrumentIsAddedAndRemoved()
        Srv.Replies("GetRegSec") = "*TREE_(end)*3*Indices*endp*"
        Srv.Replies("GetRegSec.asp?A=0") = "*TREE_(end)*9*GER30*3*Germany 30*IDX*IDX*IDX*0005*GER30*1*dax*endp*"
        ' No catalogue cached by an earlier run: its rows would show before the update that resets them.
        IO.File.Delete(String.Format("{0}\Settings\Demo\DBInstruments.dat", Globals.UserApplicationDataFolderPath))
        Dim window = Open(Of frmAddInstruments)(0)
        Assert.True(Until(Function() window.getInstrByID("9") IsNot Nothing))
        Dim ger30 = window.getInstrByID("9")
        Srv.Replies("ARInstr") = "*ARIW_(end)*GER30#1*endp*"
        Srv.Replies("GInstr") = "*INSTR(end)*" & Instr("GER30", 9, "GER30", "USD", 3) & "!*endp*"
        ' The first ARInstr reply adds GER30, and the GInstr reply lets the instrument holder load
        ' it. The sent list "1!9" holds the instrument already loaded plus the new ID 9.
        Run(window, "AddRemoveSingleInstrument", ger30) ' the row's +/- button
        Assert.True(Until(Function() ger30.IsChecked AndAlso Globals.oInstData.GetInstrByFCode("GER30") IsNot Nothing))
        ' The "-1" reply removes ID 9, and the same row must then drop from the instrument holder
        ' and lose its check mark.
        Srv.Replies("ARInstr") = "*ARIW_(end)*9#-1*endp*"
        Run(window, "AddRemoveSingleInstrument", ger30)
        Assert.True(Until(Function() Globals.oInstData.GetInstrByFCode("GER30") Is Nothing))
        Assert.False(ger30.IsChecked)
        Assert.Contains("ARInstr.asp?flg=A&iCode=1!9&IndxT=", Srv.Asked)
    End Sub

    <Fact> Public Sub PasswordIsChanged()
        Srv.Replies("ChangePsw") = "*CHPSW(end)**NOERROR**endp*"
        Dim window As New frmChangePassword With {.oldPassword = "pw", .newPassword = "new", .newPassword1 = "new"}
        Run(window, "btnChangePsw_Click", Nothing, Nothing)
        ' After a successful change, the dialog result is Changed, and the new password counts as
        ' the valid old one for any next change.
        Assert.Equal(ChangePasswordDialogResult.Changed, window.ShowDialog_Extended())
        window.oldPassword = "new"
        Assert.True(window.isOldPassValid)
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("ChangePsw.asp?oP="))
    End Sub

    <Fact> Public Sub AutoFuturesRolloverIsSwitchedOn()
        Srv.Replies("AFR") = "*AFR__(end)*{ONF}*endp*"
        Dim window As New frmAutoFuturesRollover
        ' The "{ONF}" reply must set both the window's flag and the client parameter.
        Run(window, "btnActivate_Click", Nothing, Nothing)
        Assert.True(Until(Function() window.isAutoFuturesRollover))
        Assert.True(Globals.oClnPrms.clnAutoFuturesRollover)
    End Sub

    <Fact> Public Sub ResultChartRequestsItsCandles()
        Srv.Replies("DChartHR") = "03.06.2024 00:00:00,1,2,0.5,1.5,0" & vbCrLf & "04.06.2024 00:00:00,1.5,2,1,1.8,0"
        SkinManager.LoadDefaultChartsSkin() ' as the login does; the WPF skin before it fails here
        ' Only the request is checked: the chart must ask DChartHR.asp with CA=70 and TC=2. The
        ' candle rows served back are not asserted.
        Dim chart = Open(Of ChartWindow)()
        chart.SetHistoryResultChart()
        Assert.True(Until(Function() Srv.Asked.Contains("DChartHR.asp?CA=70&TC=2")))
    End Sub

    <Fact> Public Sub StartupPageGatesTheStart()
        Globals.Company.StartupPage = Srv.Url & "Startup.asp?"
        Dim window = Open(Of StartupForm)()
        ' Each reply is paired with the value KeepWalking must return: a leading "1" lets the
        ' start go on, and a leading "0" stops it.
        For Each reply In {("1**", True), ("0**", False)}
            Srv.Replies("Startup") = reply.Item1
            Assert.Equal(reply.Item2, Run(window, "KeepWalking"))
        Next
    End Sub

    <Fact> Public Sub ReLoginSendsTheChangedPassword()
        Srv.Replies("ChangePsw") = "*CHPSW(end)**NOERROR**endp*"
        Dim window As New frmChangePassword With {.oldPassword = "pw", .newPassword = "new", .newPassword1 = "new"}
        Run(window, "btnChangePsw_Click", Nothing, Nothing)
        ' The relogin must send the password just changed, "new", and not the one the login
        ' started with.
        Assert.Equal(DTError.NoError, Globals.oLoginData.ReLogin(True))
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("clnLogin.asp?U=demo&P=new&"))
    End Sub

    <Fact> Public Sub ForgottenPasswordIsAskedOfTheCompanyServer()
        Srv.Replies("ForgotPsw") = "{""success"":true,""errMessage"":""Sent""}"
        Dim window = Open(Of frmForgotPassword)(AccountType.Demo)
        Run(window, "btnSendPassClick")
        Assert.Contains("ForgotPsw.asp", Srv.Asked)
    End Sub

    <Fact> Public Sub Level2FeesAndProvidersLoadAtLogin()
        ' Nothing is requested here: the providers and fees must already have been filled during
        ' the login.
        Assert.Equal("BNK", Globals.oLevel2OrdersData.GetProviderItem(2).ShortName)
        ' Fees are kept in collL2Fees under a combined key, here "T5*Q10000", and must be cast to
        ' clsL2Fee to be read.
        Assert.Equal(0.5, CType(Globals.oLevel2OrdersData.collL2Fees("T5*Q10000"), Classes.clsL2Fee).dblL2FeeCoeff)
    End Sub

    <Fact> Public Sub Level2BookFollowsTheQuotes()
        Dim eurusd = Quoted()
        Dim book As New clsLevel2ViewModel(eurusd)
        ' As after an earlier window: the rows' class handler is a WPF delegate, which the shim can't make.
        GetType(frmLevel2).GetField("recordDoubleClickRegistered", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, True)
        Open(Of frmLevel2)(book)
        ' A new quote with bid 1.2 must reach the open window's book as a buy offer above 1.15,
        ' while the book's other rows stay below it.
        Srv.Replies("QCurr") = "*QUOTE(end)*0*EURUSD*b1.2*a1.2002[*endp*"
        Assert.True(Until(Function() book.BuyOffers.Any(Function(o) o.Price > 1.15))) ' the dealer's offer
    End Sub

    <Fact> Public Sub ClosingAnFXPositionOrdersItsUnitsAsLots()
        Srv.Replies("NewOrder") = "*NEWOR(end)*4712!0502!{ReqID}*endp*"
        ' Closing a buy position must send a market sell (BS=-1) with day validity, using the same
        ' type and validity codes as the market buy in
        ' MarketOrderIsSentTrackedAndRequotedWhenCancelled.
        Run(Open(Of frmClosePosition)(QuotedPos31(), False), "btnClose_Click", Nothing, Nothing)
        ' 2000 units are 2 lots of lngOneLot 1000, which clsNewOrd sends as they are (BASE_LOT 1000).
        Assert.True(Until(Function() Srv.Asked.Any(Function(q) q.StartsWith("NewOrder.asp?") AndAlso q.Contains("&Cnt=2&ICode=EUR/USD&Type=1&Valid=1&BS=-1&"))))
    End Sub
End Class
