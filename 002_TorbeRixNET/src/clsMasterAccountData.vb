' Keeps local copies of clients, schemes and scheme members in step with a server, all through one
' BackgroundWorker. Every request method, from the full load to edits and deletes, passes a query
' string to the worker. DoWork sends it with the last seen timestamp, and Parse applies the reply
' to the collections in place before Loaded is raised. Because only one worker exists, each
' request method does nothing while it is busy, so callers should wait for Loaded before sending
' the next request. CalcUnitsByDefault and CalcSlavesOrderQty derive unit counts and per-member
' order quantities from the loaded data.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Class clsMasterAccountData

    ''' <summary>
    ''' Filled only by ParseClients, which updates entries in place by ClnID and adds new ones;
    ''' nothing in this class removes a client.
    ''' </summary>
    Private _clients As New ObservableCollectionEx(Of clsMAClient)
    ''' <summary>
    ''' Schemes are matched by SchemeID; ParseSchemes drops any scheme that is missing from a
    ''' reply's schemes section.
    ''' </summary>
    Private _schemes As New ObservableCollectionEx(Of clsMAScheme)
    ''' <summary>
    ''' Members are matched by SchemeID and ClnID together; ParseSchemeClients also adds the same
    ''' objects to the matching scheme's ClientAccounts, so changes made through either list show in
    ''' both when the object is shared.
    ''' </summary>
    Private _schemeClients As New ObservableCollectionEx(Of clsMASchemeClient)
    ''' <summary>
    ''' This one worker carries every request, so at most one request runs at a time, and a request
    ''' made while it is busy is not queued.
    ''' </summary>
    Private worker As New BackgroundWorker
    ''' <summary>
    ''' Largest strSchemeClientTS seen in replies, compared as a string; it is sent as TS with every
    ''' request and cleared whenever a request with the exact parameter "WTD=0" starts.
    ''' </summary>
    Private lastTimeStamp As String


    ''' <summary>
    ''' Parse sets these from the fourth and fifth reply sections, true when the number there is
    ''' above zero; a reply rejected earlier leaves the old values.
    ''' </summary>
    Public hasPendingOrders As Boolean
    Public hasGATOrders As Boolean

    Public Delegate Sub MALoadedEventHandler()

    ''' <summary>
    ''' Raised after every worker run, including failed requests and rejected replies, so a handler
    ''' cannot tell success from failure through this event.
    ''' </summary>
    Public Event Loaded As MALoadedEventHandler


    Public Sub New()

        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted

        AddHandler Globals.DeltaEvents.LogOutEvent, Sub() StopWork()

    End Sub

    Public Sub StopWork()
    End Sub

    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        ' Used only when RunWorkerAsync gets no argument; every caller in this class passes one.
        Dim param As String = "WTD=0"

        Try
            If e.Argument IsNot Nothing Then
                param = e.Argument
            End If
            ' A full load clears the timestamp, so its request goes out with an empty TS, while
            ' other requests send the newest member timestamp from earlier replies.
            If param = "WTD=0" Then
                lastTimeStamp = ""
            End If

            Dim objRequest As System.Net.HttpWebRequest
            Dim objResponse As System.Net.HttpWebResponse
            Dim objSR As IO.StreamReader
            Dim strResponse As String

            ' Example: with param "WTD=8" and lastTimeStamp "T1" the query ends in "?WTD=8&TS=T1";
            ' cookies from Globals.CookieContainer go with the request.
            objRequest = System.Net.WebRequest.Create(Globals.strURLServer & Globals.URL_MasterAccClients & "?" & param & "&TS=" & lastTimeStamp)
            objRequest.CookieContainer = Globals.CookieContainer

            ' A network failure or an HTTP error status throws here and lands in the catch, so no
            ' reply is parsed and the collections stay as they were.
            objResponse = objRequest.GetResponse
            Using objResponse
                objSR = New IO.StreamReader(objResponse.GetResponseStream)
                strResponse = objSR.ReadToEnd()
            End Using

            ' Parse runs on the worker thread, so the collections change there; its result code is
            ' stored, but the completion handler does not read it.
            e.Result = Parse(strResponse)

        Catch ex As Exception
            Util1.WriteToErrorLog("*** clsMasterAccountData_worker_DoWork: Unexpected error " + ex.Message + ".")
            e.Result = Nothing
        End Try


    End Sub

    Private Sub worker_AsyncCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        InvokateDelegateHandler()
    End Sub


    Protected Sub InvokateDelegateHandler()
        RaiseEvent Loaded()
    End Sub


    ''' <summary>
    ''' Checks the reply's wrapper, strips it and splits the payload on "*" into sections, which the
    ''' section parsers apply. Example: "*MACLN(end)*S*C*M*0*2*EMPTY*endp*" is 33 characters; Mid$
    ''' from position 13 for 15 characters gives "S*C*M*0*2*EMPTY", whose sections are schemes,
    ''' clients, members, two counts and balances.
    ''' </summary>
    Public Function Parse(ByVal strResponse As String) As Integer

        Dim strTimeStamp As String = ""
        Dim strParamsEnd As String = ""
        Dim intQtyAndCheckSumLines As Integer = 0
        Dim intQtyChekSummedLine As Integer = 0
        Dim arrResponse() As String

        Dim intLenResponse As Integer
        intLenResponse = 0

        Dim intResultMark As Integer = 0
        Dim intErrorMark As Integer = 0


        ' Any runtime error jumps to L0; a successful run also falls through to L0, where
        ' Err.Number is 0 and the function returns 0.
        On Error GoTo L0


        strTimeStamp = Left$(strResponse, 12)
        strParamsEnd = Right(strResponse, 6)

        ' A reply without both markers, or one whose whole payload is "*ERR:L*", is rejected with
        ' 1 before any collection is touched.
        If Left(strResponse, 12) <> "*MACLN(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*MACLN(end)**ERR:L**endp*" Then
            Return 1
        End If

        strResponse = Mid$(strResponse, 13, strResponse.Length - 18)

        If Left$(strResponse, 7) = "*ERROR*" Then
            Return 1
        End If

        arrResponse = Split(strResponse, "*")

        ' A response with fewer than six "*" sections is ignored, and Parse still returns 0.
        ' An "EMPTY" section of schemes or members is an empty list; the others leave their data.
        If arrResponse.Length >= 6 Then

            ' Clients go first and schemes before members, because ParseSchemeClients links each
            ' member to a scheme already in Schemes; balances come last because ParseClientsSaldo
            ' updates members.
            If Not arrResponse(1) = "EMPTY" Then
                ' Each section parser logs and clears its own errors, so its return value, kept in
                ' intResultMark, never changes what Parse returns, and later sections still run
                ' after an earlier one fails.
                intResultMark = ParseClients(arrResponse(1))
            End If

            intResultMark = ParseSchemes(If(arrResponse(0) = "EMPTY", "", arrResponse(0)))

            intResultMark = ParseSchemeClients(If(arrResponse(2) = "EMPTY", "", arrResponse(2)))

            ' CInt raises on a non-numeric count, which jumps to L0 and returns 1 with the first
            ' three sections already applied and the balances skipped.
            hasPendingOrders = CInt(arrResponse(3)) > 0
            hasGATOrders = CInt(arrResponse(4)) > 0

            If Not arrResponse(5) = "EMPTY" Then
                intResultMark = ParseClientsSaldo(arrResponse(5))
            End If
        End If


L0:
        If Err.Number Then
            intResultMark = 1
            Util1.WriteToErrorLog("*** Parse MA Clients: Unexpected error #" & Err.Number _
                & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If

        Return 0


    End Function

    ''' <summary>
    ''' Applies a "!"-separated list of "#"-separated client records. Field 0 is skipped, field 1 is
    ''' the ClnID key and fields 2 to 8 fill the client, with fields 7 and 8 passed through
    ''' Util1.myDeCript. A matching client is updated in place; an unknown one is added.
    ''' </summary>
    Public Function ParseClients(strResponse As String) As Integer

        Dim intResultMark As Integer = 0
        Dim intErrorMark As Integer = 0
        Dim arrResponse() As String
        Dim lngClnID As Long
        Dim arrResponseBuffer() As String
        Dim intQtyChekSummedLine As Integer = 0
        Dim clnItem As clsMAClient
        Dim lastIndex As Integer

        On Error GoTo L0


        arrResponse = Split(strResponse, "!")
        lastIndex = arrResponse.Length - 1

        ' A trailing "!" leaves an empty last element: for "a#5#...!" Split gives two items and
        ' only index 0 is read. An empty input gives one empty item, so the loop does not run.
        If arrResponse(lastIndex) = "" Then
            lastIndex = lastIndex - 1
        End If

        For intQtyChekSummedLine = 0 To lastIndex
            arrResponseBuffer = arrResponse(intQtyChekSummedLine).Split(New Char() {"#"})
            ' GetValue returns Object, which is converted implicitly to Long. A non-numeric ID, or
            ' a record with fewer than nine fields, raises and stops the loop, keeping the records
            ' already applied.
            lngClnID = arrResponseBuffer.GetValue(1)

            clnItem = GetMA_Client(lngClnID)
            If clnItem Is Nothing Then
                clnItem = New clsMAClient
                clnItem.ClnID = lngClnID
                Clients.Add(clnItem)
            End If

            clnItem.AccsID = arrResponseBuffer.GetValue(2)
            clnItem.ExtNumber = arrResponseBuffer.GetValue(3)
            clnItem.Name = arrResponseBuffer.GetValue(4)
            clnItem.Currency = arrResponseBuffer.GetValue(5)
            clnItem.TypeTrader = arrResponseBuffer.GetValue(6)
            clnItem.UserName = Util1.myDeCript(arrResponseBuffer.GetValue(7))
            clnItem.Password = Util1.myDeCript(arrResponseBuffer.GetValue(8))
        Next

