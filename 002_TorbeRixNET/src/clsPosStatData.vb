' Loads position statistics from the server on a background worker and turns them into bindable
' collections for display. LoadData picks a period and starts the worker. worker_DoWork fetches
' and parses one of two things: the total data, requested incrementally by timestamp, or a period
' snapshot. A period snapshot is followed by the open prices of its instruments and by a pass that
' recomputes gains from orders and open positions. WorkerRunWorkerCompleted then computes totals,
' rebuilds the grouped view and the per-kind profit, loss and order shares, raises change
' notifications and DataLoaded. Per-period caches of open prices and loaded instrument IDs last
' across loads and are dropped when the date changes.
Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' Raises PropertyChanged for its scalar totals and loading flag. The collections are
''' ObservableCollectionEx instances that the load steps clear and refill in place, so bindings keep
''' the same instances across loads.
''' </summary>
Public Class clsPosStatData
    Implements INotifyPropertyChanged

  ''' <summary>
  ''' Shared, so every instance writes the same totals. CalcTotalVolumeAndGain resets and refills
  ''' them after each load.
  ''' </summary>
  Public Shared TotalVolume As Double
  Public Shared TotalGain As Double
  Public AllTime As Boolean
  Public Event DataLoaded As EventsClass.EmptyEventArgsEventHandler

  ''' <summary>
  ''' Shared scale for percentages. It holds the larger of the biggest absolute GainPercent and the
  ''' absolute sum of all GainPercents, and stays at 0.01 when that can't be computed.
  ''' </summary>
  Public Shared MaxPercentValue As Double = 0.01
  Private worker As New System.ComponentModel.BackgroundWorker
  ''' <summary>
  ''' Highest timestamp text Parser has seen. Total loads send it as the TS query value so that only
  ''' newer records are requested. LoadData clears it before each period load.
  ''' </summary>
  Private strPosStatTS As String = ""

  ''' <summary>
  ''' True during a period load. It selects Parser2 over Parser, skips the TS suffix, enables the
  ''' open-price step, and switches CurrentProfitLoss and CurrentPositionsValue to their period
  ''' branches. It is reset when the worker completes.
  ''' </summary>
  Private isReload2 As Boolean
  ''' <summary>
  ''' Period of the last started load. It also selects which open-price collection
  ''' GetInstrFromOpenPrices reads and ParseOpenPrices fills.
  ''' </summary>
  Private what2Load As PositionStatisticPeriod

  ''' <summary>
  ''' Comma-separated instrument IDs whose open prices still have to be fetched in the current load.
  ''' It is emptied after every load.
  ''' </summary>
  Private instrumentsList As String = "" ' List need to being fully reloaded
  ' List (not nessesary latest version) of instruments which data has been loaded
  Private instrumentsListLoaded As String = ""
  ''' <summary>
  ''' Date of the last load. When the day changes, worker_DoWork drops every instrument list and
  ''' open-price cache.
  ''' </summary>
  Private lastDateLoaded As Date
  ''' <summary>
  ''' Per-period snapshots of instrumentsListLoaded. LoadData swaps them in and out so each period
  ''' remembers which IDs already have cached open prices.
  ''' </summary>
  Private instrumentsListDaily As String = ""
  Private instrumentsListWeekly As String = ""
  Private instrumentsListMonthly As String = ""
  ''' <summary>
  ''' Raw order section of the last Parser2 response. It is held until open prices are loaded,
  ''' because CalcOrders needs them.
  ''' </summary>
  Private delayResultOrders As String = ""

  Dim _isLoadingData As Boolean
  Private _totalProfitPercent As Double
  Private _totalLossPercent As Double
  Private _TotalBestExecution As Double
  ''' <summary>
  ''' Open-price caches per period, filled by ParseOpenPrices and kept across loads on the same day.
  ''' </summary>
  Public OpenPricesCollectionDaily As New ObjectModel.Collection(Of OpenPrice)
  Public OpenPricesCollectionWeekly As New ObjectModel.Collection(Of OpenPrice)
  Public OpenPricesCollectionMonthly As New ObjectModel.Collection(Of OpenPrice)

  Private _PositionsStats As New ObservableCollectionEx(Of clsPosStat)
  Private _PositionsStatsViewCollection As New ObservableCollectionEx(Of clsPosStat)
  ''' <summary>
  ''' Maps an InstrumentKind's numeric value to a slot in the five-entry kind collections below,
  ''' which are ordered Shares, Majors, Indices, Metals, Futures. Values 1 and 4 both map to the
  ''' second slot. Value 0 maps to -1, which makes the indexer throw inside the callers' Try blocks.
  ''' </summary>
  Private kindToIndex() As Integer = {-1, 0, 1, 2, 1, 3, 4}
  ''' <summary>
  ''' The three kind collections are created once with one entry per slot. Loads change only the
  ''' values of their items, never the items themselves.
  ''' </summary>
  Private _InstrKindOrdersCountStats As New ObservableCollectionEx(Of clsInstrKindStat) From {
    New clsInstrKindStat With {.Kind = InstrumentKind.Shares},
    New clsInstrKindStat With {.Kind = InstrumentKind.Majors},
    New clsInstrKindStat With {.Kind = InstrumentKind.Indices},
    New clsInstrKindStat With {.Kind = InstrumentKind.Metals},
    New clsInstrKindStat With {.Kind = InstrumentKind.Futures}}
  Private _InstrKindProfitStats As New ObservableCollectionEx(Of clsInstrKindStat) From {
  New clsInstrKindStat With {.Kind = InstrumentKind.Shares},
  New clsInstrKindStat With {.Kind = InstrumentKind.Majors},
  New clsInstrKindStat With {.Kind = InstrumentKind.Indices},
  New clsInstrKindStat With {.Kind = InstrumentKind.Metals},
  New clsInstrKindStat With {.Kind = InstrumentKind.Futures}}
  Private _InstrKindLossStats As New ObservableCollectionEx(Of clsInstrKindStat) From {
  New clsInstrKindStat With {.Kind = InstrumentKind.Shares},
  New clsInstrKindStat With {.Kind = InstrumentKind.Majors},
  New clsInstrKindStat With {.Kind = InstrumentKind.Indices},
  New clsInstrKindStat With {.Kind = InstrumentKind.Metals},
  New clsInstrKindStat With {.Kind = InstrumentKind.Futures}}
  ''' <summary>
  ''' Wires the worker's handlers once; every load reuses the same BackgroundWorker.
  ''' </summary>
  Public Sub New()

    AddHandler worker.DoWork, AddressOf worker_DoWork
    AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
  End Sub

#Region "Load"

  ''' <summary>
  ''' Runs on the worker thread. e.Argument is the full request URL built by LoadData.
  ''' </summary>
  Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
    Dim WhatToLoad As String = e.Argument
    Dim dtErr As DTError
    Dim myReader As StreamReader
    Dim myHttpWebRequest As System.Net.HttpWebRequest
    Dim myHttpWebResponse As System.Net.HttpWebResponse
    Dim SR As String
    Try
      IsLoadingData = True

      ' Once per calendar day all cached ID lists and open prices are discarded, so the next
      ' period load fetches every open price again.
      If lastDateLoaded <> Today Then
        instrumentsList = ""
        instrumentsListLoaded = ""
        instrumentsListDaily = ""
        instrumentsListWeekly = ""
        instrumentsListMonthly = ""
        lastDateLoaded = Today
        OpenPricesCollectionDaily.Clear()
        OpenPricesCollectionWeekly.Clear()
        OpenPricesCollectionMonthly.Clear()
      End If

      ' Total loads append the last seen timestamp so the server can return only newer data.
      ' Period URLs already carry their own query string.
      If isReload2 Then
        myHttpWebRequest = DirectCast(HttpWebRequest.Create(WhatToLoad), HttpWebRequest)
      Else
        myHttpWebRequest = DirectCast(HttpWebRequest.Create(WhatToLoad + "?TS=" + strPosStatTS), HttpWebRequest)
      End If
      ' Uses the application's shared cookie container so the request carries the current session.
      myHttpWebRequest.CookieContainer = Globals.CookieContainer
      myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)
      Using myHttpWebResponse
        myReader = New StreamReader(myHttpWebResponse.GetResponseStream())
        Using myReader
          SR = myReader.ReadToEnd()
        End Using
      End Using


      If isReload2 Then
        dtErr = Parser2(SR)
      Else
        dtErr = Parser(SR)
      End If

      ' Period loads need a second request for the open prices of the IDs that Parser2 found
      ' uncached. When every ID is already cached the request is skipped and the cached prices are
      ' used.
      If dtErr = DTError.NoError And isReload2 Then
        If instrumentsList <> "" Then
          ' IC carries the comma-separated IDs and IT the interval from ConvertIntervals, e.g.
          ' IC=12,15&IT=7 for a weekly load.
          myHttpWebRequest = DirectCast(HttpWebRequest.Create(Globals.strURLServer + "getOpenPrices.asp?IC=" + instrumentsList + "&IT=" + ConvertIntervals(what2Load)), HttpWebRequest)
          myHttpWebRequest.CookieContainer = Globals.CookieContainer
          myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)
          Using myHttpWebResponse
            myReader = New StreamReader(myHttpWebResponse.GetResponseStream())
            Using myReader
              SR = myReader.ReadToEnd()
            End Using
          End Using
          dtErr = ParseOpenPrices(SR)
        Else
          dtErr = DTError.NoError
        End If
        ' Gains are recomputed only once open prices are in place, since CalcOrders and
        ' ParseAgainTheRest both look them up.
        If dtErr = DTError.NoError Then
          dtErr = ParseAgainTheRest()
          delayResultOrders = ""
        End If
      End If

    Catch ex As Exception
      ' Any failure, network errors included, is only logged. RunWorkerCompleted still fires and
      ' recomputes from whatever state the parsers left behind.
      WriteToErrorLog("clsPosStat worker_DoWork error: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Runs after DoWork ends, on the starting thread when that thread has a synchronization context.
  ''' Totals come first, so MaxPercentValue and the refreshed percents exist before the view is
  ''' regrouped. Both property notifications are raised while isReload2 still holds the period flag,
  ''' so handlers read the values for the load that just finished.
  ''' </summary>
  Private Sub WorkerRunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
    CalcTotalVolumeAndGain()
    ReloadViewCollection()
    OnPropertyChanged("CurrentProfitLoss")
    OnPropertyChanged("CurrentPositionsValue")
    IsLoadingData = False
    isReload2 = False
    instrumentsList = ""
    RaiseEvent DataLoaded()
  End Sub

  ''' <summary>
  ''' Parses a total-load response: sections are split by '}', records by '!' and fields by '#'.
  ''' Section 0 fields are: 0 ID, 1 feed code, 2 display code, 3 volume (also used as BestExec), 4
  ''' fee currency, 5 gain, 6 timestamp, 7 kind, 8 instrument currency, 9 fee. Each record updates
  ''' the stat with the same feed code or adds a new one, so incremental loads merge into the
  ''' existing list. Only an empty or unframed response returns BadData; exceptions are logged and
  ''' NoError is returned.
  ''' </summary>
  Private Function Parser(ByVal aspResult As String) As DTError
    Dim plError As DTError
    Dim arrResult() As String
    Dim arrCurrency() As String

    Dim strTemp1, strTemp2, strTemp3 As String
    Dim Args() As String
    Dim bRec As Boolean

    Try
      AllTime = True
      If Not String.IsNullOrEmpty(aspResult) Then 'Check for non empty result
        strTemp1 = Left(aspResult, 12)
        strTemp2 = Right(aspResult, 6)

        ' The first 12 and last 6 characters must be exactly these markers.
        If strTemp1 <> "*POSTA(end)*" Or strTemp2 <> "*endp*" Then
          Return DTError.BadData
        End If

        'strings check
        aspResult = Mid(aspResult, 13, aspResult.Length - 18)

        ' Mid keeps the text between the markers: it starts at character 13 and takes the length
        ' minus 18. A 30-character response therefore leaves its 12 body characters.
        If Not String.IsNullOrEmpty(aspResult) Then
          arrResult = aspResult.Split("}"c)
          If Not String.IsNullOrEmpty(arrResult(0)) Then
            arrCurrency = arrResult(0).Split("!"c)

            For Each strTemp3 In arrCurrency
              If Not String.IsNullOrEmpty(strTemp3) Then
                Args = strTemp3.Split("#"c)
                bRec = False

                Dim instOrderPosStat As clsPosStat = GetPosStatByFCode(Args(1))

                If instOrderPosStat Is Nothing Then
                  instOrderPosStat = New clsPosStat()
                  bRec = True
                End If
                instOrderPosStat.InstrID = Args(0)
                instOrderPosStat.InstrFeedCode = Args(1)
                instOrderPosStat.InstrDispCode = Args(2)

                instOrderPosStat.Volume = calc.Srv2LocDbl(Args(3))
                instOrderPosStat.BestExec = Math.Round(calc.Srv2LocDbl(Args(3)), 2)
                instOrderPosStat.BestExecGrid = String.Format("{0:###,##0.00} {1}", instOrderPosStat.BestExec, Globals.oClnPrms.strClnCurrency)

                instOrderPosStat.FeeCurrID = Args(4)

                instOrderPosStat.TimeStamp = Args(6)

                instOrderPosStat.InstrKind = Args(7)
                ' Crosses are stored as Majors, so they share that kind's statistics.
                If instOrderPosStat.InstrKind = InstrumentKind.Crosses Then
                  instOrderPosStat.InstrKind = InstrumentKind.Majors
                End If
                instOrderPosStat.InstrCurrID = Args(8)
                instOrderPosStat.Fee = calc.Srv2LocDbl(Args(9))

                ' Plain string comparison keeps the greatest timestamp text, which becomes the TS
                ' of the next total load.
                If strPosStatTS < instOrderPosStat.TimeStamp Then
                  strPosStatTS = instOrderPosStat.TimeStamp
                End If

                instOrderPosStat.Gain = calc.Srv2LocDbl(Args(5))
                If bRec Then
                  PositionsStats.Add(instOrderPosStat)
                End If

              End If

            Next

          End If


          ' Counts restart on every load from a tiny non-zero seed rather than zero. The seed is
          ' not added to totalcount, so it barely shifts the percentages.
          For Each instrKindOrdersStats As clsInstrKindStat In InstrKindOrdersCountStats
            instrKindOrdersStats.OrdersPercent = 0.000000001
            instrKindOrdersStats.OrdersCount = 0.000000001
          Next

          ' Section 1 holds 'count#kind' records. Counts add into their kind's slot, and
          ' percentages use the sum of the parsed counts: 3 shares and 1 metal give 75 and 25.
          ' Kinds are not remapped here, so a Crosses value goes through kindToIndex as it is.
          If Not String.IsNullOrEmpty(arrResult(1)) Then
            arrCurrency = arrResult(1).Split("!"c)
            Dim totalcount As Double = 0
            For Each strTemp3 In arrCurrency
              If Not String.IsNullOrEmpty(strTemp3) Then
                Dim Values() As String = strTemp3.Split("#"c)
                Dim count As Double = calc.Srv2LocDbl(Values(0))
                Dim kind As InstrumentKind = Values(1)
                Dim instrKindOrderStats As clsInstrKindStat = InstrKindOrdersCountStats(kindToIndex(kind))
                instrKindOrderStats.OrdersCount += count
                totalcount += count
              End If
            Next

            If totalcount > 0 Then
              For Each instrKindOrdersStats As clsInstrKindStat In InstrKindOrdersCountStats
                instrKindOrdersStats.OrdersPercent = instrKindOrdersStats.OrdersCount / totalcount * 100
              Next

            End If
          End If
        End If
      Else
        Return DTError.BadData
      End If

      ' Each stat whose display code matches an open position gets that position's live P/L minus
      ' its fee as CurrentPosGain. Stats with no open position get 0.
      For Each positionStat As clsPosStat In PositionsStats
        Dim pos As clsPosition
        pos = Globals.oPosData.GetPosItem(positionStat.InstrDispCode)
        If pos IsNot Nothing Then
          positionStat.CurrentPosGain = pos.GetPL(plError) - pos.posFee
        Else
          positionStat.CurrentPosGain = 0
        End If

      Next


    Catch ex As Exception
      WriteToErrorLog("clsPosStat.Parser error: " & ex.Message)
    End Try

    Return DTError.NoError
  End Function

  ''' <summary>
  ''' Parses a period-load response in the same frame as Parser, but rebuilds PositionsStats from
  ''' scratch. Section 0 fields are: 0 ID, 1 feed code, 2 display code, 3 kind, 4 currency (used for
  ''' both fee and instrument currency), 5 linked ID, 6 linked code, 12 timestamp. Section 1 holds
  ''' the kind counts and section 2 holds best execution. Gains are not set here; ParseAgainTheRest
  ''' computes them after open prices arrive. The method also works out which instrument IDs still
  ''' need open prices.
  ''' </summary>
  Private Function Parser2(ByVal aspResult As String) As DTError

    Dim arrResult() As String
    Dim arrCurrency() As String

    Dim strTemp1, strTemp2, strTemp3 As String
    Dim Args() As String
    Dim bRec As Boolean = False
    Dim instOrderPosStat As clsPosStat
    Dim convErr As DTError

    Try
      AllTime = False

      If Not String.IsNullOrEmpty(aspResult) Then 'Check for non empty result
        strTemp1 = Left(aspResult, 12)
        strTemp2 = Right(aspResult, 6)

        If strTemp1 <> "*POSTA(end)*" Or strTemp2 <> "*endp*" Then
          Return DTError.BadData
        End If

        ' Period loads start from an empty list every time, unlike Parser, which merges.
        PositionsStats.Clear()

        aspResult = Mid(aspResult, 13, aspResult.Length - 18)

        If Not String.IsNullOrEmpty(aspResult) Then
          arrResult = aspResult.Split("}"c)

          If Not String.IsNullOrEmpty(arrResult(0)) Then

            ' Kept raw for CalcOrders, which reads fields 7, 8, 10 and 11 of these same records
            ' later.
            delayResultOrders = arrResult(0)
            arrCurrency = arrResult(0).Split("!"c)

            For Each strTemp3 In arrCurrency
              If Not String.IsNullOrEmpty(strTemp3) Then
                Args = strTemp3.Split("#"c)

                ' The list was just cleared, so a hit here means an earlier record in this
                ' response had the same feed code. That later duplicate record is skipped.
                instOrderPosStat = GetPosStatByFCode(Args(1))

                If instOrderPosStat Is Nothing Then
                  instOrderPosStat = New clsPosStat()

                  instOrderPosStat.InstrID = Args(0)
                  instOrderPosStat.InstrFeedCode = Args(1)
                  instOrderPosStat.InstrDispCode = Args(2)
                  instOrderPosStat.FeeCurrID = Args(4)

                  instOrderPosStat.InstrKind = Args(3)
                  If instOrderPosStat.InstrKind = InstrumentKind.Crosses Then
                    instOrderPosStat.InstrKind = InstrumentKind.Majors
                  End If
                  instOrderPosStat.InstrCurrID = Args(4)
                  instOrderPosStat.linkedInstrID = Args(5)
                  instOrderPosStat.linkedInstrCode = Args(6)
                  instOrderPosStat.TimeStamp = Args(12)
                  bRec = True
                End If
                If bRec Then
                  PositionsStats.Add(instOrderPosStat)
                  bRec = False
                End If

              End If
            Next
          End If
        End If

        ' Collects the IDs that need open prices: the instrument of each open position and of each
        ' stat, using the linked ID when it is non-zero. IDs not yet in instrumentsListLoaded are
        ' appended both to it and to instrumentsList. For example, loaded '5,7' with positions on
        ' 7 and 9 becomes loaded '5,7,9' and list '9'.
        Dim IID As Long = 0
        Dim arrOpnesInstr() As String = instrumentsListLoaded.Split(","c)
        For Each posItem As clsPosition In Globals.oPosData.Collection
          IID = posItem.lngInstrID
          If posItem.CurInstrument.lngLinkedInstrID <> 0 Then
            IID = posItem.CurInstrument.lngLinkedInstrID
          End If
          If (instrumentsListLoaded = "" Or Not arrOpnesInstr.Contains(IID)) Then
            If instrumentsListLoaded = "" Then
              instrumentsListLoaded &= IID
            Else
              instrumentsListLoaded &= "," & IID
            End If
            If instrumentsList = "" Then
              instrumentsList &= IID
            Else

              instrumentsList &= "," & IID
            End If
          End If
        Next
        ' Split again so the stats loop also sees the IDs the position loop just added.
        Dim arrOpnesInstr2() As String = instrumentsListLoaded.Split(","c)

        For Each positionStat As clsPosStat In PositionsStats
          IID = positionStat.InstrID
          If positionStat.linkedInstrID <> 0 Then
            IID = positionStat.linkedInstrID
          End If
          If (instrumentsListLoaded = "" Or Not arrOpnesInstr2.Contains(IID)) Then
            If instrumentsListLoaded = "" Then
              instrumentsListLoaded &= IID
            Else
              instrumentsListLoaded &= "," & IID
            End If
            If instrumentsList = "" Then
              instrumentsList &= IID
            Else

              instrumentsList &= "," & IID
            End If
          End If
        Next


        For Each instrKindOrdersStats As clsInstrKindStat In InstrKindOrdersCountStats
          instrKindOrdersStats.OrdersPercent = 0.000000001
          instrKindOrdersStats.OrdersCount = 0.000000001
        Next

        If Not String.IsNullOrEmpty(arrResult(1)) Then
          arrCurrency = arrResult(1).Split("!"c)
          Dim totalcount As Double = 0
          For Each strTemp3 In arrCurrency
            If Not String.IsNullOrEmpty(strTemp3) Then
              Dim Values() As String = strTemp3.Split("#"c)
              Dim count As Double = calc.Srv2LocDbl(Values(0))
              Dim kind As InstrumentKind = Values(1)
              ' Unlike Parser, Crosses are folded into Majors before indexing.
              If kind = InstrumentKind.Crosses Then
                kind = InstrumentKind.Majors
              End If
              Dim instrKindOrderStats As clsInstrKindStat = InstrKindOrdersCountStats(kindToIndex(kind))
              instrKindOrderStats.OrdersCount += count
              totalcount += count
            End If
          Next

          If totalcount > 0 Then
            For Each instrKindOrdersStats As clsInstrKindStat In InstrKindOrdersCountStats
              instrKindOrdersStats.OrdersPercent = instrKindOrdersStats.OrdersCount / totalcount * 100
            Next

          End If
        End If

        ' Section 2 holds 'amount#feed code' records. Best execution is the absolute amount
        ' converted from the instrument currency to the client currency and rounded to two places.
        ' Feed codes without a stat are ignored.
        If Not String.IsNullOrEmpty(arrResult(2)) Then
          arrCurrency = arrResult(2).Split("!"c)

          For Each strTemp3 In arrCurrency
            If Not String.IsNullOrEmpty(strTemp3) Then
              instOrderPosStat = GetPosStatByFCode(strTemp3.Split("#"c)(1))

              If instOrderPosStat IsNot Nothing Then
                instOrderPosStat.BestExec = Math.Abs(calc.Srv2LocDbl(strTemp3.Split("#"c)(0)))
                instOrderPosStat.BestExec = Math.Round(calc.CurrConvert(instOrderPosStat.InstrCurrID, instOrderPosStat.BestExec,
                                                                        Globals.oClnPrms.strClnCurrency, "BS", convErr), 2)
                instOrderPosStat.BestExecGrid = String.Format("{0:###,##0.00} {1}", instOrderPosStat.BestExec, Globals.oClnPrms.strClnCurrency)
              End If

            End If
          Next

        End If


      Else
        Return DTError.BadData
      End If

    Catch ex As Exception
      WriteToErrorLog("clsPosStat.Parser error: " & ex.Message)
    End Try

    Return DTError.NoError
  End Function
  ''' <summary>
  ''' Parses an open-price response framed by '*OPENP(end)*' and '*endp*', with records split by '!'
  ''' and fields by '*'. The fields are ID, code, bid open, ask open and rounding. Results go into
  ''' the cache for the current what2Load; a Total load has no cache, so new entries are dropped.
  ''' </summary>
  Private Function ParseOpenPrices(ByVal aspResult As String) As DTError
    Dim arrResult() As String

    Dim strTemp1, strTemp2 As String
    Dim Args() As String
    Dim bRec As Boolean

    Try
      If Not String.IsNullOrEmpty(aspResult) Then 'Check for non empty result
        strTemp1 = Left(aspResult, 12)
        strTemp2 = Right(aspResult, 6)

        If strTemp1 <> "*OPENP(end)*" Or strTemp2 <> "*endp*" Then
          Return DTError.BadData
        End If

        'strings check
        aspResult = Mid(aspResult, 13, aspResult.Length - 18)

        If Not String.IsNullOrEmpty(aspResult) Then
          arrResult = aspResult.Split("!"c)
          For iLoop As Integer = 0 To arrResult.Length - 1

            If Not String.IsNullOrEmpty(arrResult(iLoop)) Then
              Args = arrResult(iLoop).Split("*"c)
              ' Records with fewer than four fields are skipped.
              If Args.Length >= 4 Then

                bRec = False
                Dim OpenP As OpenPrice
                ' An entry with the same instrument ID already in the current period's cache is
                ' updated in place, so re-fetched IDs don't create duplicates.
                OpenP = GetInstrFromOpenPrices(Args(0))
                If OpenP Is Nothing Then
                  OpenP = New OpenPrice()
                  bRec = True
                End If
                OpenP.InstrID = Args(0)
                OpenP.InstrCode = Args(1)
                OpenP.BidOpen = calc.Srv2LocDbl(Args(2))
                OpenP.AskOpen = calc.Srv2LocDbl(Args(3))
                OpenP.InstrRound = Args(4)
                If bRec Then
                  If what2Load = PositionStatisticPeriod.Day Then
                    OpenPricesCollectionDaily.Add(OpenP)
                  ElseIf what2Load = PositionStatisticPeriod.Weekly Then
                    OpenPricesCollectionWeekly.Add(OpenP)
                  ElseIf what2Load = PositionStatisticPeriod.Monthly Then
                    OpenPricesCollectionMonthly.Add(OpenP)
                  End If
                End If
              End If
            End If
          Next
        End If
      Else
        Return DTError.BadData
      End If

    Catch ex As Exception
      WriteToErrorLog("clsPosStat.Parser error: " & ex.Message)
    End Try
    Return DTError.NoError
  End Function

  ''' <summary>
  ''' First applies the stored orders through CalcOrders. Then it merges every open position into
  ''' the stats. Stats that already exist gain the position's current P/L in instrument currency.
  ''' Positions without a stat get a new one whose gain is measured from the period's open price.
  ''' </summary>
  Private Function ParseAgainTheRest() As DTError

    Dim ordersErr As DTError = CalcOrders(delayResultOrders)
    delayResultOrders = ""
    If Not ordersErr = DTError.NoError Then
      Return DTError.UnexpectedError
    End If

    For Each pos As clsPosition In oPosData.Collection
      Dim posStat As clsPosStat = GetPosStatByFCode(pos.FeedCode)

      If posStat IsNot Nothing Then
        Dim OpenP As OpenPrice
        Dim lngInstrID As Long
        If posStat.linkedInstrID <> 0 Then
          lngInstrID = posStat.linkedInstrID
        Else
          lngInstrID = posStat.InstrID
        End If
        OpenP = GetInstrFromOpenPrices(lngInstrID)

        ' With no open price for this period, the stat keeps the gain CalcOrders gave it and the
        ' position's P/L is not added.
        If OpenP Is Nothing Then
          Continue For
        End If

        posStat.Gain += pos.GetPLinInstrCurr()
      Else
        ' Gain is the price move since the period open times the signed count. Long 10 with bid
        ' 105 over a bid open of 100 gives 50. Short -10 with ask 95 against an ask open of 100
        ' gives (95 - 100) * -10 = 50. The stat is added even when no open price or instrument is
        ' found, and then Gain keeps its default.
        posStat = New clsPosStat()
        posStat.InstrID = pos.lngInstrID
        posStat.InstrFeedCode = pos.FeedCode
        posStat.InstrDispCode = pos.strDispCode
        posStat.FeeCurrID = pos.strPosCurrID
        posStat.InstrKind = pos.IntKind
        If posStat.InstrKind = InstrumentKind.Crosses Then
          posStat.InstrKind = InstrumentKind.Majors
        End If
        posStat.InstrCurrID = pos.strPosCurrID
        posStat.linkedInstrID = pos.CurInstrument.lngLinkedInstrID
        Dim lngInstrID As Long
        If posStat.linkedInstrID <> 0 Then
          lngInstrID = posStat.linkedInstrID
        Else
          lngInstrID = posStat.InstrID
        End If
        Dim OpenP As OpenPrice = GetInstrFromOpenPrices(lngInstrID)
        Dim instr As clsInstr = Globals.oInstData.GetInstrByFCode(pos.FeedCode)

        If OpenP IsNot Nothing And instr IsNot Nothing Then
          If pos.dblPosCount > 0 Then
            posStat.Gain = (instr.Bid - OpenP.BidOpen) * pos.dblPosCount
            posStat.OpenPrice = OpenP.BidOpen
          ElseIf pos.dblPosCount < 0 Then
            posStat.Gain = (instr.Ask - OpenP.AskOpen) * pos.dblPosCount
            posStat.OpenPrice = OpenP.AskOpen
          Else
            posStat.Gain = 0
          End If
        End If
        PositionsStats.Add(posStat)
      End If

    Next

  End Function

  ''' <summary>
  ''' Rebuilds stat gains and volumes from the stored order records, using field 1 as feed code, 7
  ''' as volume, 8 as order price, 10 as gain and 11 as adjusted price. Records whose feed code has
  ''' no stat are skipped.
  ''' </summary>
  Private Function CalcOrders(ByVal aspResult As String) As DTError
    Dim arrResult() As String
    Dim arrCurrency() As String
    Dim Args() As String
    Dim aFCode As String
    Try

      aFCode = ""
      If Not String.IsNullOrEmpty(aspResult) Then

        Dim refPrice As Double = 0
        Dim absGainTotal As Double

        If Not String.IsNullOrEmpty(aspResult) Then
          arrResult = aspResult.Split("}"c)
          If Not String.IsNullOrEmpty(arrResult(0)) Then
            arrCurrency = arrResult(0).Split("!"c)

            For Each orderLine As String In arrCurrency
              If Not String.IsNullOrEmpty(orderLine) Then

                Args = orderLine.Split("#"c)
                Dim instOrderPosStat As clsPosStat = GetPosStatByFCode(Args(1))

                If instOrderPosStat Is Nothing Then
                  Continue For
                End If

                Dim volume As Double = calc.Srv2LocDbl(Args(7))
                Dim orderOpenPrice As Double = calc.Srv2LocDbl(Args(8))
                Dim orderGain As Double = calc.Srv2LocDbl(Args(10))
                Dim orderAdjPrice As Double = calc.Srv2LocDbl(Args(11))
                Dim orderAdjusted As Double = 0

                absGainTotal = orderGain + volume

                ' The first record of each run of consecutive equal feed codes resets Gain; later
                ' records in the run only add to it. If one instrument's records are not adjacent,
                ' the later run overwrites the gain from the earlier one.
                If aFCode = "" Or Not aFCode = Args(1) Then

                  Dim OpenP As OpenPrice
                  Dim lngInstrID As Long
                  If instOrderPosStat.linkedInstrID <> 0 Then
                    lngInstrID = instOrderPosStat.linkedInstrID
                  Else
                    lngInstrID = instOrderPosStat.InstrID
                  End If
                  OpenP = GetInstrFromOpenPrices(lngInstrID)

                  ' This skip happens before aFCode is updated, so the next record of the same
                  ' instrument tries the reset again.
                  If OpenP Is Nothing Then
                    Continue For
                  End If
                  ' The reference price is the bid open when field 10 is non-negative and the ask
                  ' open otherwise. When field 11 is zero, the order's own price is used instead.
                  refPrice = OpenP.AskOpen
                  If orderGain >= 0 Then
                    refPrice = OpenP.BidOpen
                  End If
                  If orderAdjPrice = 0 Then
                    refPrice = orderOpenPrice
                  End If


                  ' Brings the reference price to the order price's scale when they differ by a
                  ' whole factor. For example, refPrice 50 against order price 5000 gives factor
                  ' 100 and refPrice 5000. refPrice 5010 against 50 gives 100 and 50.1. The
                  ' quotient of the unrounded prices is truncated to a whole factor.
                  Dim ScaleFactorPos As Integer = 1
                  If (refPrice < orderOpenPrice) Then
                    ScaleFactorPos = CInt(Math.Floor(orderOpenPrice / refPrice))

                    If ScaleFactorPos > 1 Then
                      refPrice = refPrice * ScaleFactorPos

                    End If
                  Else
                    ScaleFactorPos = CInt(Math.Floor(refPrice / orderOpenPrice))
                    If ScaleFactorPos > 1 Then
                      refPrice = refPrice / ScaleFactorPos
                    End If

                  End If


                  ' For example, field 10 = 2, field 11 = 110 and reference 100 give a Gain of 20.
                  instOrderPosStat.Gain = orderGain * (orderAdjPrice - refPrice)


                End If
                aFCode = Args(1)

                ' When field 10 plus the volume is zero, or has a different sign from field 10,
                ' the record adds field 10 times (order price - field 11). For example, 5 with
                ' volume -5 and prices 100 and 104 adds 5 * (100 - 104) = -20.
                If absGainTotal = 0 Or Not Math.Sign(orderGain) = Math.Sign(absGainTotal) Then
                  orderAdjusted = orderGain * (orderOpenPrice - orderAdjPrice)
                End If

                instOrderPosStat.Gain += orderAdjusted
                instOrderPosStat.Volume += volume
                ' Fees are zeroed for every stat touched here.
                instOrderPosStat.Fee = 0

              End If
            Next
          End If
        End If

      End If

    Catch ex As Exception
      WriteToErrorLog("CalcOrders: " + ex.Message)
    End Try

    Return Nothing
  End Function


  ''' <summary>
  ''' Regroups PositionsStats into the view list and recomputes the profit and loss shares per kind.
  ''' Stats whose GainPercent lies in [0, 1) are pooled into one 'Others (Profit)' row, and those in
  ''' (-1, 0) into one 'Others (Loss)' row. Each pooled row sits where its first member would have
  ''' been. All other stats are listed individually.
  ''' </summary>
  Private Sub ReloadViewCollection()
    Try
      PositionsStatsViewCollection.Clear()

      Dim percent As Double

      Dim posOthersStatPositive As clsPosStat = Nothing
      Dim posOthersStatNegative As clsPosStat = Nothing

      ' TotalProfitPercent sums the non-negative percents and TotalLossPercent sums the magnitudes
      ' of the negative ones. Percents 0.5, 3 and -0.2 give 3.5 and 0.2, and the view shows Others
      ' (Profit), the 3% stat, then Others (Loss).
      TotalProfitPercent = 0
      TotalLossPercent = 0

      For Each posStat As clsPosStat In PositionsStats
        percent = posStat.GainPercent
        If percent >= 0 Then
          TotalProfitPercent += percent
        Else
          TotalLossPercent -= percent

        End If

        If percent < 1 And percent >= 0 Then
          If posOthersStatPositive Is Nothing Then
            posOthersStatPositive = New clsPosStat()
            posOthersStatPositive.OthersPosStatCollection = New ObservableCollectionEx(Of clsPosStat)
            posOthersStatPositive.InstrDispCode = "Others (Profit)"
            posOthersStatPositive.InstrCurrID = Globals.oClnPrms.strClnCurrency
            PositionsStatsViewCollection.Add(posOthersStatPositive)
          End If
          posOthersStatPositive.Gain += posStat.GainView
          posOthersStatPositive.OthersGainPercent += percent
          posOthersStatPositive.BestExec += posStat.BestExec
          posOthersStatPositive.BestExecGrid = String.Format("{0:###,##0.00} {1}", posOthersStatPositive.BestExec, Globals.oClnPrms.strClnCurrency)
          posOthersStatPositive.OthersPosStatCollection.Add(posStat)
        ElseIf percent < 0 And percent > -1 Then
          If posOthersStatNegative Is Nothing Then
            posOthersStatNegative = New clsPosStat()
            posOthersStatNegative.OthersPosStatCollection = New ObservableCollectionEx(Of clsPosStat)
            posOthersStatNegative.InstrDispCode = "Others (Loss)"
            posOthersStatNegative.InstrCurrID = Globals.oClnPrms.strClnCurrency
            PositionsStatsViewCollection.Add(posOthersStatNegative)
          End If
          posOthersStatNegative.Gain += posStat.GainView
          posOthersStatNegative.OthersGainPercent += percent
          posOthersStatNegative.BestExec += posStat.BestExec
          posOthersStatNegative.BestExecGrid = String.Format("{0:###,##0.00} {1}", posOthersStatNegative.BestExec, Globals.oClnPrms.strClnCurrency)
          posOthersStatNegative.OthersPosStatCollection.Add(posStat)
        Else
          PositionsStatsViewCollection.Add(posStat)
        End If
      Next
    Catch ex As Exception
      WriteToErrorLog("clsPosStatData.ReloadViewCollection, PositionsStatsViewCollection load error: " & ex.Message)
    End Try

    Try
      For Each instrKindOrdersStats As clsInstrKindStat In InstrKindOrdersCountStats
        instrKindOrdersStats.OrdersPercent = instrKindOrdersStats.OrdersPercent
        instrKindOrdersStats.OrdersCount = instrKindOrdersStats.OrdersCount
      Next

      ' Gains restart from the same tiny seed as the order counts, while percentages restart at
      ' zero.
      For Each instrKindProfitStats As clsInstrKindStat In Me.InstrKindProfitStats
        instrKindProfitStats.Gain = 0.000000001
        instrKindProfitStats.GainPercent = 0
      Next

      For Each instrKindLossStats As clsInstrKindStat In Me.InstrKindLossStats
        instrKindLossStats.Gain = 0.000000001
        instrKindLossStats.GainPercent = 0
      Next

      Dim ProfitTotal As Double = 0
      Dim LossTotal As Double = 0
      For Each NewPosStat As clsPosStat In PositionsStats
        ' The sign of GainViewInstrCurr picks the profit or loss slot of the stat's kind. The
        ' magnitude of GainView is added to that slot and to its total.
        If NewPosStat.GainViewInstrCurr >= 0 Then
          Dim instrKindProfitStats As clsInstrKindStat = Me.InstrKindProfitStats(kindToIndex(NewPosStat.InstrKind))
          instrKindProfitStats.Gain += NewPosStat.GainView

          ProfitTotal += NewPosStat.GainView
        Else
          Dim instrKindLossStats As clsInstrKindStat = Me.InstrKindLossStats(kindToIndex(NewPosStat.InstrKind))
          instrKindLossStats.Gain += Math.Abs(NewPosStat.GainView)

          LossTotal += Math.Abs(NewPosStat.GainView)
        End If
      Next

      If ProfitTotal <> 0 Then
        For Each instrKindProfitStats As clsInstrKindStat In Me.InstrKindProfitStats
          instrKindProfitStats.GainPercent = instrKindProfitStats.Gain / ProfitTotal * 100
        Next
      End If

      ' Loss shares are stored as negative percentages. Losses of 30 in shares and 10 in majors
      ' give -75 and -25.
      If LossTotal <> 0 Then
        For Each instrKindLossStats As clsInstrKindStat In Me.InstrKindLossStats
          instrKindLossStats.GainPercent = instrKindLossStats.Gain / LossTotal * 100 * -1
        Next
      End If
    Catch ex As Exception
      WriteToErrorLog("clsPosStatData.ReloadViewCollection, Profit/Loss to kind collections load error: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Recomputes the shared totals from PositionsStats. TotalVolume and the gain sum are converted
  ''' into the client currency, while BestExec is already in it. Each stat adds the absolute value
  ''' of its converted gain plus CurrentPosGain minus fee to TotalGain. It then sets MaxPercentValue
  ''' and refreshes every stat's percents.
  ''' </summary>
  Private Sub CalcTotalVolumeAndGain()
    Try
      Dim convErr As DTError = DTError.NoError
      Dim AbsValue As Double

      TotalVolume = 0
      TotalGain = 0
      TotalBestExecution = 0
      For Each instrStats As clsPosStat In PositionsStats
        TotalVolume += calc.CurrConvert(instrStats.InstrCurrID, instrStats.Volume, Globals.oClnPrms.strClnCurrency, "BS", convErr)
        TotalBestExecution += instrStats.BestExec
        TotalGain += Math.Abs(calc.CurrConvert(instrStats.InstrCurrID, instrStats.Gain, Globals.oClnPrms.strClnCurrency, "BS", convErr) + instrStats.CurrentPosGain - instrStats.Fee)
      Next


      MaxPercentValue = 0.01

      ' Max throws on an empty list. The catch then leaves MaxPercentValue at the 0.01 set above,
      ' and no stat refreshes.
      MaxPercentValue = PositionsStats.Max(Function(p) Math.Abs(p.GainPercent))

      ' Percents 4, -1 and 3 give a maximum of 4 but a sum of 6, so MaxPercentValue becomes 6.
      AbsValue = Math.Abs(PositionsStats.Sum(Function(p) p.GainPercent))

      If AbsValue > MaxPercentValue Then
        MaxPercentValue = AbsValue
        ' PositionsStats.Sum(Function(p) p.GainPercent) Is More than best value so need use it
      End If

      ' Refreshes only after the shared maximum has its final value.
      For Each posStat As clsPosStat In PositionsStats
        posStat.RefreshPercents()
      Next

    Catch ex As Exception
      WriteToErrorLog("clsPosStatData.CalcTotalVolumeAndGain: " & ex.Message)
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Starts a load for the given period and does nothing while a load is running. Before switching
  ''' periods, it saves the ID list of the previous period and restores the saved list of the new
  ''' one. Switching to Total clears the list. Total loads keep strPosStatTS so they stay
  ''' incremental. Period loads clear it and set isReload2.
  ''' </summary>
  Public Sub LoadData(ByVal period As PositionStatisticPeriod)

    If (worker.IsBusy = False And IsLoadingData = False) Then
      IsLoadingData = True

      ' Saves which IDs the outgoing period already has open prices for.
      If what2Load = PositionStatisticPeriod.Day Then
        instrumentsListDaily = instrumentsListLoaded
      ElseIf what2Load = PositionStatisticPeriod.Weekly Then
        instrumentsListWeekly = instrumentsListLoaded
      ElseIf what2Load = PositionStatisticPeriod.Monthly Then
        instrumentsListMonthly = instrumentsListLoaded
      End If


      ' Changing period empties the working lists. For Day, Weekly and Monthly the saved list is
      ' restored right after, so only Total stays empty.
      If Not what2Load = period Then
        instrumentsListLoaded = ""
        instrumentsList = ""
      End If

      what2Load = period
      If period = PositionStatisticPeriod.Day Then
        instrumentsListLoaded = instrumentsListDaily
      ElseIf period = PositionStatisticPeriod.Weekly Then
        instrumentsListLoaded = instrumentsListWeekly
      ElseIf period = PositionStatisticPeriod.Monthly Then
        instrumentsListLoaded = instrumentsListMonthly
      End If

      If period = PositionStatisticPeriod.Total Then
        worker.RunWorkerAsync(Globals.strURLServer + URL_PosStat)
      Else
        strPosStatTS = ""
        isReload2 = True
        ' The daily parameter carries the interval from ConvertIntervals, e.g. '?daily=30' for
        ' Monthly.
        worker.RunWorkerAsync(Globals.strURLServer + URL_PosStat + "?daily=" + ConvertIntervals(period))
      End If

    End If
  End Sub
  ''' <summary>
  ''' Returns the first cached open price with a matching instrument ID from the cache for the
  ''' current what2Load, or Nothing. During a Total load there is no cache, so it always returns
  ''' Nothing.
  ''' </summary>
  Public Function GetInstrFromOpenPrices(ByVal strInstrID As String) As OpenPrice
    Dim collectionFilteredByFCode As ObjectModel.Collection(Of OpenPrice)
    If what2Load = PositionStatisticPeriod.Day Then
      collectionFilteredByFCode =
      New ObjectModel.Collection(Of OpenPrice)((From open As OpenPrice In OpenPricesCollectionDaily Where open.InstrID = strInstrID).ToList)
    ElseIf what2Load = PositionStatisticPeriod.Weekly Then
      collectionFilteredByFCode =
      New ObjectModel.Collection(Of OpenPrice)((From open As OpenPrice In OpenPricesCollectionWeekly Where open.InstrID = strInstrID).ToList)
    ElseIf what2Load = PositionStatisticPeriod.Monthly Then
      collectionFilteredByFCode =
      New ObjectModel.Collection(Of OpenPrice)((From open As OpenPrice In OpenPricesCollectionMonthly Where open.InstrID = strInstrID).ToList)
    Else
      Return Nothing
    End If

    If collectionFilteredByFCode.Count = 0 Then
      Return Nothing
    Else
      Return collectionFilteredByFCode(0)
    End If

  End Function
  ''' <summary>
  ''' Linear search returning the first stat with the given feed code, or Nothing. Parsers rely on
  ''' this to merge records for the same instrument.
  ''' </summary>
  Public Function GetPosStatByFCode(ByVal strFeedCode As String) As clsPosStat

    Dim collectionFilteredByFCode As ObjectModel.Collection(Of clsPosStat)

    collectionFilteredByFCode =
      New ObjectModel.Collection(Of clsPosStat)((From posStat As clsPosStat In PositionsStats Where posStat.InstrFeedCode = strFeedCode).ToList)

    If collectionFilteredByFCode.Count = 0 Then
      Return Nothing
    Else
      Return collectionFilteredByFCode(0)
    End If
  End Function
  ''' <summary>
  ''' Searches only the order-count collection, so the returned item carries order counts and
  ''' shares, not gains.
  ''' </summary>
  Public Function GetKindStatByKind(ByVal kind As InstrumentKind) As clsInstrKindStat

    Dim collectionFilteredByKind As ObjectModel.Collection(Of clsInstrKindStat)

    collectionFilteredByKind =
      New ObjectModel.Collection(Of clsInstrKindStat)((From instKindStat As clsInstrKindStat In InstrKindOrdersCountStats Where instKindStat.Kind = kind).ToList)

    If collectionFilteredByKind.Count = 0 Then
      Return Nothing
    Else
      Return collectionFilteredByKind(0)
    End If
  End Function

  Property IsLoadingData As Boolean
    Get
      Return _isLoadingData
    End Get
    Set
      _isLoadingData = Value
      OnPropertyChanged("IsLoadingData")
    End Set
  End Property

  Property TotalProfitPercent As Double
    Get
      Return _totalProfitPercent
    End Get
    Set
      _totalProfitPercent = Value
      OnPropertyChanged("TotalProfitPercent")
    End Set
  End Property

  Property TotalLossPercent As Double
    Get
      Return _totalLossPercent
    End Get
    Set
      _totalLossPercent = Value
      OnPropertyChanged("TotalLossPercent")
    End Set
  End Property

  ''' <summary>
  ''' For a period load, sums the GainView of all stats. Otherwise it is equity minus net deposits:
  ''' equity 1200, deposits 1000 and withdrawals 100 give 300. Either result is rounded to two
  ''' places.
  ''' </summary>
  ReadOnly Property CurrentProfitLoss As Double
    Get
      Dim cpl As Double
      If isReload2 Then
        For Each posStat As clsPosStat In PositionsStats
          cpl += posStat.GainView
        Next
      Else
        cpl = accEquity1 - (depositTotal1 - withdrawals1)
      End If
      Return Math.Round(cpl, 2)
    End Get
  End Property

  Property TotalBestExecution As Double
    Get
      Return _TotalBestExecution
    End Get
    Set
      _TotalBestExecution = Value
      OnPropertyChanged("TotalBestExecution")
    End Set
  End Property

  ''' <summary>
  ''' Only period loads compute this; otherwise it returns 0. Each open position adds an absolute
  ''' value in the client currency. Values already in account currency are used as they are. For
  ''' Majors and Crosses outside spread betting, count times average price is converted when the
  ''' first currency differs from the client currency. Everything else converts PosValue.
  ''' </summary>
  ReadOnly Property CurrentPositionsValue As Double
    Get
      Dim convErr As DTError
      Dim cpv As Double = 0
      Dim AbsPosValue As Double = 0
      If isReload2 Then
        For Each pos As clsPosition In Globals.oPosData.Collection
          If pos.IsValueInAccCurrency Then
            cpv += Math.Abs(pos.PosValue)
          ElseIf (pos.CurInstrument.Kind = InstrumentKind.Majors Or pos.CurInstrument.Kind = InstrumentKind.Crosses) And (Not Globals.Company.SpreadBetting) Then
            If pos.CurInstrument.FirstCurrency <> Globals.oClnPrms.strClnCurrency Then
              cpv += Math.Abs(calc.CurrConvert(pos.CurInstrument.Currency, pos.dblPosCount * pos.dblAverPrice,
                               Globals.oClnPrms.strClnCurrency, "BS", convErr))
            Else
              cpv += Math.Abs(pos.PosValue)
            End If
          Else
            cpv += Math.Abs(calc.CurrConvert(pos.CurInstrument.Currency, pos.PosValue, Globals.oClnPrms.strClnCurrency, "BS",
                                             convErr))
          End If
        Next
      End If
      Return Math.Round(cpv, 2)
    End Get
  End Property

  ''' <summary>
  ''' Formats the total result to two decimals; the text is converted back to a number where
  ''' CurrentProfitLoss subtracts it. Returns 0 when GetTotalResult reports an error.
  ''' </summary>
  Private ReadOnly Property accEquity1 As String
    Get
      Dim totalErr As DTError = DTError.NoError
      Dim total As Double = calc.GetTotalResult(totalErr)
      If totalErr = DTError.NoError Then
        Return total.ToString(Globals.FormatDouble(2))
      Else
        Return 0
      End If
    End Get
  End Property

  ''' <summary>
  ''' Debit of the first account with type 1, or 0 when there is no such account or no account data.
  ''' </summary>
  Private ReadOnly Property depositTotal1 As Double
    Get
      Dim res As Double = 0.0
      If oAccData IsNot Nothing Then
        For Each acc As clsAcc In oAccData.Collection
          If acc.intAccType = 1 Then
            res = acc.dblDebit
            Exit For
          End If
        Next
      End If
      Return res
    End Get
  End Property

  ''' <summary>
  ''' Credit of the first account with type 1, or 0 when there is no such account or no account
  ''' data.
  ''' </summary>
  Private ReadOnly Property withdrawals1 As Double
    Get
      Dim res As Double = 0.0
      If oAccData IsNot Nothing Then
        For Each acc As clsAcc In oAccData.Collection
          If acc.intAccType = 1 Then
            res = acc.dblCredit
            Exit For
          End If
        Next
      End If
      Return res
    End Get
  End Property

  Public Property PositionsStats() As ObservableCollectionEx(Of clsPosStat)
    Get
      Return _PositionsStats
    End Get
    Set(ByVal value As ObservableCollectionEx(Of clsPosStat))
      _PositionsStats = value
    End Set
  End Property
  Property PositionsStatsViewCollection() As ObservableCollectionEx(Of clsPosStat)
    Get
      Return _PositionsStatsViewCollection
    End Get
    Set(ByVal value As ObservableCollectionEx(Of clsPosStat))
      _PositionsStatsViewCollection = value
    End Set
  End Property

  Property InstrKindOrdersCountStats() As ObservableCollectionEx(Of clsInstrKindStat)
    Get
      Return _InstrKindOrdersCountStats

    End Get
    Set(ByVal value As ObservableCollectionEx(Of clsInstrKindStat))
      _InstrKindOrdersCountStats = value
    End Set
  End Property
  Property InstrKindProfitStats() As ObservableCollectionEx(Of clsInstrKindStat)
    Get
      Return _InstrKindProfitStats

    End Get
    Set(ByVal value As ObservableCollectionEx(Of clsInstrKindStat))
      _InstrKindProfitStats = value
    End Set
  End Property
  Property InstrKindLossStats() As ObservableCollectionEx(Of clsInstrKindStat)
    Get
      Return _InstrKindLossStats

    End Get
    Set(ByVal value As ObservableCollectionEx(Of clsInstrKindStat))
      _InstrKindLossStats = value
    End Set
  End Property

  ''' <summary>
  ''' Exceptions thrown by handlers are swallowed, so a failing binding can't stop a load from
  ''' completing.
  ''' </summary>
  Public Sub OnPropertyChanged(ByVal name As String)
    Try
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    Catch ex As Exception

    End Try

  End Sub

  Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                                                              Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


  ''' <summary>
  ''' Maps Day to '1', Weekly to '7' and Monthly to '30', and any other period to an empty string.
  ''' </summary>
  Private Function ConvertIntervals(ByVal period As PositionStatisticPeriod) As String
    If period = PositionStatisticPeriod.Day Then
      Return "1"
    ElseIf period = PositionStatisticPeriod.Monthly Then
      Return "30"
    ElseIf period = PositionStatisticPeriod.Weekly Then
      Return "7"
    Else
      Return ""
    End If
  End Function

End Class
