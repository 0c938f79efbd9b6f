' Keeps the client's withdrawal accounts and withdrawal requests in two observable collections,
' filled from one HTTP endpoint through a single BackgroundWorker. A caller sets the query string
' through UpdateWAccounts, UpdateWRequests or StartWorker. worker_DoWork fetches the reply with
' the shared session cookies and picks a parser by the reply's 12-character tag. Each parser
' returns an Integer code (0 success, 1 failure, 2 a separate server-signalled case), which
' worker_AsyncCompleted passes on through WLoaded as a string. Loads are chained: construction
' loads accounts, and each completion may start another load depending on two public flags; logout
' empties both collections.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.IO

Namespace Withdrawal

    Public Class clsWithdrawalData
        Implements INotifyPropertyChanged

#Region "Public vars"
        ''' <summary>
        ''' Backing stores exposed through CollectionR and CollectionA. The parsers update these in
        ''' place, so bound views keep the same instance.
        ''' </summary>
        Private WRequestsCollection As New ObservableCollectionEx(Of clsWithdrawalRequests)
        Private WAccountsCollection As New ObservableCollectionEx(Of clsWithdrawalAccounts)

        ''' <summary>
        ''' One worker serves every request type, so only one HTTP call runs at a time. wParams is
        ''' written just before RunWorkerAsync and read inside worker_DoWork.
        ''' </summary>
        Private worker As New BackgroundWorker
        Private wParams As String = "" '? - parameters

        ''' <summary>
        ''' Checked in worker_AsyncCompleted: when it is 1, the next completion reloads accounts and
        ''' resets it to 0. The error paths in ParseWAccounts and ParseWNUDAcc set it to 0.
        ''' </summary>
        Public flgUpdateAcc As Integer 'If set then Accounts did changed
        ''' <summary>
        ''' When this is 1 and flgUpdateAcc is not 1, the next completion starts a requests load and
        ''' resets this to 0.
        ''' </summary>
        Public flgUpdateRequests As Integer

#End Region

        Public Sub New()
            AddHandler worker.DoWork, AddressOf worker_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted

            flgUpdateRequests = 1 'new one loaded at the first time  onl
            ' Accounts load first. Requests follow from the completion handler because
            ' flgUpdateRequests was set just above.
            UpdateWAccounts()
            ' On logout StopWork empties both collections; the worker is not cancelled.
            AddHandler Globals.DeltaEvents.LogOutEvent, AddressOf StopWork
        End Sub

        Public Sub StopWork()
            WAccountsCollection.Clear()
            WRequestsCollection.Clear()
        End Sub