L0:
        If Err.Number <> 0 Then
            intErrorMark = 1
            Util1.WriteToErrorLog("*** Parse MA Clients: Unexpected error #" & Err.Number _
                & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Reads balance records in which field 1 is matched against AccsID, field 2 is the balance and
    ''' field 3 its date, both converted by calc from the server format. All records are collected
    ''' first. Then each member in SchemeClients with a matching AccsID gets the balance converted
    ''' from its own Currency to Globals.oClnPrms.strClnCurrency. Members without a record keep
    ''' their previous balance, and with duplicate AccsIDs the first record wins.
    ''' </summary>
    Public Function ParseClientsSaldo(strResponse As String) As Integer

        Dim intResultMark As Integer = 0
        Dim intErrorMark As Integer = 0
        Dim arrResponse() As String
        Dim lngClnID As Long
        Dim arrResponseBuffer() As String
        Dim intQtyChekSummedLine As Integer = 0
        Dim lastIndex As Integer
        Dim CurrentClientSaldo As clsMASchemeClient
        Dim ColSchemeClient As New ObservableCollectionEx(Of clsMASchemeClient)
        Dim Err1 As DTError
        On Error GoTo L0


        arrResponse = Split(strResponse, "!")
        lastIndex = arrResponse.Length - 1

        If arrResponse(lastIndex) = "" Then
            lastIndex = lastIndex - 1
        End If

        For intQtyChekSummedLine = 0 To lastIndex
            arrResponseBuffer = arrResponse(intQtyChekSummedLine).Split(New Char() {"#"})
            lngClnID = arrResponseBuffer.GetValue(1)

            CurrentClientSaldo = New clsMASchemeClient
            CurrentClientSaldo.AccsID = lngClnID
            CurrentClientSaldo.Saldo = calc.Srv2LocDbl(arrResponseBuffer.GetValue(2))
            CurrentClientSaldo.SaldoDate = calc.Srv2LocDT(arrResponseBuffer.GetValue(3))

            ColSchemeClient.Add(CurrentClientSaldo)
        Next


        For Each ClientSaldo In SchemeClients
            CurrentClientSaldo = GetMA_SchemeClient_FromTempColl(ColSchemeClient, ClientSaldo.AccsID)
            If CurrentClientSaldo IsNot Nothing Then
                ClientSaldo.Saldo = calc.CurrConvert(ClientSaldo.Currency, CurrentClientSaldo.Saldo, Globals.oClnPrms.strClnCurrency, "BS", Err1)
                ClientSaldo.SaldoDate = CurrentClientSaldo.SaldoDate
            End If
        Next

L0:
        If Err.Number <> 0 Then
            intErrorMark = 1
            Util1.WriteToErrorLog("*** Parse MA Clients: Unexpected error #" & Err.Number _
                & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If

        Return 0
    End Function

    Public Function ParseSchemes(strResponse As String) As Integer

        Dim intResultMark As Integer = 0
        Dim intErrorMark As Integer = 0
        Dim arrResponse() As String
        Dim lastIndex As Integer
        Dim arrResponseBuffer() As String
        Dim intQtyChekSummedLine As Integer = 0
        Dim schemeItem As clsMAScheme
        Dim schemeId As Long
        Dim tmp_schemes As New ObservableCollectionEx(Of clsMAScheme)
        Dim i As Integer

        On Error GoTo L0

        ' An "EMPTY" section arrives here as "", which splits to one empty item, so no record is
        ' read and the sweep below removes every scheme.
        arrResponse = Split(strResponse, "!")
        lastIndex = arrResponse.Length - 1

        If arrResponse(lastIndex) = "" Then
            lastIndex = lastIndex - 1
        End If

        'Ставим пометку на удаление о всех текущих схемах.
        'Если была произведена коррекция этих схем - пометка снимется.
        For i = 0 To Schemes.Count - 1
            Schemes(i).RemoveMe = True
        Next

        ' Field 1 is the SchemeID key, 2 the name, 3 "Y" for active (any other value means
        ' inactive) and 4 the description; each listed scheme has its removal mark cleared.
        For intQtyChekSummedLine = 0 To lastIndex
            arrResponseBuffer = arrResponse(intQtyChekSummedLine).Split(New Char() {"#"})
            schemeId = arrResponseBuffer.GetValue(1)

            schemeItem = GetMA_Scheme(schemeId)
            If schemeItem Is Nothing Then
                schemeItem = New clsMAScheme
                schemeItem.SchemeID = schemeId
                Schemes.Add(schemeItem)
            End If

            schemeItem.Name = arrResponseBuffer.GetValue(2)
            schemeItem.IsActive = IIf(arrResponseBuffer.GetValue(3) = "Y", True, False)
            schemeItem.Description = arrResponseBuffer.GetValue(4)
            schemeItem.RemoveMe = False
        Next

        ' Walks backwards so a removal never shifts indexes still to be visited. An error before
        ' this point jumps to L0, so on that call no scheme is removed and the marks set above
        ' stay until the next successful call.
        For i = Schemes.Count - 1 To 0 Step -1
            If Schemes(i).RemoveMe Then
                schemeItem = Schemes(i)
                Schemes.Remove(schemeItem)
            End If
        Next

L0:
        If Err.Number <> 0 Then
            intErrorMark = 1
            Util1.WriteToErrorLog("*** Parse MA Schemes: Unexpected error #" & Err.Number _
                & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Applies member records: fields 1 SchemeID and 2 ClnID form the key, then 3 AccsID, 4
    ''' external number, 5 name, 6 units, 7 priority, 8 timestamp, 9 currency and 10 "Y" for active.
    ''' Each member is also put into its scheme's ClientAccounts when that scheme is loaded. Members
    ''' flagged RemoveMe that the reply does not list again are removed from both lists.
    ''' </summary>
    Public Function ParseSchemeClients(strResponse As String) As Integer

        Dim intResultMark As Integer = 0
        Dim intErrorMark As Integer = 0
        Dim arrResponse() As String
        Dim lastIndex As Integer

        Dim arrResponseBuffer() As String
        Dim intQtyChekSummedLine As Integer = 0
        Dim clnItem As clsMASchemeClient
        Dim schemeItem As clsMAScheme
        Dim schemeId As Long
        Dim ClnID As Long
        Dim objClnTmp As clsMASchemeClient
        Dim i As Integer

        On Error GoTo L0

        arrResponse = Split(strResponse, "!")
        lastIndex = arrResponse.Length - 1

        If arrResponse(lastIndex) = "" Then
            lastIndex = lastIndex - 1
        End If

        For intQtyChekSummedLine = 0 To lastIndex
            arrResponseBuffer = arrResponse(intQtyChekSummedLine).Split(New Char() {"#"})
            schemeId = arrResponseBuffer.GetValue(1)
            ClnID = arrResponseBuffer.GetValue(2)

            clnItem = GetMA_SchemeClient(schemeId, ClnID)
            If clnItem Is Nothing Then
                clnItem = New clsMASchemeClient
                clnItem.SchemeID = schemeId
                clnItem.ClnID = ClnID
                SchemeClients.Add(clnItem)
            End If

            clnItem.AccsID = arrResponseBuffer.GetValue(3)
            clnItem.ExtNumber = arrResponseBuffer.GetValue(4)
            clnItem.Name = arrResponseBuffer.GetValue(5)
            clnItem.Units = arrResponseBuffer.GetValue(6)
            clnItem.Priority = arrResponseBuffer.GetValue(7)
            clnItem.strSchemeClientTS = arrResponseBuffer.GetValue(8)

            ' Keeps the largest timestamp by string comparison, so the next request's TS is the
            ' newest one any member has reported since the last full load.
            If lastTimeStamp < clnItem.strSchemeClientTS Then
                lastTimeStamp = clnItem.strSchemeClientTS
            End If
            clnItem.Currency = arrResponseBuffer.GetValue(9)
            clnItem.isActive = IIf(arrResponseBuffer.GetValue(10) = "Y", True, False)
            ' A member listed in the reply is never removed here, even if DeleteAccountFromScheme
            ' flagged it earlier.
            clnItem.RemoveMe = False

            schemeItem = GetMA_Scheme(schemeId)

            ' A member whose scheme is not in Schemes stays in SchemeClients but is linked to no
            ' scheme.
            If schemeItem IsNot Nothing Then
                objClnTmp = CheckClientInTheCurrentScheme(schemeItem, clnItem.ClnID)
                If objClnTmp Is Nothing Then
                    schemeItem.ClientAccounts.Add(clnItem)
                Else
                    ' When the scheme already holds a different object for this ClnID, only
                    ' priority, units, timestamp and the removal flag are copied onto it.
                    objClnTmp.Priority = clnItem.Priority
                    objClnTmp.Units = clnItem.Units
                    objClnTmp.strSchemeClientTS = clnItem.strSchemeClientTS
                    objClnTmp.RemoveMe = clnItem.RemoveMe
                End If
            End If
        Next


        ' Members missing from the reply are not flagged here, so only entries marked by
        ' DeleteAccountFromScheme and not listed again are dropped; the loops run backwards so
        ' removals keep unvisited indexes valid.
        For i = 0 To Schemes.Count - 1
            For intQtyChekSummedLine = Schemes(i).ClientAccounts.Count - 1 To 0 Step -1
                If Schemes(i).ClientAccounts.Item(intQtyChekSummedLine).RemoveMe Then
                    clnItem = Schemes(i).ClientAccounts.Item(intQtyChekSummedLine)
                    Schemes(i).ClientAccounts.Remove(clnItem)
                End If
            Next
        Next

        For i = SchemeClients.Count - 1 To 0 Step -1
            If SchemeClients.Item(i).RemoveMe Then
                clnItem = SchemeClients.Item(i)
                SchemeClients.Remove(clnItem)
            End If
        Next

L0:
        If Err.Number <> 0 Then
            intErrorMark = 1
            Util1.WriteToErrorLog("*** Parse MA Schemes: Unexpected error #" & Err.Number _
                & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Sets each member's Units to its balance divided by the smallest positive balance among
    ''' active members, then sends all members through EditClients. Example: active balances 250,
    ''' 1000 and 730 give a divisor of 250 and unit counts 1, 4 and 2, since CLng rounds and \
    ''' truncates. Inactive members are recalculated too.
    ''' </summary>
    Public Function CalcUnitsByDefault(ByVal objScheme As clsMAScheme) As Boolean
        Dim Units As Double = 0.0

        If Not objScheme Is Nothing Then
            ' Units is the smallest positive balance among active members, or 0 when there is
            ' no such member.
            Units = (From itemRow In objScheme.ClientAccounts
                            Where itemRow.Saldo > 0 And itemRow.isActive = True
                            Select itemRow.Saldo).DefaultIfEmpty().Min

            Dim colClnSchm As List(Of clsMASchemeClient) = objScheme.ClientAccounts.ToList


            ' Without any positive active balance nothing is sent, and the result is False.
            If Units = 0 Then Return False
            colClnSchm.ForEach(Sub(c)
                                   Try
                                       ' A failed conversion, such as an overflowing balance, is
                                       ' swallowed and leaves that member's old Units in place.
                                       c.Units = CLng(c.Saldo) \ CLng(Units)
                                   Catch ex As Exception
                                   End Try
                               End Sub)

            ' Sent only if the worker is idle; False when it was busy.
            Return EditClients(objScheme.SchemeID, colClnSchm)


        End If
        Return False
    End Function


    ''' <summary>
    ''' Each lookup below scans its list in order and returns the first match, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function GetMA_Client(ByVal SlaveClnID As Long) As clsMAClient
        Dim results As ObservableCollection(Of clsMAClient) = New ObservableCollection(Of clsMAClient)(From ma As clsMAClient In _clients Where ma.ClnID = SlaveClnID)

        If results.Count = 0 Then
            Return Nothing
        End If

        Return results(0)

    End Function

    Public Function GetMA_Scheme(ByVal SchemeID As Long) As clsMAScheme
        Dim results As ObservableCollection(Of clsMAScheme) = New ObservableCollection(Of clsMAScheme)(From ma As clsMAScheme In Schemes Where ma.SchemeID = SchemeID)

        If results.Count = 0 Then
            Return Nothing
        End If

        Return results(0)

    End Function

    ''' <summary>
    ''' CalcSlavesOrderQty uses the first active scheme in list order, even when several schemes are
    ''' active.
    ''' </summary>
    Public Function GetMA_ActiveScheme() As clsMAScheme
        Dim results As ObservableCollection(Of clsMAScheme) = New ObservableCollection(Of clsMAScheme)(From ma As clsMAScheme In Schemes Where ma.IsActive = True)

        If results.Count = 0 Then
            Return Nothing
        End If

        Return results(0)

    End Function


    Public Function GetMA_SchemeClient(ByVal SchemeID As Long, ByVal ClnID As Long) As clsMASchemeClient
        Dim results As ObservableCollection(Of clsMASchemeClient) = New ObservableCollection(Of clsMASchemeClient)(From ma As clsMASchemeClient In SchemeClients Where ma.SchemeID = SchemeID And ma.ClnID = ClnID)

        If results.Count = 0 Then
            Return Nothing
        End If

        Return results(0)

    End Function

    ''' <summary>
    ''' Matches on AccsID rather than ClnID, and searches the list passed in rather than
    ''' SchemeClients.
    ''' </summary>
    Public Function GetMA_SchemeClient_FromTempColl(ByVal _Collection As ObservableCollection(Of clsMASchemeClient), ByVal ClnAccsID As Long) As clsMASchemeClient
        Dim results As ObservableCollection(Of clsMASchemeClient) = New ObservableCollection(Of clsMASchemeClient)(From ma As clsMASchemeClient In _Collection Where ma.AccsID = ClnAccsID)

        If results.Count = 0 Then
            Return Nothing
        End If

        Return results(0)

    End Function

    ''' <summary>
    ''' Searches only this scheme's ClientAccounts, by ClnID.
    ''' </summary>
    Public Function CheckClientInTheCurrentScheme(ByVal objScheme As clsMAScheme, ByVal ClnID As Long) As clsMASchemeClient
        Dim results As ObservableCollection(Of clsMASchemeClient) = New ObservableCollection(Of clsMASchemeClient)(From ma As clsMASchemeClient In objScheme.ClientAccounts Where ma.ClnID = ClnID)

        If results.Count = 0 Then
            Return Nothing
        End If

        Return results(0)

    End Function

'---------------------------------------------------
'Добавление ф-ции пересчета количества юнитов на единицу за клиента
'при увеличении ордера мастер клиента
    Public Function CalcSlavesOrderQty(orderCount As Integer, instrument As clsInstr) As Integer
        '---------------------------------------------------
        Dim MaxUnitsQty As Integer = 1000
        ' Splits orderCount lots of the active scheme across its members by Units, in the sorted
        ' order, and stores each share in OrderQtyToDistrib, scaled by 1000 except for indices and
        ' shares. Returns 1 without touching any member when no scheme is active, and 4 when the
        ' scheme has no accounts. Otherwise it returns 0, including when TotalUnits is 0 and every
        ' share was left at 0.
        Dim RetCode As Integer = 0
        Dim DistribOrder As Integer = 0
        Dim QtyPerUnit As Integer = 0
        Dim DistrisPerUnit As Integer = 0
        Dim Modulus As Integer = 0
        Dim OrderQty As Double = 0

        If instrument.Kind = InstrumentKind.Indices Or instrument.Kind = InstrumentKind.Shares Then
            MaxUnitsQty = 1
        End If

        Dim objScheme As clsMAScheme = GetMA_ActiveScheme()

        If objScheme Is Nothing Then Return 1

        ' Units count in scheme
        QtyPerUnit = objScheme.TotalUnits

        ' Перевод количества лотов в число единиц акций
        orderCount = orderCount * MaxUnitsQty

        ' Every member starts from nothing, so one that gets no share shows none.
        For Each objScClnAcc In objScheme.ClientAccountsSortedByPriority_Collection
            objScClnAcc.OrderQtyToDistrib = 0
        Next

        If QtyPerUnit = 0 Then Return RetCode
        If objScheme.AccountsCount <= 0 Then Return 4

        ' How many units per client?
        DistrisPerUnit = orderCount \ MaxUnitsQty \ QtyPerUnit

        ' Check for odd units
        Modulus = (orderCount \ MaxUnitsQty) - (QtyPerUnit * DistrisPerUnit)

        For Each objScClnAcc In objScheme.ClientAccountsSortedByPriority_Collection

            ' Stops once less than one lot is left to distribute, so the remaining members keep 0.
            If (orderCount - DistribOrder) < MaxUnitsQty Then Exit For
            OrderQty = (DistrisPerUnit * objScClnAcc.Units)

            ' Leftover units go to members in sorted order, each taking at most its own Units,
            ' until Modulus reaches 0.
            If Modulus > 0 Then
                If Modulus >= objScClnAcc.Units Then
                    OrderQty += objScClnAcc.Units
                    Modulus = Modulus - objScClnAcc.Units
                Else
                    OrderQty += Modulus
                    Modulus = 0
                End If
            End If

            ' Members that get nothing, or that the loop never reaches, keep the 0 set above.
            If OrderQty > 0 Then
                OrderQty = OrderQty * MaxUnitsQty

                objScClnAcc.OrderQtyToDistrib = OrderQty
                DistribOrder = DistribOrder + OrderQty
            End If
        Next

        Return RetCode


    End Function

    ''' <summary>
    '''  МАСТЕР-СЧЕТ - НАБОР МАСТЕР-СЧЕТОВ
    ''' </summary>
    Public Property Clients() As ObservableCollection(Of clsMAClient)
        Get
            Return _clients
        End Get
        Set(ByVal value As ObservableCollection(Of clsMAClient))
            ' The parsers and lookups work on whatever collection these setters last stored, so
            ' after a replacement the next reply updates the new collection.
            _clients = value
        End Set
    End Property

    ''' <summary>
    '''  СХЕМЫ
    ''' </summary>
    Public Property Schemes() As ObservableCollection(Of clsMAScheme)
        Get
            Return _schemes
        End Get
        Set(ByVal value As ObservableCollection(Of clsMAScheme))
            _schemes = value
        End Set
    End Property

    ''' <summary>
    ''' КЛИЕНТЫ
    ''' </summary>
    Public Property SchemeClients() As ObservableCollection(Of clsMASchemeClient)
        Get
            Return _schemeClients
        End Get
        Set(ByVal value As ObservableCollection(Of clsMASchemeClient))
            _schemeClients = value
        End Set
    End Property


    ''' <summary>
    ''' Starts a request unless the worker is busy; the default "WTD=0" is the full load that also
    ''' resets the timestamp. Returns False when busy, and the request is not retried.
    ''' </summary>
    Public Function Load(Optional ByVal param As String = "WTD=0") As Boolean

        If Not worker.IsBusy Then
            worker.RunWorkerAsync(param)
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub CheckForPendingOrders()
        If Not worker.IsBusy Then
            ' Skipped without notice while the worker is busy; its reply goes through Parse like
            ' any other, which can set the two order flags.
            worker.RunWorkerAsync("WTD=8")
        End If


    End Sub

    '---------------------------------------------------------
    ' New/Edit Scheme
    Public Function NewEditScheme(ByVal obj As clsMAScheme) As Boolean


        If Not worker.IsBusy Then
            Dim strParam As String

            Dim strIsActive As String = "N"
            Dim strDescription As String = ""

            If obj.IsActive Then strIsActive = "Y"
            If obj.Description = "" Then
                strDescription = "EMPTY"
            Else
                strDescription = obj.Description
            End If

            ' Name and description go URL-encoded, less any "!", since it separates records on
            ' the wire. An empty description is sent as "EMPTY", the same marker the server uses
            ' for an empty section.
            strParam = "WTD=6&SID=" & obj.SchemeID & "&N=" & Uri.EscapeDataString(Replace(obj.Name, "!", "")) & "&IA=" & strIsActive & "&D=" & Uri.EscapeDataString(Replace(strDescription, "!", ""))

            ' Local Schemes change only when the reply carries a schemes section that Parse
            ' applies.
            worker.RunWorkerAsync(strParam)
            Return True
        Else
            Return False

        End If

    End Function

    Public Sub DeleteScheme(ByVal obj As clsMAScheme)

        If Not worker.IsBusy Then
            Dim strParam As String
            ' The scheme stays in Schemes until a reply's schemes section no longer lists it; a
            ' busy worker drops the call silently.
            strParam = "WTD=3&SID=" & obj.SchemeID
            worker.RunWorkerAsync(strParam)
        End If
    End Sub

    Public Function AddClientsToScheme(ByVal schemeId As Long, clients As List(Of clsMAClientToAdd)) As Boolean

        If Not worker.IsBusy Then
            Dim objSchemeClient As clsMAClientToAdd
            Dim strParam As String
            Dim strIsActive As String = "N"

            ' Payload records are "schemeId*AccsID*Units*Priority*Y|N!" and are not URL-encoded:
            ' scheme 12, account 345, 2 units, priority 1, active gives "WTD=4&P=12*345*2*1*Y!".
            ' An empty list sends "WTD=4&P=". EditClient and EditClients build the same format.
            strParam = "WTD=4&P="

            For Each objSchemeClient In clients
                strIsActive = If(objSchemeClient.isActive, "Y", "N")

                strParam = strParam & schemeId _
                        & "*" & objSchemeClient.AccsID _
                        & "*" & objSchemeClient.Units _
                        & "*" & objSchemeClient.Priority _
                        & "*" & strIsActive & "!"
            Next

            worker.RunWorkerAsync(strParam)
            Return True
        Else
            Return False
        End If

    End Function

    Public Function EditClient(schemeId As Long, client As clsMASchemeClient) As Boolean

        If Not worker.IsBusy Then
            Dim strParam As String
            Dim strIsActive As String = "N"

            ' Same record format as AddClientsToScheme, for a single member.
            strParam = "WTD=4&P="


            If client.isActive Then strIsActive = "Y"

            strParam = strParam & schemeId _
                & "*" & client.AccsID _
                & "*" & client.Units _
                & "*" & client.Priority _
                & "*" & strIsActive & "!"

            worker.RunWorkerAsync(strParam)
            Return True
        Else
            Return False
        End If

    End Function

    Public Function EditClients(ByVal schemeId As Long, clients As List(Of clsMASchemeClient)) As Boolean


        If Not worker.IsBusy Then
            Dim objSchemeClient As clsMASchemeClient
            Dim strParam As String
            Dim strIsActive As String = "N"

            ' Same format again; CalcUnitsByDefault sends its recalculated units through here.
            strParam = "WTD=4&P="

            For Each objSchemeClient In clients
                strIsActive = If(objSchemeClient.isActive, "Y", "N")

                strParam = strParam & schemeId _
                        & "*" & objSchemeClient.AccsID _
                        & "*" & objSchemeClient.Units _
                        & "*" & objSchemeClient.Priority _
                        & "*" & strIsActive & "!"
            Next

            worker.RunWorkerAsync(strParam)
            Return True
        Else
            Return False
        End If


    End Function

    Public Sub DeleteAccountFromScheme(ByVal item As clsMASchemeClient)
        If Not worker.IsBusy Then
            Dim strParam As String
            Dim obj As clsMASchemeClient

            strParam = "WTD=7&P="
            ' Sends "schemeId*AccsID!" and flags the local member. ParseSchemeClients then removes
            ' it from SchemeClients, and from its scheme's list when that list holds the same
            ' object, unless the reply lists it again. Nothing is flagged while the worker is
            ' busy.
            strParam = strParam & item.SchemeID & "*" & item.AccsID & "!"

            obj = Me.GetMA_SchemeClient(item.SchemeID, item.ClnID)
            If obj IsNot Nothing Then
                obj.RemoveMe = True
            End If
            obj = Nothing

            worker.RunWorkerAsync(strParam)
        End If
    End Sub

End Class
