' Keeps the client's lists of level-2 orders, their executions, liquidity-provider profiles and
' fee tiers, and fills them from the back office's delimited text replies. UpdateOrders and
' UpdateExecOrders start background workers that build a request URL, read the reply and pass it
' to ParseL2Orders or ParseL2ExecOrders, which update the bound collections; the completion
' handlers then raise L2OrdersLoaded or ExecOrdersLoaded. Order loads are incremental while the
' filter is unchanged, sending the newest known order timestamp, and become full reloads that
' clear the list when the filter changes. Both workers share flgClearCollection and prePages and
' reset them at the end of every run. LoadL2Params parses fee tiers and provider profiles from
' strings passed in rather than from a request.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports TorbeRix.NET.Classes
Public Class clsLevel2OrdersData
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Bound order list; on incremental loads rows are matched by ID and updated in place, so
    ''' existing items keep their identity.
    ''' </summary>
    Private Level2OrdersCollection As New ObservableCollectionEx(Of clsLevel2Order)
    ''' <summary>
    ''' Executions of a single order; ParseL2ExecOrders empties and rebuilds it on every successful
    ''' framed reply.
    ''' </summary>
    Private Level2ExecOrdersCollection As New ObservableCollectionEx(Of clsLevel2Order)
    ''' <summary>
    ''' Each worker runs one request at a time; a call made while it is busy is dropped, not queued.
    ''' </summary>
    Private worker As New BackgroundWorker()
    Private workerEO As New BackgroundWorker()
    ''' <summary>
    ''' Filter string of the last orders request; comparing it with ordFilterParams decides between
    ''' an incremental and a full load.
    ''' </summary>
    Dim LastAspReq As String = ""
    ''' <summary>
    ''' Set to 1 before the parse so ParseL2Orders empties the list and its timestamps; both workers
    ''' put it back to 0 afterwards.
    ''' </summary>
    Dim flgClearCollection As Integer = 0

    Public Delegate Sub L2ExecOrdersLoadedEventHandler()

    Sub New()
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
        AddHandler workerEO.DoWork, AddressOf workerEO_DoWork
        AddHandler workerEO.RunWorkerCompleted, AddressOf workerEO_AsyncCompleted

        CurPage = 1
        ordFilterParams = ""

        ' On logout the order list is emptied through StopWork.
        AddHandler DeltaEvents.LogOutEvent, AddressOf StopWork

    End Sub

    ''' <summary>
    ''' Chooses full or incremental mode, sends the GET request, reads the whole body and stores the
    ''' parse result code in e.Result for the completion handler.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim strResponse As String = ""
        Try
            Dim TS As String = ""

            ' A changed filter, or one containing ST=2, forces a full load with no timestamp;
            ' otherwise only orders newer than strL2OrdTS are asked for.
            If LastAspReq <> ordFilterParams Then
                flgClearCollection = 1
            ElseIf InStr(1, ordFilterParams, "ST=2") <> 0 Then
                flgClearCollection = 1
            Else
                TS = "&TS=" + oClnPrms.strL2OrdTS
            End If

            ' A new filter restarts paging at page 1 unless a page offset is pending in prePages.
            If (LastAspReq <> ordFilterParams) And prePages = 0 Then
                CurPage = 1
            End If
            Dim aRequest As HttpWebRequest = DirectCast(WebRequest.Create(strURLServer & URL_Level2Orders & ordFilterParams & TS), HttpWebRequest)
            ' The shared cookie container carries the session into this request.
            aRequest.CookieContainer = Globals.CookieContainer
            Using aResponse As HttpWebResponse = DirectCast(aRequest.GetResponse(), HttpWebResponse)
                Using responseStream As System.IO.StreamReader = New System.IO.StreamReader(aResponse.GetResponseStream())
                    strResponse = responseStream.ReadToEnd()
                End Using
            End Using

            ' вызываем функцию обработки полученных с BO данных
            e.Result = ParseL2Orders(strResponse)

        Catch ex As Exception
            ' Any network or read failure is logged and gives a Nothing result; the completion
            ' event is still raised.
            WriteToErrorLog("*** clsLevel2OrdersData_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = Nothing
        End Try

        ' Runs whether or not the request succeeded, so the next call with the same filter is
        ' treated as incremental.
        LastAspReq = ordFilterParams
        flgClearCollection = 0
        ' The page offset is applied only once.
        prePages = 0
    End Sub

    ''' <summary>
    ''' Loads the executions of one order; e.Argument is the query string built by UpdateExecOrders.
    ''' </summary>
    Private Sub workerEO_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' получаем список параметров фильтра
        Dim filterParams As String = CType(e.Argument, String)

        Dim strResponse As String = ""
        Try
            ' формируем и выполняем HTTP-запрос
            Dim aRequest As HttpWebRequest = DirectCast(WebRequest.Create(strURLServer & URL_Level2ExecOrders & filterParams), HttpWebRequest)
            aRequest.CookieContainer = Globals.CookieContainer
            Using aResponse As HttpWebResponse = DirectCast(aRequest.GetResponse(), HttpWebResponse)
                Using responseStream As System.IO.StreamReader = New System.IO.StreamReader(aResponse.GetResponseStream())
                    strResponse = responseStream.ReadToEnd()
                End Using
            End Using

            ' вызываем функцию обработки полученных с BO данных
            e.Result = ParseL2ExecOrders(strResponse)

        Catch ex As Exception
            WriteToErrorLog("*** clsLevel2OrdersData_worker_DoWorkEO: Unexpected error " & ex.Message & ".")
            e.Result = Nothing

        End Try

        ' This also resets prePages, so loading executions changes how the next orders load
        ' behaves.
        flgClearCollection = 0
        prePages = 0
    End Sub
    ''' <summary>
    ''' Raised whatever the outcome; listeners get no result code and must read L2ExecCollection
    ''' themselves.
    ''' </summary>
    Private Sub workerEO_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        RaiseEvent ExecOrdersLoaded()
    End Sub

    ''' <summary>
    ''' Raised after every orders run, including failed ones.
    ''' </summary>
    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        RaiseEvent L2OrdersLoaded()
    End Sub

    ''' <summary>
    ''' Returns -28 for a reply that is not framed as expected or is the framed ERR:L reply, 1 for
    ''' an error marker or a runtime error, and 0 otherwise.
    ''' </summary>
    Private Function ParseL2Orders(ByVal strResponse As String) As Integer
        Dim record As String()
        Dim i As Integer = 0
        Dim n As Integer = 0
        Dim replyMainKind As String = ""
        Dim replySubKind As String = ""
        Dim clnID As String = ""

        ' Any runtime error below, such as a missing field or a failed number conversion, jumps to
        ' L0; records already applied stay in the list.
        On Error GoTo L0

        ' В начале строки находится код ответного сообщения
        replyMainKind = Left(strResponse, 12)
        replySubKind = Right(strResponse, 6)

        ' A valid reply begins with the 12-character marker and ends with the 6-character marker.
        If Left(strResponse, 12) <> "*L2GOR(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*L2GOR(end)**ERR:L**endp*" Then
            Return -28
        Else
            ' Strips both markers: a 21-character reply "*L2GOR(end)*abc*endp*" gives Mid(s, 13,
            ' 3) = "abc".
            strResponse = Mid(strResponse, 13, strResponse.Length - 18)
        End If

        ' An empty body means no changes; the list is emptied only on a full load.
        If strResponse.Length = 0 Then
            If flgClearCollection = 1 Then
                Level2OrdersCollection.Clear()
            End If
            Return 0
        End If

        ' An error marker returns without touching the list or the timestamps.
        If Left(strResponse, 7) = "*ERROR*" Then
            ' обрабатываем ситуацию, когда произошла ошибка
            Return 1
        End If

        ' Clearing the timestamps makes them come only from the orders in this reply.
        If (flgClearCollection = 1) Then
            Level2OrdersCollection.Clear()
            'переинициализация времени загрузки сделки
            oClnPrms.strL2OrdTS = ""
            oClnPrms.strFirstL2OrdTS = ""
        End If

        Dim o As clsLevel2Order
        Dim rec1 As String() = Nothing
        If replyMainKind = "*L2GOR(end)*" Then
            ' обрабатываем ситуацию, когда нужно считать полный приход вплоть до конца сообщения
            record = Split(strResponse, "!")
            ' Records are separated by "!" and fields inside a record by "#".
            n = record.Length - 1
            ' The pending page offset is added here; worker_DoWork then sets prePages back to 0.
            CurPage = CurPage + prePages

            ' A trailing "!" leaves an empty last element, which is skipped.
            If record(n) = "" Then n = n - 1
            For i = 0 To n
                ' Only the last record may carry the page count, for example "PAGES7" stores "7"
                ' in strPages and ends the loop.
                If (i = n And InStr(1, record(i), "PAGES") > 0) Then
                    strPages = Replace(record(i), "PAGES", "")
                    Exit For
                End If
                rec1 = record(i).Split("#"c)
                clnID = rec1(0)
                ' Known IDs are updated in place; unknown ones are appended at the end of the
                ' list.
                o = GetOrdItem(CLng(clnID))
                If o Is Nothing Then
                    o = New clsLevel2Order
                    With o
                        .ID = CLng(clnID)
                        Level2OrdersCollection.Add(o)
                    End With
                End If

                With o
                    ' Fields 1 to 23 are read by fixed position, so a record with fewer than 24
                    ' fields raises an index error and the parse returns 1.
                    .clnID = CLng(rec1(1))                  'clnID
                    .ordDate = Srv2LocDT(rec1(2))           'ordDate
                    .ordPlaceDate = Srv2LocDT(rec1(3))      'ordPlaceDate
                    .Status = CType(CInt(rec1(4)), OrdStatus)     'Status
                    .InstID = CLng(rec1(5))                 'InstID
                    .InstCode = rec1(6)                     'InstCode
                    .Count = Srv2LocDbl(rec1(7))            'cnt
                    .Price = Srv2LocDbl(rec1(8))            'Price
                    .BuySell = rec1(9)                      'buysell
                    .Validity = CType(CInt(rec1(10)), OrdValidity)    'Validity
                    .PriceReq1 = Srv2LocDbl(rec1(11))       'PriceReq1
                    .LeftCount = Srv2LocDbl(rec1(12))       'LeftCount
                    .RunPrice = Srv2LocDbl(rec1(13))        'RP
                    .Type = CType(CInt(rec1(14)), OrdType)  '.OrdType
                    .intOrdNoteType = CInt(rec1(15))        'NT
                    .InstDispCode = rec1(16)                'ISO_Code
                    .InstKind = CInt(rec1(17))              'Kind
                    .InstCurrID = rec1(18)                  'Currency
                    .InstName = rec1(19)                    'Name
                    .InstRound = CInt(rec1(20))             'Round
                    .strOrdTS = rec1(21)                    'strOrdTS
                    .STP = CLng(rec1(22))                   'STP
                    .Fee = Srv2LocDbl(rec1(23))             'Fee

                    ' сохраняем TS последнего загруженного ордера
                    If oClnPrms.strL2OrdTS < .strOrdTS Then
                        ' strL2OrdTS keeps the largest timestamp seen, compared as strings, and is
                        ' sent with the next incremental request.
                        oClnPrms.strL2OrdTS = .strOrdTS
                    End If
                    ' strFirstL2OrdTS ends up holding the timestamp of the last record processed.
                    oClnPrms.strFirstL2OrdTS = .strOrdTS
                End With
            Next
        End If

' Reached both on normal fall-through, where Err.Number is 0, and from On Error; Err.Clear keeps
' the error from carrying over.
L0:
        If Err.Number <> 0 Then
            ' обрабатываем ситуацию, когда произошла ошибка выполнения
            Dim Ret As Integer = 1
            WriteToErrorLog("*** ParseL2Orders: Unexpected error #" & Err.Number & " " & Err.Description & ".")
            Err.Clear()
            Return Ret
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Uses the same framing and return codes as ParseL2Orders, but always rebuilds the list from
    ''' scratch.
    ''' </summary>
    Private Function ParseL2ExecOrders(ByVal strResponse As String) As Integer
        Dim record As String()
        Dim i As Integer = 0
        Dim n As Integer = 0
        Dim replyMainKind As String = ""
        Dim replySubKind As String = ""
        Dim clnID As String = ""

        On Error GoTo L0

        ' В начале строки находится код ответного сообщения
        replyMainKind = Left(strResponse, 12)
        replySubKind = Right(strResponse, 6)

        If Left(strResponse, 12) <> "*L2EOR(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*L2EOR(end)**ERR:L**endp*" Then
            Return -28
        Else
            strResponse = Mid(strResponse, 13, strResponse.Length - 18)
        End If

        If strResponse.Length = 0 Then
            ' Empty body and error marker both leave the execution list empty.
            Level2ExecOrdersCollection.Clear()
            Return 0
        End If

        If Left(strResponse, 7) = "*ERROR*" Then
            ' обрабатываем ситуацию, когда произошла ошибка
            Level2ExecOrdersCollection.Clear()
            Return 1
        End If

        Level2ExecOrdersCollection.Clear()

        Dim o As clsLevel2Order
        Dim rec1 As String() = Nothing
        record = Split(strResponse, "!")
        n = record.Length - 1

        If record(n) = "" Then n = n - 1
        For i = 0 To n
            ' Each record holds seven "#"-separated fields: ID, count, price, buy/sell, timestamp,
            ' fee and STP.
            rec1 = record(i).Split("#"c)
            clnID = rec1(0)
            o = New clsLevel2Order
            With o
                .ID = CLng(clnID)
                Level2ExecOrdersCollection.Add(o)
            End With

            With o
                .Count = Srv2LocDbl(rec1(1))                'Count
                .Price = Srv2LocDbl(rec1(2))                'Price
                .BuySell = rec1(3)                          'BuySell
                .ordDate = Srv2LocDT(rec1(4))               'OrdTS
                .Fee = Srv2LocDbl(rec1(5))                  'OrdFee
                .STP = CLng(rec1(6))                        'STP

            End With
        Next

L0:
        If Err.Number <> 0 Then
            ' обрабатываем ситуацию, когда произошла ошибка выполнения
            Dim Ret As Integer = 1
            WriteToErrorLog("*** ParseL2ExecOrders: Unexpected error #" & Err.Number & " " & Err.Description & ".")
            Err.Clear()
            Return Ret
        Else
            Return 0
        End If
    End Function

    'Разбирает строку со структурой параметров комиссий для котировального стакана
    Private Function ParsL2Fees(ByVal strResponse As String) As String
        ' обрабатываем ответ Бэк-офиса
        Dim main_arr As String(), logOn_arr As String(), arr_lvl As String(), str_row As String, str_fee_row As String
        Dim lvl_idx As Integer, l2fee As clsL2Fee

        ' Reads two "#"-separated groups of "*"-separated quantity=coefficient pairs into
        ' collL2Fees, returning "" on success or an error text.
        On Error GoTo L0
        ''разбиваем ответ на пачки с разными МКЗ
        main_arr = strResponse.Split("#"c)
        ' Exactly two groups are required; any other count returns at once without changes.
        If UBound(main_arr) <> 1 Then
            Return "ParsL2Fees: L2 Fees are not loaded(1)!"
        End If
        ''разбиваем МКЗ на основные параметры (на типы и коэфф.)
        lvl_idx = 2 'с нулевого типа не пашет
        ' Pairs in the first group get fee type 2 and those in the second get type 5.
        For Each str_row In main_arr
            logOn_arr = str_row.Split("*"c)
            For Each str_fee_row In logOn_arr
                arr_lvl = str_fee_row.Split("="c)
                If UBound(arr_lvl) <> 1 Then
                    Return "L2 Fees are not loaded(2)!"
                End If
                ' Entries are keyed by type and quantity, so "10=0.5*20=0.4#10=0.3" gives keys
                ' T2*Q10, T2*Q20 and T5*Q10, and a repeated key overwrites the existing entry.
                l2fee = DirectCast(GetThisItem(collL2Fees, "T" & lvl_idx & "*" & "Q" & arr_lvl(0)), clsL2Fee)
                If l2fee Is Nothing Then
                    l2fee = New clsL2Fee
                    collL2Fees.Add(l2fee, "T" & lvl_idx & "*" & "Q" & arr_lvl(0))
                End If
                l2fee.intL2FeeType = lvl_idx
                l2fee.dblL2FeeMaxQtty = Srv2LocDbl(arr_lvl(0))
                l2fee.dblL2FeeCoeff = Srv2LocDbl(arr_lvl(1))
            Next
            lvl_idx = 5
        Next
        ' Success is signalled by the empty string.
        ParsL2Fees = ""

L0:
        ' A runtime error, such as a bad number, replaces the result with an error text; entries
        ' already stored are kept.
        If Err.Number <> 0 Then
            'Сюда попадаем при ошибке
            ParsL2Fees = "ParsL2Fees: L2-LP params are not loaded(2)!"
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Reads provider profiles from the second "#"-separated part only; the first part is ignored.
    ''' </summary>
    Private Function ParsL2LPParams(ByVal strResponse As String) As String
        ' обрабатываем ответ Бэк-офиса
        Dim main_arr As String(), arr_lp As String(), lp_arr As String(), str_lp As String
        Dim lpID As Long, o As clsLevel2Provider

        On Error GoTo L0
        ''разбиваем ответ на пачки с разными профилями
        main_arr = strResponse.Split("#"c)
        ' Exactly two parts are required.
        If UBound(main_arr) <> 1 Then
            Return "ParsL2LPParams: L2-LP params are not loaded(1)!"
        End If
        ''разбиваем пачку на отдельные профили
        arr_lp = main_arr(1).Split("*"c)
        ' Each "*"-separated profile holds six "="-separated fields: ID, long name, short name,
        ' minimum quantity, divisor and maximum quantity.
        For Each str_lp In arr_lp
            lp_arr = str_lp.Split("="c)
            ' For example "3=Long=Short=1=10=100" updates or adds the provider with ID 3.
            lpID = CLng(lp_arr(0))
            o = GetProviderItem(lpID)
            If o Is Nothing Then
                o = New clsLevel2Provider
                CommonL2Providers.Add(o)
            End If
            With o
                .ID = lpID
                .LongName = lp_arr(1)
                .ShortName = lp_arr(2)
                .MinQuantity = Srv2LocDbl(lp_arr(3))
                .Divisior = Srv2LocDbl(lp_arr(4))
                .MaxQuantity = Srv2LocDbl(lp_arr(5))
            End With
        Next
        ParsL2LPParams = ""

L0:
        If Err.Number <> 0 Then
            'Сюда попадаем при ошибке
            ParsL2LPParams = "ParsL2LPParams: L2-LP params are not loaded(2)!"
            Err.Clear()
        End If
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by handlers are swallowed so a failing listener cannot break a load.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The setter needs an ObservableCollectionEx; CType throws on a plain ObservableCollection.
    ''' </summary>
    Public Property Collection() As ObservableCollection(Of clsLevel2Order)
        Get
            Collection = Level2OrdersCollection
        End Get
        Set(value As ObservableCollection(Of clsLevel2Order))
            Level2OrdersCollection = CType(value, ObservableCollectionEx(Of clsLevel2Order))
        End Set
    End Property

    Public Property L2ExecCollection() As ObservableCollection(Of clsLevel2Order)
        Get
            L2ExecCollection = Level2ExecOrdersCollection
        End Get
        Set(value As ObservableCollection(Of clsLevel2Order))
            Level2ExecOrdersCollection = CType(value, ObservableCollectionEx(Of clsLevel2Order))
        End Set
    End Property

    Private _curPage As Integer = 1

    ''' <summary>
    ''' Raises PropertyChanged so bound paging controls refresh; ParseL2Orders advances it by
    ''' prePages.
    ''' </summary>
    Public Property CurPage() As Integer
        Get
            Return _curPage
        End Get
        Set(ByVal value As Integer)
            _curPage = value
            OnPropertyChanged("CurPage")
        End Set
    End Property

    Private _strPages As String

    ''' <summary>
    ''' Page count taken from the PAGES record of the last orders reply.
    ''' </summary>
    Public Property strPages() As String
        Get
            Return _strPages
        End Get
        Set(ByVal value As String)
            _strPages = value
            OnPropertyChanged("strPages")
        End Set
    End Property

    Private CommonL2Providers As New ObservableCollectionEx(Of clsLevel2Provider)
    ''' <summary>
    ''' Fee tiers keyed "T&lt;type&gt;*Q&lt;quantity&gt;" by ParsL2Fees.
    ''' </summary>
    Public collL2Fees As New Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Query string appended to the orders URL; changing it makes the next load a full reload.
    ''' </summary>
    Public ordFilterParams As String = "" 'фильтр orders для BO
    ''' <summary>
    ''' Page offset added to CurPage by the next orders parse; while nonzero, a filter change does
    ''' not reset CurPage to 1.
    ''' </summary>
    Public prePages As Integer = 0

    Public Property L2Providers() As ObservableCollection(Of clsLevel2Provider)
        Get
            L2Providers = CommonL2Providers
        End Get
        Set(value As ObservableCollection(Of clsLevel2Provider))
            CommonL2Providers = CType(value, ObservableCollectionEx(Of clsLevel2Provider))
        End Set
    End Property

    Public Event L2OrdersLoaded()
    Public Event ExecOrdersLoaded As L2ExecOrdersLoadedEventHandler

    ''' <summary>
    ''' Empties only the order list; executions, providers and the stored timestamps are kept.
    ''' </summary>
    Public Sub StopWork()
        Level2OrdersCollection.Clear()
    End Sub
    ''' <summary>
    ''' Linear search that returns the first order with the given ID, or Nothing.
    ''' </summary>
    Public Function GetOrdItem(ByVal ID As Long) As clsLevel2Order
        Dim _Level2Order = From ord In Level2OrdersCollection Where ord.ID = ID
        ' create and set collection to filtered list
        Dim filtOrd As New ObservableCollection(Of clsLevel2Order)(_Level2Order)
        If filtOrd.Count = 0 Then
            Return Nothing
        Else
            Return filtOrd(0)
        End If
    End Function
    ''' <summary>
    ''' Does nothing if a load is already running, so that call's filter change waits for the next
    ''' call.
    ''' </summary>
    Public Sub UpdateOrders()
        If Not worker.IsBusy Then
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Builds the query from the order ID, for example 42 gives "?OI=42"; ignored while a previous
    ''' execution load runs.
    ''' </summary>
    Public Sub UpdateExecOrders(ByVal ordID As Long)
        If Not workerEO.IsBusy Then
            workerEO.RunWorkerAsync("?OI=" + ordID.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Provider profiles are parsed only if the fee tiers parsed without error; the first non-empty
    ''' error text is returned.
    ''' </summary>
    Public Function LoadL2Params(ByVal strL2Fees As String, ByVal strL2LPParams As String) As String
        LoadL2Params = ParsL2Fees(strL2Fees)
        If LoadL2Params = "" Then LoadL2Params = ParsL2LPParams(strL2LPParams)
    End Function

    ''' <summary>
    ''' Linear search that returns the first provider with the given ID, or Nothing.
    ''' </summary>
    Public Function GetProviderItem(ByVal ID As Long) As clsLevel2Provider
        Dim _Provider = From p In CommonL2Providers Where p.ID = ID
        ' create and set collection to filtered list
        Dim filtrs As New ObservableCollection(Of clsLevel2Provider)(_Provider)
        If filtrs.Count = 0 Then
            Return Nothing
        Else
            Return filtrs(0)
        End If
    End Function
End Class