#Region "IO worker"
        Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

            Dim objHttpReq As HttpWebRequest
            Dim objHttpResp As HttpWebResponse = Nothing
            Dim objStreamReader As StreamReader = Nothing
            Dim strResponse As String

            Dim strPrefix As String = ""
            Dim strSuffix As String = ""

            Try
                ' The URL is the server base, then the withdrawal path, then the query string in
                ' wParams (for example '?W=1' for accounts). The shared cookie container carries
                ' the logged-in session.
                objHttpReq = HttpWebRequest.Create(Globals.strURLServer + Globals.URL_Withdrawal & wParams)
                objHttpReq.CookieContainer = Globals.CookieContainer
                objHttpResp = objHttpReq.GetResponse()
                objStreamReader = New StreamReader(objHttpResp.GetResponseStream)

                strResponse = objStreamReader.ReadToEnd()
                objHttpResp.Close()
                objStreamReader.Close()

                ' Every reply is framed as a 12-character type tag, a payload and the 6-character
                ' '*endp*' marker. The tag alone selects the parser, whatever query was sent.
                strPrefix = Left(strResponse, 12)
                strSuffix = Right(strResponse, 6)

                Select Case strPrefix
                    Case "*WLACC(end)*"

                        ' The parsers return Integer codes that become e.Result. For the three
                        ' tags that end in Return, and for an unrecognised tag, e.Result stays
                        ' Nothing.
                        e.Result = ParseWAccounts(strResponse)
                    Case "*WNACC(end)*"

                        ' Replies to new, update and delete account calls share one parser.
                        ' Passing the matched tag lets that parser re-check the frame.
                        e.Result = ParseWNUDAcc(strResponse, strPrefix)
                    Case "*WUACC(end)*"

                        e.Result = ParseWNUDAcc(strResponse, strPrefix)
                    Case "*WDACC(end)*"

                        e.Result = ParseWNUDAcc(strResponse, strPrefix)
                    Case "*WLREQ(end)*"

                        e.Result = ParseWRequests(strResponse)
                    Case "*WSREQ(end)*"

                        Return
                    Case "*WLOFF(end)*"

                        Return
                    Case "*WCANC(end)*"

                        Return
                End Select

            Catch ex As Exception
                ' Any network or parsing exception leaves e.Result as Nothing, which
                ' worker_AsyncCompleted forwards to WLoaded as a null message.
                WriteToErrorLog("*** clsOrdersData_worker_DoWork: Unexpected error " & ex.Message & ".")
                If objStreamReader IsNot Nothing Then objStreamReader.Close()
                If objHttpResp IsNot Nothing Then objHttpResp.Close()
                e.Result = Nothing
            End Try
        End Sub

        Private Sub worker_AsyncCompleted(sender As System.Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

            ' An Integer code converts to its digits, so 2 becomes "2"; Nothing stays Nothing.
            Dim strResponse As String = CType(e.Result, String) 'Error Message

            ' After every run, views are told to re-read all three collection properties, whatever
            ' type of reply arrived.
            OnPropertyChanged("WAccountsCombo")
            OnPropertyChanged("CollectionA")
            OnPropertyChanged("CollectionR")

            ' At most one follow-up load starts per completion, and accounts take priority. Each
            ' flag is cleared after its call even if the worker did not start.
            If flgUpdateAcc = 1 Then
                UpdateWAccounts()
                flgUpdateAcc = 0
            ElseIf flgUpdateRequests = 1 Then
                UpdateWRequests()
                flgUpdateRequests = 0
            End If
            ' Raised last, after any follow-up load has been started, so subscribers get this
            ' run's code while the next run may already be in progress.
            RaiseEvent WLoaded(strResponse)

        End Sub
#End Region

#Region "Parse worker result"
        ''' <summary>
        ''' Returns 0 on success or an empty payload, and 1 on bad framing, a server error or any
        ''' runtime error. Requests are merged by ID: existing items are updated in place, new IDs
        ''' are appended, and IDs missing from the reply stay in the collection.
        ''' </summary>
        Private Function ParseWRequests(strResponse As String) As Integer

            Dim arrOrdersDetails() As String
            Dim arrOrderParams() As String
            Dim i As Integer = 0
            Dim intTotalOrders As Integer = 0

            Dim strPrefix As String = ""
            Dim strSuffix As String = ""

            Dim strRequestID As String = ""

            On Error GoTo L0
            strPrefix = Left(strResponse, 12)
            strSuffix = Right(strResponse, 6)

            ' The frame must start with the requests tag and end with '*endp*'. A frame whose
            ' whole payload is '*ERR:L*' counts as failure.
            If strPrefix <> "*WLREQ(end)*" Or strSuffix <> "*endp*" Or strResponse = "*WLREQ(end)**ERR:L**endp*" Then
                Return 1
            End If

            ' Strips the 12-character tag and the 6-character suffix. For '*WLREQ(end)*abc*endp*'
            ' (21 characters), Mid$ from position 13 for 21 - 18 = 3 characters gives 'abc'.
            strResponse = Mid$(strResponse, 13, strResponse.Length - 18)

            ' An empty payload means no requests. The collection is left untouched rather than
            ' cleared.
            If strResponse.Length = 0 Then
                Return 0
            End If

            If Left(strResponse, 7) = "*ERROR*" Then
                Return 1
            End If

            Dim oItem As clsWithdrawalRequests
            If strPrefix = "*WLREQ(end)*" Then
                ' Records are separated by '!' and fields by '#'. A trailing '!' leaves an empty
                ' last element, which the check below drops: for 'a!b!', Split gives three
                ' elements and the loop covers indices 0 and 1.
                arrOrdersDetails = Split(strResponse, "!")
                intTotalOrders = arrOrdersDetails.Length - 1

                'Fixed in order connection closed only by packend token
                If arrOrdersDetails(intTotalOrders) = "" Then
                    intTotalOrders -= 1
                End If

                For i = 0 To intTotalOrders
                    ' Fields 0 to 9 are read by position. A record with fewer than 10 fields, or a
                    ' non-numeric status, account or OID field, raises an error that jumps to L0
                    ' and returns 1, with earlier records already applied.
                    arrOrderParams = arrOrdersDetails(i).Split("#"c)
                    strRequestID = arrOrderParams(0)
                    oItem = GetWRequestItem(strRequestID)

                    If oItem Is Nothing Then
                        oItem = New clsWithdrawalRequests

                        oItem.wRequestID = strRequestID
                        WRequestsCollection.Add(oItem)
                    End If

                    Dim strAmount As String
                    strAmount = calc.Srv2LocDbl(arrOrderParams(1))
                    oItem.Amount = strAmount
                    oItem.SpotDate = calc.Srv2LocDT(arrOrderParams(2))
                    oItem.intStatus = CInt(arrOrderParams(3))
                    oItem.AppAccID = CInt(arrOrderParams(4))
                    oItem.AppOID = CInt(arrOrderParams(5))
                    oItem.AppNote = arrOrderParams(6)
                    oItem.AccOff = arrOrderParams(7)
                    oItem.CurrOrTown = arrOrderParams(8)
                    oItem.AppBName = arrOrderParams(9)


                Next i

            End If

' A normal run also falls through to this label, with Err.Number 0, and returns 0.
L0:
            If Err.Number <> 0 Then
                ParseWRequests = 1
                WriteToErrorLog("*** ParseWRequests: Unexpected error #" & Err.Number & " " & Err.Description & ".")
                Err.Clear()
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Rebuilds the accounts list from scratch. Returns 0 on success or an empty payload (which
        ''' empties the list), 1 on bad framing, '*ERROR*' or a runtime error, and 2 when the
        ''' payload starts with '*ERRORVA*'.
        ''' </summary>
        Private Function ParseWAccounts(strResponse As String) As Integer

            Dim arrOrdersDetails() As String
            Dim arrOrderParams() As String
            Dim i As Integer = 0
            Dim intTotalOrders As Integer = 0

            Dim strPrefix As String = ""
            Dim strSuffix As String = ""

            Dim strAccID As String = ""

            On Error GoTo L0

            strPrefix = Left(strResponse, 12)
            strSuffix = Right(strResponse, 6)

            If strPrefix <> "*WLACC(end)*" Or strSuffix <> "*endp*" Or strResponse = "*WLACC(end)**ERR:L**endp*" Then
                Return 1
            End If

            strResponse = Mid$(strResponse, 13, strResponse.Length - 18)

            If strResponse.Length = 0 Then
                WAccountsCollection.Clear()
                Return 0
            End If


            If Left(strResponse, 7) = "*ERROR*" Then
                Return 1
            End If

            ' '*ERRORVA*' is not caught by the check above, because its first 7 characters are
            ' '*ERRORV', not '*ERROR*'.
            If Left(strResponse, 9) = "*ERRORVA*" Then
                Return 2
            End If

            ' The list is cleared before parsing, so accounts missing from the reply disappear.
            ' The ID lookup below finds an item only when the same ID appears twice in one reply;
            ' the later record then overwrites the earlier one's fields.
            WAccountsCollection.Clear()
            Dim oItem As clsWithdrawalAccounts

            arrOrdersDetails = Split(strResponse, "!")
            intTotalOrders = arrOrdersDetails.Length - 1

            'Fixed in order connection closed only by packend token
            If arrOrdersDetails(intTotalOrders) = "" Then
                intTotalOrders -= 1
            End If

            ' Six fields per record. A shorter record raises an error after the list has already
            ' been cleared and partly refilled.
            For i = 0 To intTotalOrders
                arrOrderParams = arrOrdersDetails(i).Split("#"c)
                strAccID = arrOrderParams(0)
                oItem = GetWAccountItem(strAccID)

                If oItem Is Nothing Then
                    oItem = New clsWithdrawalAccounts
                    oItem.AccId = strAccID
                    WAccountsCollection.Add(oItem)
                End If

                oItem.AccNum = arrOrderParams(1)
                oItem.AccCurr = arrOrderParams(2)
                oItem.AccBankCode = arrOrderParams(3)
                oItem.AccBankName = arrOrderParams(4)
                oItem.AccSwift = arrOrderParams(5)
            Next i

