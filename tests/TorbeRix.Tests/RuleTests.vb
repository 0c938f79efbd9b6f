Imports TorbeRix.NET
Imports Xunit

''' <summary>The rules, branches and error paths that the client's jobs rest on.</summary>
Public Class RuleTests
    Inherits ClientTest

    ''' <summary>
    ''' The loop runs the same checks under a comma-decimal culture and a point-decimal one. A space
    ''' as the group separator must be skipped, an empty string gives NaN, and output always uses a
    ''' point. Finally restores the thread's culture for later tests.
    ''' </summary>
    <Fact> Public Sub ServerNumbersAndDatesReadTheSameInAnyCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            For Each name In {"de-DE", "en-US"}
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
                Assert.Equal(1234.56, calc.Srv2LocDbl("1 234.56"))
                Assert.True(Double.IsNaN(calc.Srv2LocDbl("")))
                Assert.Equal(New DateTime(2024, 6, 3, 10, 5, 7), calc.Srv2LocDT("03.06.2024 10:05:07"))
                Assert.Equal("0.5", calc.Loc2SrvDbl(0.5))
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact> Public Sub InstrumentRepliesWithErrorsLoadNothing()
        Dim data As New clsInstrData
        ' Each reply is paired with the error LoadInstruments must return: "ERR:L" means a lost
        ' session, "ERROR" a system error, and an empty section means no instruments.
        For Each reply In {("*ERR:L*", DTError.SessionInterrupted), ("*ERROR*down", DTError.SystemError), ("", DTError.NoInstrumentsReturned)}
            Srv.Replies("GInstr") = "*INSTR(end)*" & reply.Item1 & "*endp*"
            Assert.Equal(reply.Item2, data.LoadInstruments())
        Next
        ' Checked after all three replies: no failed load may leave items behind.
        Assert.Empty(data.Collection)
    End Sub

    <Fact> Public Sub InstrumentCurrenciesMustConvertToTheClientCurrency()
        ' N225 is priced in JPY, and USD/JPY is the pair that converts it to USD.
        Dim n225 = Instr("N225", 7, "N225", "JPY", 3), usdjpy = Instr("USDJPY", 8, "USD/JPY", "JPY", 2)
        Dim loaded = Globals.oInstData
        Try
            Globals.oInstData = New clsInstrData
            Srv.Replies("GInstr") = "*INSTR(end)*" & n225 & "!*endp*"
            ' With a USD client and only N225 loaded, no pair converts JPY, so the load fails with
            ' NoCrossFormula.
            Assert.Equal(DTError.NoCrossFormula, Globals.oInstData.LoadInstruments())
            Srv.Replies("GInstr") = "*INSTR(end)*" & n225 & "!" & usdjpy & "!*endp*"
            Assert.Equal(DTError.NoError, Globals.oInstData.LoadInstruments())
            Globals.oClnPrms.strClnCurrency = "EUR"
            Globals.oInstData = New clsInstrData
            ' With the client in EUR, JPY needs both USD/JPY and EUR/USD, so the load fails again
            ' until EUR/USD is added below.
            Assert.Equal(DTError.NoCrossFormula, Globals.oInstData.LoadInstruments())
            Srv.Replies("GInstr") = "*INSTR(end)*" & n225 & "!" & usdjpy & "!" & Instr("EURUSD", 1, "EUR/USD", "USD", 2) & "!*endp*"
            Assert.Equal(DTError.NoError, Globals.oInstData.LoadInstruments())
        Finally
            ' The holder loaded at login is put back even if an assertion fails, so later tests
            ' keep the usual instruments.
            Globals.oInstData = loaded
        End Try
    End Sub

    <Fact> Public Sub MarketHoursOrTheMinuteTableDecideWhetherTheMarketIsOpen()
        ' EURUSD gets fixed hours from 08:00 to 16:30. GER30 has no hours and relies on the minute
        ' table with ID 5.
        Srv.Replies("GInstr") = "*INSTR(end)*" & Instr("EURUSD", 1, "EUR/USD", "USD", 2, "08:00:00", "16:30:00") & "!" & Instr("GER30", 9, "GER30", "USD", 3, ocmsID:=5, ocms:="#1440#04#") & "!*endp*"
        Dim data As New clsInstrData
        data.LoadInstruments()
        ' IsMrktOpen takes the time from BaseServerDateTime, so each check first sets that value.
        Dim openAt = Function(id As Integer, t As DateTime)
                         Globals.oClnPrms.BaseServerDateTime = t
                         Return data.getInstrByInstrID(id).IsMrktOpen()
                     End Function
        Assert.True(openAt(1, #6/4/2024 10:00#))
        Assert.False(openAt(1, #6/4/2024 16:31#))
        Assert.False(openAt(1, #6/4/2024 7:59#))
        ' Inside the hours by clock but on a weekend day, so EURUSD must be closed.
        Assert.False(openAt(1, #6/8/2024 10:01#))
        Assert.True(openAt(9, #6/3/2024 10:02#))
        ' The same minute table leaves GER30 open at one time and closed a day later at nearly the
        ' same time.
        Assert.False(openAt(9, #6/4/2024 10:03#))
    End Sub

    <Fact> Public Sub LostSessionLogsInAgain()
        Srv.Replies("QCurr") = "*QUOTE(end)**ERR:L**endp*"
        ' Logins are counted before the lost session, so only a new login can satisfy the next
        ' wait.
        Dim logins = Srv.Asked.Where(Function(q) q.StartsWith("clnLogin")).Count()
        Globals.oInstData = New clsInstrData
        Globals.oInstData.LoadInstruments()
        Assert.True(Until(Function() Srv.Asked.Where(Function(q) q.StartsWith("clnLogin")).Count() > logins))
        Srv.Replies("QCurr") = "*QUOTE(end)*0*EURUSD*b1.1*a1.1002[*endp*"
        ' Once the quotes succeed again, the connection must be alive with no login still in
        ' progress.
        Assert.True(Until(Function() Globals.oClnPrms.IsUserConnectionAlive AndAlso Not Globals.oLoginData.TryingToLogin))
    End Sub

    <Fact> Public Sub AccountsTakeOnlyRecordsNewerThanTheirTimeStamp()
        Dim data = Globals.oAccData
        ' The holder's own updates are stopped, so the test's calls are the ones that load. An
        ' empty strAccTS makes the first request ask for everything.
        data.StopWork()
        Globals.oClnPrms.strAccTS = ""
        data.UpdateAccounts()
        Assert.True(Until(Function() data.Collection.Count = 1))
        Srv.Replies("clnAcc") = "*ACC__(end)*USD#1#Main#1#1#0001#0#0!EUR#300#Bonus#2#1#0002#0#0*endp*"
        ' The USD row carries time stamp 0001, the same value the holder sends as TS. It is not
        ' taken, so USD keeps the 10000 from the first load, while the newer EUR row (0002) is
        ' added.
        data.UpdateAccounts()
        Assert.True(Until(Function() data.Collection.Count = 2))
        Assert.Equal(10000, data.Collection.First(Function(a) a.strCurrID = "USD").dblTotal)
        Assert.Contains("clnAcc.asp?TS=0001", Srv.Asked)
        Srv.Replies("clnAcc") = "*ACC__(end)*EUR#0#Bonus#2#1#0003#0#0*endp*"
        ' A newer EUR row with a zero total must remove that account, leaving only USD.
        data.UpdateAccounts()
        Assert.True(Until(Function() data.Collection.Count = 1))
    End Sub

    <Fact> Public Sub PendingOrderIsCancelledAndLeavesTheListWhenTheServerDeletesIt()
        Srv.Replies("clnOrd") = "*ORDRS(end)*" & Order55 & "!PAGES3*endp*"
        Srv.Replies("CancelOrder") = "*CNSLO(end)*55!0201!4*endp*"
        Globals.oOrdrData.UpdateOrders()
        Assert.True(Until(Function() Globals.oOrdrData.GetOrdItem(55) IsNot Nothing))
        Assert.Equal(1.09, Globals.oOrdrData.GetOrdItem(55).dblOrdPrice)
        ' The reply's trailing "PAGES3" must leave only the page count, as "3".
        Assert.Equal("3", Globals.oOrdrData.strPages)
        Dim request = Globals.oNewOrdsData.CancelOrder(55, "EUR/USD")
        Assert.True(Until(Function() request.OrderStatus = OrdStatus.Cancelled))
        ' The reload changes one status field and carries the time stamp 0201 that the cancel
        ' reply gave. That must take order 55 out of the list.
        Srv.Replies("clnOrd") = "*ORDRS(end)*" & Order55.Replace("#2#0#N#", "#2#3#N#").Replace("#0200#", "#0201#") & "*endp*"
        Globals.oOrdrData.UpdateOrders()
        Assert.True(Until(Function() Globals.oOrdrData.GetOrdItem(55) Is Nothing))
    End Sub

    <Fact> Public Sub SignalRepliesWithErrorsReachTheUser()
        Dim message As String = Nothing
        AddHandler Globals.oSignalsData.SignalsLoaded, Sub(m) message = m
        ' "ERRORVA" must map to the view-permission message. The bare "ERROR" in the next reply
        ' must fall back to the unexpected-error message.
        Srv.Replies("Signals") = "*SIGNL(end)**ERRORVA**endp*"
        Globals.oSignalsData.UpdateSignals("", False)
        Assert.True(Until(Function() message = Globals.GetErrorDescr(DTError.ViewAccountPermissions)))
        Srv.Replies("Signals") = "*SIGNL(end)**ERROR*x*endp*"
        Globals.oSignalsData.UpdateSignals("", False)
        Assert.True(Until(Function() message = Globals.GetErrorDescr(DTError.UnexpectedError)))
    End Sub

    <Fact> Public Sub LayoutsOpenedFromAFileAreNotSavedAtLogout()
        Dim opened = String.Format("{0}\Opened.dat", Globals.UserSettingsPath), saved = String.Format("{0}\UserLayouts.dat", Globals.UserSettingsPath)
        Call New clsLayoutsHolder().SaveLayouts(opened)
        ' A new events object is set before the layouts are loaded. The logout raised below
        ' therefore reaches only the holder loaded from the file, and no handler attached to the
        ' old object.
        Globals.DeltaEvents = New EventsClass
        clsLayoutsHolder.LoadLayouts(opened).DontSaveOnLogout = True ' as the layout editor opens a file
        ' The saved file is deleted first, so its absence afterwards can only mean nothing was
        ' written at logout.
        IO.File.Delete(saved)
        Globals.DeltaEvents.RaiseLogOutEvent()
        Assert.False(IO.File.Exists(saved))
    End Sub

    <Fact> Public Sub AReversingConditionalOrderCountsItsParentsPLOnce()
        ' 10 bought at 100, 5 more at 106 (15 at 102, P/L 60), then 20 sold at 110: 15 x 8 = 120 in all.
        Dim row = Function(id$, price$, bs$, parent$, count$) String.Join("#", {"x", id, price, "0", "1", "03.06.2024 10:00:00", "03.06.2024 10:00:00", "2", bs, parent, count, "1", "0", "55", "EUR/USD", "1"})
        ' Each row gets an ID, price, buy/sell, parent and count. Order 55 is the root (parent 0),
        ' 60 adds to it, and 61 is the sell that reverses under 60.
        Srv.Replies("CondOrdrs") = "*LCOND(end)*!" & row("55", "100", "1", "0", "10") & "!" & row("60", "106", "1", "55", "5") & "!" & row("61", "110", "-1", "60", "20") & "*endp*"
        Dim model As New clsConditionalOrdersModel
        Dim loaded As Boolean
        AddHandler model.OrdersLoaded, Sub() loaded = True
        model.LoadFromBaseOrder(55)
        Assert.True(Until(Function() loaded))
        Assert.Equal(120, model.GetOrdItem(61).CondOrderProp.TotalPL)
    End Sub

    <Fact> Public Sub ATreeReloadThatFailsLeavesTheTreeAsItWas()
        Srv.Replies("CondOrdrs") = "*LCOND(end)*!x#55#1.1#0#1#03.06.2024 10:00:00#03.06.2024 10:00:00#2#1#0#10#1#0#55#EUR/USD#1!x#60#1.2#0#1#03.06.2024 10:00:00#03.06.2024 10:00:00#2#-1#55#10#1#0#55#EUR/USD#1*endp*"
        Dim model As New clsConditionalOrdersModel
        Dim loads As Integer, completed As Boolean
        AddHandler model.OrdersLoaded, Sub() loads += 1
        ' IsAllSaved changing is taken as the sign that a load has finished, because a failed load
        ' raises no OrdersLoaded.
        AddHandler model.PropertyChanged, Sub(s, e) completed = completed Or e.PropertyName = "IsAllSaved"
        model.LoadFromBaseOrder(55)
        Assert.True(Until(Function() loads = 1))
        Srv.Replies("CondOrdrs") = "*LCOND(end)*ERR:L*endp*"
        completed = False
        model.LoadFromBaseOrder(55)
        Assert.True(Until(Function() completed))
        ' Still one OrdersLoaded after the failed reload, and order 55 still has its single
        ' sub-order, 60.
        Assert.Equal(1, loads)
        Assert.Single(model.GetOrdItem(55).SubOrders)
    End Sub

    <Fact> Public Sub AClosedConditionalOrdersWindowNoLongerFollowsThePositions()
        Dim model As New clsConditionalOrdersModel
        Dim changes As Integer
        AddHandler model.PropertyChanged, Sub(s, e) changes += 1
        ' After Destroy, a positions change must not raise any PropertyChanged.
        model.Destroy()
        Globals.DeltaEvents.RaisePositionsChanged()
        Assert.Equal(0, changes)
    End Sub

    <Fact> Public Sub PeriodStatisticsRescaleTheOpenPriceOnlyByAWholeFactor()
        ' Bought 1000 at 1.5003 on a day that opened at 1.4998 (bid): 0.5 gained.
        Srv.Replies("PosStat") = "*POSTA(end)*1#EURUSD#EUR/USD#2#USD#0##1500.3#1.5003#0#1000#1.5003#0700!}}*endp*"
        ' The gain is 1000 × (1.5003 − 1.4998) = 0.5. The open price comes from the bid in this
        ' reply, and it is rounded to 6 places because the double subtraction isn't exact.
        Srv.Replies("getOpenPrices") = "*OPENP(end)*1*EURUSD*1.4998*1.5*4!*endp*"
        Dim stats As New clsPosStatData
        Dim loaded As Boolean
        AddHandler stats.DataLoaded, Sub() loaded = True
        stats.LoadData(PositionStatisticPeriod.Day)
        Assert.True(Until(Function() loaded))
        Assert.Equal(0.5, Math.Round(stats.GetPosStatByFCode("EURUSD").Gain, 6))
    End Sub

    <Fact> Public Sub AnEmptySchemesSectionRemovesTheLastScheme()
        Dim data As New clsMasterAccountData
        data.Parse("*MACLN(end)*0#3#Main#Y#split!*EMPTY*EMPTY*0*0*EMPTY*endp*")
        Assert.Single(data.Schemes)
        ' Every section "EMPTY" must clear the one scheme left by the first parse, not keep it.
        data.Parse("*MACLN(end)*EMPTY*EMPTY*EMPTY*0*0*EMPTY*endp*")
        Assert.Empty(data.Schemes)
    End Sub

    <Fact> Public Sub SchemeNamesReachTheServerAsTyped()
        Call New clsMasterAccountData().NewEditScheme(New clsMAScheme With {.SchemeID = 3, .Name = "R&D 2", .Description = "50% = half"})
        ' The name and description must be URL-encoded: "&" becomes %26, a space %20, "%" %25 and
        ' "=" %3D.
        Assert.True(Until(Function() Srv.Asked.Any(Function(q) q.Contains("?WTD=6&SID=3&N=R%26D%202&IA=N&D=50%25%20%3D%20half&"))))
    End Sub

    <Fact> Public Sub UnitsByBalanceNeedAMemberWithABalance()
        Dim data As New clsMasterAccountData
        data.Parse("*MACLN(end)*0#3#Main#Y#!*EMPTY*x#3#11#21#E1#Anna#1#1#1#USD#Y!*0*0*EMPTY*endp*")
        ' The scheme's one member doesn't provide the balance needed, so units by balance can't be
        ' used and the call returns False.
        Assert.False(data.CalcUnitsByDefault(data.Schemes.Single()))
    End Sub

    <Fact> Public Sub ASplitOrderShowsEachMembersShareOfThisOrderOnly()
        Dim members = Function(annasUnits$) "*EMPTY*x#3#11#21#E1#Anna#" & annasUnits & "#1#1#USD#Y!x#3#12#22#E2#Bo#1#2#1#USD#Y!*0*0*EMPTY*endp*"
        Globals.oMasterAccount = New clsMasterAccountData
        Globals.oMasterAccount.Parse("*MACLN(end)*0#3#Main#Y#!" & members("1"))
        Dim scheme = Globals.oMasterAccount.Schemes.Single()
        ' The scheme object is kept from the first parse. Its count and units are set by hand to
        ' the sums for two members with 1 unit each.
        scheme.AccountsCount = 2 ' as the master account's view counts and sums them
        scheme.TotalUnits = 2
        Dim eurusd = Globals.oInstData.GetInstrByFCode("EURUSD")
        Globals.oMasterAccount.CalcSlavesOrderQty(2, eurusd)
        ' Anna's units go up to 2 before the view sums them again: her 2 units take the whole order.
        Globals.oMasterAccount.Parse("*MACLN(end)*0#3#Main#Y#!" & members("2"))
        Globals.oMasterAccount.CalcSlavesOrderQty(2, eurusd)
        ' The order is 2 lots of 1000 units. With Anna at 2 units against a stale total of 2, her
        ' share is the whole 2000 and Bo's is 0, rather than a share carried over from the earlier
        ' call.
        Assert.Equal({2000.0, 0.0}, scheme.ClientAccountsSortedByPriority_Collection.Select(Function(c) c.OrderQtyToDistrib))
    End Sub

    <Fact> Public Sub AdsLoadFromAPlainJsonArray()
        Srv.Replies("Advertise") = "[{""title"":""Gold"",""tagtitle"":""New"",""descr"":""d"",""cls"":""c"",""urlnet"":""u"",""addtype"":""1""}]"
        Globals.Company.AdvertiseASP = Srv.Url & "Advertise.asp?c=1"
        Try
            Dim panel = Open(Of AdvertisePanel)()
            Assert.True(Until(Function() panel.AdvertiseCollection.Count = 1))
        Finally
            ' The advert address is cleared even on failure, so later tests don't ask for adverts.
            Globals.Company.AdvertiseASP = ""
        End Try
    End Sub

    <Fact> Public Sub MarketHoursWithTheirWeekdaysLeaveTheCompanysTimeShift()
        Globals.oInstData.GetInstrByFCode("EURUSD").GetMarketOpenCloseExt()
        Assert.Equal(0, Globals.Company.TimeShift)
    End Sub

    <Fact> Public Sub AValidIbanPassesWhateverItsLastRemainder()
        Dim data As New Withdrawal.clsWithdrawalData
        ' In the mod-97 check, the check digits end up as the number's last digits. Raising them
        ' from 31 to 32 adds 1, moving the remainder from the required 1 to 2.
        Assert.True(data.ValidIBAN("DE31084218594685850177"))
        Assert.False(data.ValidIBAN("DE32084218594685850177"))
    End Sub

    <Fact> Public Sub ClientsWithoutAnExternalNumberAreFoundByName()
        Dim client As New clsMAClientToAdd With {.Name = "Anna Berg", .ExtNumber = ""}
        ' With no external number, the search falls to the name: "berg" must match "Berg"
        ' regardless of case, and "7" must match nothing.
        Assert.True(client.SearchedClientContains("berg"))
        Assert.False(client.SearchedClientContains("7"))
    End Sub
End Class
