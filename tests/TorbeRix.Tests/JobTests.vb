Imports TorbeRix.NET
Imports Xunit

''' <summary>One test a job of the client, through its data classes against the test server.</summary>
Public Class JobTests
    Inherits ClientTest
    Private Const Pos31 = "*POS__(end)*1#EURUSD#2000#1.09#20#0#USD#0#0#0#31#0#0300#0#0#0*endp*"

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
        Srv.Replies("GInstr") = "*INSTR(end)*" & Instr("EURUSD", 1, "EUR/USD", "USD", 2) & "!" & Instr("GER30", 9, "GER30", "EUR", 3) & "!*endp*"
        Dim data As New clsInstrData
        Assert.Equal(DTError.NoError, data.LoadInstruments())
        Assert.Equal({"EUR/USD", "GER30"}, data.Collection.Select(Function(i) i.DispCode))
        Assert.Equal("EUR", data.getInstrByInstrID(9).strCurrency)
    End Sub

    <Fact> Public Sub QuotesApplyPricesAndExecutionSignals()
        Dim signalled As OrdStatus
        AddHandler Globals.oNewOrdsData.OrderStatusUpdated, Sub(id, status) If id = 900 Then signalled = status
        ' After "[" come the signals: "2" the base server time, "s" order 900 executed (2#12) at 1.1001.
        Srv.Replies("QCurr") = "*QUOTE(end)*0*EURUSD*b1.1*a1.1002[203.06.2024 11:00:00*s900#2#12#1.1001*endp*"
        Globals.oInstData = New clsInstrData
        Globals.oInstData.LoadInstruments()
        Dim eurusd = Globals.oInstData.GetInstrByFCode("EURUSD")
        Assert.True(Until(Function() eurusd.Ask = 1.1002 AndAlso signalled = OrdStatus.Executed))
        Assert.Equal(1.1, eurusd.Bid)
        Assert.Equal(New DateTime(2024, 6, 3, 11, 0, 0), Globals.oClnPrms.BaseServerDateTime)
    End Sub

    <Fact> Public Sub AccountsLoad()
        Srv.Replies("clnAcc") = "*ACC__(end)*USD#2500.5#Main#1#1#0100#0#0!EUR#300#Bonus#2#1#0101#0#0*endp*"
        Globals.oClnPrms.strAccTS = ""
        Dim data = Globals.oAccData
        data.UpdateAccounts()
        Assert.True(Until(Function() data.Collection.Count = 2))
        Assert.Equal(2500.5, data.Collection.First(Function(a) a.strCurrID = "USD").dblTotal)
        Assert.Equal("0101", Globals.oClnPrms.strAccTS)
    End Sub

    <Fact> Public Sub MarketOrderIsSentAndTracked()
        Srv.Replies("NewOrder") = "*NEWOR(end)*4711!0500!{ReqID}*endp*"
        Dim order = Globals.oNewOrdsData.CreateNewOrder(1, "EUR/USD", BuySell.Buy, 2, 1.1002, 0, OrdType.Market, OrdValidity.Day, True, 0, 0, False, Now, False, 0, False, False)
        Assert.True(Until(Function() Globals.oNewOrdsData.CollNewOrders.Contains(order)))
        Assert.Equal(4711.0, order.lngOrdID)
        Assert.Equal(OrdStatus.Requested, order.OrderStatus)
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("NewOrder.asp?Pr=0&Pr1=1.1002&Cnt=2&ICode=EUR/USD&Type=1&Valid=1&BS=1&"))
    End Sub

    <Fact> Public Sub OrdersLoadAndPendingOrderIsCancelled()
        Srv.Replies("clnOrd") = "*ORDRS(end)*" & Order55 & "!PAGES3*endp*"
        Srv.Replies("CancelOrder") = "*CNSLO(end)*55!0201!4*endp*"
        Globals.oOrdrData.UpdateOrders()
        Assert.True(Until(Function() Globals.oOrdrData.GetOrdItem(55) IsNot Nothing))
        Assert.Equal(1.09, Globals.oOrdrData.GetOrdItem(55).dblOrdPrice)
        Assert.Equal("3", Globals.oOrdrData.strPages)
        Dim request = Globals.oNewOrdsData.CancelOrder(55, "EUR/USD")
        Assert.True(Until(Function() request.OrderStatus = OrdStatus.Cancelled))
    End Sub

    <Fact> Public Sub PositionsLoadWithTheirLogicalPositions()
        Srv.Replies("clnPos") = Pos31
        Srv.Replies("ClnHpos") = "*HPOS_(end)*41#1#EURUSD#2000#1.09#0#0#0#0#0#USD#03.06.2024 10:00:00#0400#55#1*endp*"
        Globals.oPosData.UpdatePositions()
        Assert.True(Until(Function() Globals.oPosData.GetLogicalPosItemByID(41) IsNot Nothing))
        Assert.Equal(2000, Globals.oPosData.GetPosItemByID(31).dblPosCount)
        Assert.Equal("0400", Globals.oClnPrms.strHPosTS)
    End Sub

    <Fact> Public Sub LimitAndStopAreConfirmed()
        Srv.Replies("clnPos") = Pos31
        Srv.Replies("ReqLSP") = "*LSP__(end)*77!2!2!{ClnRID}*endp*"
        Quoted()
        Globals.oPosData = New clsPositionsData
        Assert.True(Until(Function() Globals.oPosData.GetPosItemByID(31) IsNot Nothing))
        Dim limit As LSP_REQ_STATUS
        AddHandler Globals.oPosData.GetPosItemByID(31).LSPStatusChangedEvent, Sub(l, s, t) limit = l
        Assert.Equal(DTError.NoError, Globals.oPosData.SendLSP(31, 1.2, 1.05, 0, 0, False, 0, 0, False))
        Assert.True(Until(Function() limit = 2))
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("ReqLSP.asp?PI=31&LP=1.2&SP=1.05&WP=3&TR=0&II=1&RT=C"))
    End Sub

    <Fact> Public Sub AccountOperationsLoad()
        Srv.Replies("ClnAccOper") = "*ACCOP(end)*12#03.06.2024 09:30:00#Deposit#0#500#USD#wire!13#03.06.2024 09:40:00#Fee#2.5#0#USD#*endp*"
        Dim data As New clsAccOperData
        Assert.True(Until(Function() data.Collection.Count = 2))
        Assert.Equal(500, data.GetAccOperItem("12").operCredit)
        Assert.Equal(New DateTime(2024, 6, 3, 9, 40, 0), data.GetAccOperItem("13").operValior)
    End Sub

    <Fact> Public Sub NewsLoadOnTheQuotesSignal()
        Srv.Replies("News") = "*NEWS_(end)*3#03.06.2024 09:00:00#Old!4#03.06.2024 10:00:00#New!*endp*"
        Globals.DeltaEvents.RaiseUpdateNewsCollection()
        Assert.True(Until(Function() Globals.oNewsData.Collection.Count = 2))
        Assert.Equal("New", Globals.oNewsData.Collection(0).Title)
    End Sub

    <Fact> Public Sub SignalsLoad()
        Srv.Replies("Signals") = "*SIGNL(end)*8#EUR/USD#1#1.2#1#60#note#0!*endp*"
        Globals.oSignalsData.UpdateSignals("", False)
        Assert.True(Until(Function() Globals.oSignalsData.Collection.Any(Function(s) s.sigID = 8)))
        Assert.Equal(1.2, Globals.oSignalsData.Collection.Single(Function(s) s.sigID = 8).sigPrice)
    End Sub

    <Fact> Public Sub WithdrawalAccountsAndRequestsLoad()
        Srv.Replies("Withdrawal.asp?W=1") = "*WLACC(end)*5#DE00123#EUR#BC#Bank#SWIFTX!*endp*"
        Srv.Replies("Withdrawal.asp?W=9") = "*WLREQ(end)*6#250#04.06.2024 00:00:00#1#5#0#n#o#EUR#B!*endp*"
        Dim data As New Withdrawal.clsWithdrawalData
        Assert.True(Until(Function() data.CollectionR.Count = 1))
        Assert.Equal("DE00123", data.CollectionA.Single().AccNum)
        Assert.Equal(250, data.CollectionR.Single().Amount)
    End Sub

    <Fact> Public Sub PositionHistoryAveragesTheOrders()
        Srv.Replies("PosHistory") = "*POSHI(end)*1000*56*B*1.1*03.06.2024 10:30:00*2000*0901!1000*55*B*1.09*03.06.2024 10:00:00*1000*0900!1!0!5!0!0*endp*"
        Dim history As New clsPosHistory(Globals.oInstData.getInstrBaseByInstrID(1))
        Assert.True(Until(Function() history.PosHistoryCollection.Count = 2 AndAlso Not history.IsLoadingData))
        Assert.Equal(2000, history.PosHistoryCollection(0).dblCurrPosCnt)
        Assert.Equal(1.095, Math.Round(history.PosHistoryCollection(0).dblCurrPosAvrPr, 5))
        Assert.Equal(5, history.RealizedPL)
    End Sub

    <Fact> Public Sub TradingStatisticsLoad()
        Srv.Replies("PosStat") = "*POSTA(end)*1#EURUSD#EUR/USD#120000#USD#35.5#0700#2#USD#1.5!}}*endp*"
        Dim stats As New clsPosStatData
        Dim loaded As Boolean
        AddHandler stats.DataLoaded, Sub() loaded = True
        stats.LoadData(PositionStatisticPeriod.Total)
        Assert.True(Until(Function() loaded))
        Assert.Equal(35.5, stats.GetPosStatByFCode("EURUSD").Gain)
        Assert.Equal(120000, stats.GetPosStatByFCode("EURUSD").Volume)
    End Sub

    <Fact> Public Sub ChatRequestOpensASessionWithMessages()
        Srv.Replies("Chat.asp?N=2") = "*CHATS(end)*1*endp*"
        Srv.Replies("Chat.asp?N=4") = "*CHATG(end)*9*#*Hello*#*03.06.2024 10:00:00!#!*endp*"
        Dim chat As New Chat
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
        Dim node = model.GetOrdItem(60).CondOrderProp
        Assert.Equal(1.2, node.Price1)
        Assert.Equal(BuySell.Sell, node.OrdBuySell)
        Assert.Equal(55, node.ParentID)
    End Sub

    <Fact> Public Sub TimedOrderIsSentAndTheTimedOrdersReload()
        Srv.Replies("GATNewOrder") = "*NEWGATOrd_*88!0600!{ReqID}*endp*"
        Srv.Replies("GATOrders") = "*ORDRS(end)*88" & Order55.Substring(2) & "*endp*"
        Dim order = Globals.oNewOrdsData.CreateNewOrder(1, "EUR/USD", BuySell.Buy, 2, 1.09, 0, OrdType.Limit, OrdValidity.GTC, False, 0, 0, True, #6/4/2024 12:00#, False, 0, False, False)
        Assert.True(Until(Function() Globals.oGATOrdersData.GetOrdItem(88) IsNot Nothing))
        Assert.Contains(order, Globals.oNewOrdsData.CollNewGATOrders)
        Assert.Contains(Srv.Asked, Function(q) q.StartsWith("GATNewOrder.asp?Pr=1.09&Pr1=0&Cnt=2&ICode=EUR/USD&Type=2&Valid=2&BS=1&"))
    End Sub

    <Fact> Public Sub EconomicCalendarLoadsOnTheFirstQuotes()
        Srv.Replies("getECal") = "*ECCAL(end)*1#5#04.06.2024 14:30:00#USD#US#NFP#United States#3!*endp*"
        Globals.oECalData = New clsECalData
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
        data.Load()
        Assert.True(Until(Function() loaded))
        Assert.Equal("Main", data.Schemes.Single().Name)
        Assert.True(data.hasPendingOrders)
    End Sub
End Class