L0:
            If Err.Number <> 0 Then
                ParseWAccounts = 1
                WriteToErrorLog("*** ParseWAccounts: Unexpected error #" & Err.Number & " " & Err.Description & ".")
                flgUpdateAcc = 0 ' Don't try to reload accounts - we already know they changed
                Err.Clear()

                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Handles replies to new, update and delete account calls. Returns 2 for a negative number
        ''' (payload '-1' gives 2, while '17' gives 0). Returns 0 for an empty, non-negative or
        ''' non-numeric payload, and 1 for bad framing, '*ERROR*' or a runtime error.
        ''' </summary>
        Private Function ParseWNUDAcc(strResponse As String, prefix As String) As Integer

            Dim intRes As Integer = 0
            Dim i As Integer = 0
            Dim intTotalOrders As Integer = 0

            Dim strPrefix As String = ""
            Dim strSuffix As String = ""
            Dim strAccID As String = ""

            On Error GoTo L0

            strPrefix = Left(strResponse, 12)
            strSuffix = Right(strResponse, 6)

            If strPrefix <> prefix Or strSuffix <> "*endp*" Or strResponse = prefix & "*ERR:L**endp*" Then
                Return 1
            End If

            strResponse = Mid$(strResponse, 13, strResponse.Length - 18)

            If strResponse.Length = 0 Then
                Return 0
            End If

            If Left(strResponse, 7) = "*ERROR*" Then
                Return 1
            End If

            If IsNumeric(strResponse) Then
                ' A numeric payload too large for Integer makes CInt fail, which goes to L0 and
                ' returns 1.
                If CInt(strResponse) < 0 Then
                    flgUpdateAcc = 0 ' Don't try to reload accounts - we already know they changed
                    Return 2
                Else
                    Return 0
                End If
            End If

L0:
            If Err.Number <> 0 Then
                ParseWNUDAcc = 1
                WriteToErrorLog("*** ParseWNUDAcc: Unexpected error #" & Err.Number & " " & Err.Description & ".")

                Err.Clear()

                Return 1
            Else
                Return 0
            End If
        End Function

#End Region
#Region "Events"
        Public Event WRequestsLoaded()
        Public Event WAccountsLoaded()
        Public Event WLoaded(strMsg As String)
#End Region
#Region "Validation"
        ''' <summary>
        ''' Checks an IBAN in two passes. The first recomputes the two check digits and compares
        ''' them with characters 3 and 4; the second runs the full mod-97 test, which must leave
        ''' remainder 1. Because of On Error Resume Next, a runtime error does not leave the
        ''' function; execution goes on with the next statement.
        ''' </summary>
        Public Function ValidIBAN(strIBAN As String) As Boolean 'returns true if IBAN is correct

            Dim i As Integer
            Dim intKey As Long
            Dim strKey As String
            Dim strMode As String
            Dim strVal As String
            Dim arrChar(25) As String

            On Error Resume Next
            ' Eliminate spaces
            strIBAN = Replace(strIBAN, " ", "")

            ValidIBAN = False

            ' Create an array with the letters A-Z
            arrChar(0) = "A"
            arrChar(1) = "B"
            arrChar(2) = "C"
            arrChar(3) = "D"
            arrChar(4) = "E"
            arrChar(5) = "F"
            arrChar(6) = "G"
            arrChar(7) = "H"
            arrChar(8) = "I"
            arrChar(9) = "J"
            arrChar(10) = "K"
            arrChar(11) = "L"
            arrChar(12) = "M"
            arrChar(13) = "N"
            arrChar(14) = "O"
            arrChar(15) = "P"
            arrChar(16) = "Q"
            arrChar(17) = "R"
            arrChar(18) = "S"
            arrChar(19) = "T"
            arrChar(20) = "U"
            arrChar(21) = "V"
            arrChar(22) = "W"
            arrChar(23) = "X"
            arrChar(24) = "Y"
            arrChar(25) = "Z"

            ' Inputs shorter than 12 characters, after spaces are removed, are rejected.
            If Len(strIBAN) < 12 Then
                Exit Function
            End If

            ' Check for invalid characters
            For i = 1 To Len(strIBAN)

                ' Only digits and upper-case letters pass, so lower-case input is rejected rather
                ' than converted.
                If InStr(1, "01234567890ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(strIBAN, i, 1)) = 0 Then
                    Exit Function
                End If
            Next i

            ' First verify the first two digits (2.8.2 IBAN)
            strKey = Mid(strIBAN, 3, 2)
            ' Rearranges the value as characters 5 onward, then the first two characters, then
            ' '00' in place of the check digits, so the expected digits can be computed.
            strMode = Mid(strIBAN, 5) & Left(strIBAN, 2) & "00"

            ' Each letter becomes its index plus 10, so A becomes 10 and Z becomes 35, leaving a
            ' string of digits only.
            For i = 0 To UBound(arrChar)

                ' Replace characters with numbers from 10 to 35
                strMode = Replace(strMode, arrChar(i), CStr(i + 10))
            Next i

            ' Find remainder of module 97
            Do While Len(strMode) >= 3 Or strMode >= "97"

                ' The loop runs while three or more digits remain, or while a two-character string
                ' compares as at least '97'. A leading zero is dropped instead of being reduced.
                If Mid(strMode, 1, 1) = "0" Then

                    ' remove leading 0
                    strMode = Mid(strMode, 2)
                Else
                    ' The number is too long for a Long, so the remainder is taken piecewise: up
                    ' to six leading digits are reduced mod 97 and the remainder is put back in
                    ' front of the rest. For '123456789', 123456 Mod 97 = 72 leaves '72789'; then
                    ' 72789 Mod 97 = 39, and the loop stops at '39'.
                    intKey = CLng(Left(strMode, 6)) Mod 97
                    strMode = Mid(strMode, 7)
                    strMode = intKey & strMode
                End If
            Loop

            ' The expected check digits are 98 minus the remainder, padded to two digits:
            ' remainder 39 gives '59', and remainder 90 gives '08'.
            intKey = 98 - CLng(strMode)
            If intKey < 10 Then
                strMode = "0" & intKey
            Else
                strMode = CStr(intKey)
            End If

            If strMode <> strKey Then
                Exit Function
            End If

            ' Move Landcode and checkdigits to the end
            strMode = Mid(strIBAN, 5) & Left(strIBAN, 4)
            ' The second pass uses the real check digits moved to the end; a valid IBAN leaves
            ' remainder 1 after the same piecewise reduction.
            strKey = ""

            For i = 0 To UBound(arrChar)

                ' Replace characters with numbers from 10 to 35
                strMode = Replace(strMode, arrChar(i), CStr(i + 10))
            Next i

            ' Find remainder of module 97
            Do While Len(strMode) >= 3 Or strMode >= "97"

                If Mid(strMode, 1, 1) = "0" Then

                    ' remove leading 0
                    strMode = Mid(strMode, 2)
                Else
                    strKey = Left(strMode, 6)
                    strMode = Mid(strMode, 7)
                    intKey = CLng(strKey) Mod 97
                    strMode = intKey & strMode
                End If
            Loop

            ' When remainder = 1 then IBAN check disgit is OK
            If CLng(strMode) = 1 Then
                ValidIBAN = True
            Else
                ValidIBAN = False
            End If

        End Function
#End Region

#Region "Getters"

        ''' <summary>
        ''' Linear search by ID that returns the first match in collection order, or Nothing. The
        ''' query is copied into a new collection only so it can be counted and indexed.
        ''' </summary>
        Public Function GetWRequestItem(wRequestID As String) As clsWithdrawalRequests

            Dim oWAccount = From wr In WRequestsCollection Where wr.wRequestID = wRequestID
            Dim oObCollec As New ObservableCollection(Of clsWithdrawalRequests)(oWAccount)

            If oObCollec.Count = 0 Then
                Return Nothing
            Else
                Return oObCollec(0)
            End If

        End Function

        ''' <summary>
        ''' Same lookup for accounts, matching AccId as a string.
        ''' </summary>
        Public Function GetWAccountItem(wAccID As String) As clsWithdrawalAccounts

            Dim oWAccount = From wr In WAccountsCollection Where wr.AccId = wAccID
            Dim oObCollec As New ObservableCollection(Of clsWithdrawalAccounts)(oWAccount)

            If oObCollec.Count = 0 Then
                Return Nothing
            Else
                Return oObCollec(0)
            End If

        End Function

