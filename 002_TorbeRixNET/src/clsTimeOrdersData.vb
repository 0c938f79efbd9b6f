Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' The timed (GAT) orders of the client, Globals.oGATOrdersData: loaded from URL_GATOrders, after
''' the first load only the records changed since the last time stamp.
''' </summary>
Public Class clsTimeOrdersData
    Public ReadOnly Property Collection As New ObservableCollectionEx(Of clsTimeOrders)
    Public Event OrdersLoaded()

    Private WithEvents worker As New BackgroundWorker

    Public Sub New()
        AddHandler Globals.DeltaEvents.LogOutEvent, Sub()
                                                       Collection.Clear()
                                                       Globals.oClnPrms.strGATOrdTS = ""
                                                   End Sub
    End Sub

    ''' <summary>
    ''' Nothing when no order has this ID.
    ''' </summary>
    Public Function GetOrdItem(ByVal lngOrdID As Long) As clsTimeOrders
        Return Collection.FirstOrDefault(Function(ord As clsTimeOrders) ord.lngOrdID = lngOrdID)
    End Function

    ''' <summary>
    ''' Calls made while a load is running are dropped.
    ''' </summary>
    Public Sub UpdateOrders()
        ' Builds the URL from the current time-stamp cursor. A call made while the worker is busy
        ' is dropped, not queued, so changes that come in during a running load are only seen on
        ' the next call.
        If Not worker.IsBusy Then worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_GATOrders & "?TS=" & Globals.oClnPrms.strGATOrdTS)
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
        Try
            ' e.Argument is the URL string passed by UpdateOrders.
            Dim request As HttpWebRequest = WebRequest.Create(CStr(e.Argument))
            request.CookieContainer = Globals.CookieContainer
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                ' The dispatcher Invoke blocks this worker thread until ParseOrders has finished
                ' on the UI thread.
                Dim strResponse As String = reader.ReadToEnd()
                ' The list is bound to a grid, so it changes on the UI thread only.
                Application.Current.Dispatcher.Invoke(Sub() e.Result = ParseOrders(strResponse))
            End Using
        Catch ex As Exception
            ' If the request or read fails, e.Result stays Nothing. OrdersLoaded is still raised
            ' on completion.
            WriteToErrorLog("*** clsTimeOrdersData_worker_DoWork: Unexpected error " & ex.Message & ".")
        End Try
    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        ' Raised after every run, whether the parse succeeded, failed or never happened. Handlers
        ' therefore cannot tell the outcome from the event alone.
        RaiseEvent OrdersLoaded()
    End Sub

    ''' <summary>
    ''' "*ORDRS(end)*" records, "!"-separated, with the "#" fields of clsOrdersData (an optional
    ''' last "PAGES" element is skipped). Note types 2 and 3 remove an order.
    ''' </summary>
    Private Function ParseOrders(ByVal strResponse As String) As Integer
        ' The reply must start with the 12-character "*ORDRS(end)*" and end with the 6-character
        ' "*endp*". The "*ERR:L*" body counts as an interrupted session too.
        If Left(strResponse, 12) <> "*ORDRS(end)*" OrElse Right(strResponse, 6) <> "*endp*" OrElse strResponse = "*ORDRS(end)**ERR:L**endp*" Then Return DTError.SessionInterrupted
        ' Mid is 1-based, so it starts after the header and takes the length minus 18 (12 + 6).
        ' For example, "*ORDRS(end)*A!B*endp*" (21 chars) gives "A!B", and the empty reply
        ' "*ORDRS(end)**endp*" gives "".
        strResponse = Mid(strResponse, 13, strResponse.Length - 18)
        If Left(strResponse, 7) = "*ERROR*" Then Return DTError.SystemError

        Try
            For Each record As String In strResponse.Split("!"c)
                ' An empty body or a trailing "!" yields empty records, which are skipped. An
                ' empty reply therefore returns 0 without touching the list.
                If record = "" OrElse record.StartsWith("PAGES") Then Continue For
                Dim arr() As String = record.Split("#"c)
                ' The lookup comes before the note-type check, so both removal and update use the
                ' same existing item.
                Dim ord As clsTimeOrders = GetOrdItem(CLng(arr(clsOrdersData.ORD_ID)))
                Dim noteType As Integer = CInt(arr(clsOrdersData.ORD_NOTE_TYPE))
                ' A removal for an ID that is not in the list is ignored.
                If noteType = 2 Or noteType = 3 Then
                    If ord IsNot Nothing Then Collection.Remove(ord)
                    Continue For
                End If
                ' A new order is added with only its ID. The assignments below fill it exactly as
                ' they refresh an existing one.
                If ord Is Nothing Then
                    ord = New clsTimeOrders With {.lngOrdID = CLng(arr(clsOrdersData.ORD_ID))}
                    Collection.Add(ord)
                End If
                ' Every field is overwritten from the record. A conversion failure here jumps to
                ' the Catch, so the records before it stay applied and the rest of the reply is
                ' not read.
                ord.dtOrdDate = calc.Srv2LocDT(arr(clsOrdersData.ORD_DATE))
                ord.dtOrdPlaceDate = calc.Srv2LocDT(arr(clsOrdersData.ORD_PLACE_DATE))
                ord.OrdStatus = CInt(arr(clsOrdersData.ORD_STATUS))
                ord.lngOrdInstID = CLng(arr(clsOrdersData.ORD_INSTR_ID))
                ord.dblOrdCount = calc.Srv2LocDbl(arr(clsOrdersData.ORD_COUNT))
                ord.dblOrdPrice = calc.Srv2LocDbl(arr(clsOrdersData.ORD_PRICE))
                ord.strOrdBuySell = arr(clsOrdersData.ORD_BUY_SELL)
                ord.intOrdValidity = CInt(arr(clsOrdersData.ORD_VALIDITY))
                ord.dblOrdPriceReq1 = calc.Srv2LocDbl(arr(clsOrdersData.ORD_PRICE_REQ1))
                ord.dblOrdPriceReq2 = calc.Srv2LocDbl(arr(clsOrdersData.ORD_PRICE_REQ2))
                ord.intOrdType = CInt(arr(clsOrdersData.ORD_TYPE))
                ord.strInstDispCode = arr(clsOrdersData.INST_DISP_CODE)
                ord.intKind = CInt(arr(clsOrdersData.INST_KIND))
                ord.strInstName = arr(clsOrdersData.INST_NAME)
                ord.intInstRound = CInt(arr(clsOrdersData.INST_ROUND))
                ord.strOrdTS = arr(clsOrdersData.ORD_TS)
                ord.InstSBSize = CInt(arr(clsOrdersData.ORD_SBSIZE))
                ' Time stamps compare as strings; the greatest one is the next cursor.
                If Globals.oClnPrms.strGATOrdTS < ord.strOrdTS Then Globals.oClnPrms.strGATOrdTS = ord.strOrdTS
            Next
        Catch ex As Exception
            WriteToErrorLog("*** clsTimeOrdersData.ParseOrders: " & ex.Message)
            ' Returns -3 on a bad record, 0 on success, or a DTError for a bad envelope.
            Return -3
        End Try
        Return 0
    End Function
End Class