#End Region
#Region "7. Withdrawal collections with Get/Set"

        ''' <summary>
        ''' The setters replace the backing collection without raising PropertyChanged. Bound views
        ''' see the change only when the next worker completion announces CollectionR and
        ''' CollectionA.
        ''' </summary>
        Public Property CollectionR As ObservableCollection(Of clsWithdrawalRequests)
            Get
                Return WRequestsCollection
            End Get
            Set(value As ObservableCollection(Of clsWithdrawalRequests))
                WRequestsCollection = value
            End Set
        End Property

        Public Property CollectionA As ObservableCollection(Of clsWithdrawalAccounts)
            Get
                Return WAccountsCollection
            End Get
            Set(value As ObservableCollection(Of clsWithdrawalAccounts))
                WAccountsCollection = value
            End Set
        End Property

        ''' <summary>
        ''' A deferred query that is re-evaluated over the current accounts on each enumeration,
        ''' leaving out any entry whose AccId is '0'.
        ''' </summary>
        Public ReadOnly Property WAccountsCombo As IEnumerable(Of clsWithdrawalAccounts)
            Get
                Return From item In CollectionA Where item.AccId <> "0"
            End Get
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' If the worker is busy, the call is dropped, not queued. '?W=9' is the query string sent
        ''' for the requests list.
        ''' </summary>
        Public Sub UpdateWRequests()
            If Not worker.IsBusy Then
                wParams = "?W=9"
                worker.RunWorkerAsync()
            End If

        End Sub


        ''' <summary>
        ''' '?W=1' fetches the accounts list. Like the other starters, this does nothing while a run
        ''' is in progress.
        ''' </summary>
        Public Sub UpdateWAccounts()
            If Not worker.IsBusy Then
                wParams = "?W=1"
                worker.RunWorkerAsync()
            End If

        End Sub

        ''' <summary>
        ''' Sends a caller-built query string. How the reply is handled depends on its tag in
        ''' worker_DoWork, not on this parameter.
        ''' </summary>
        Public Sub StartWorker(strParam As String)
            If Not worker.IsBusy Then
                wParams = strParam
                worker.RunWorkerAsync()
            End If
        End Sub

#End Region

#Region "INotifyProperty"
        ''' <summary>
        ''' Handler exceptions are caught and discarded, so a failing subscriber does not break
        ''' worker_AsyncCompleted.
        ''' </summary>
        Protected Sub OnPropertyChanged(name As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Catch ex As Exception

            End Try
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler _
           Implements INotifyPropertyChanged.PropertyChanged
#End Region

    End Class
End Namespace
