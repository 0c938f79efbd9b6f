' Keeps a client-side tree of conditional orders and a plain list of orders in step with the
' server over HTTP, and exposes them for data binding through INotifyPropertyChanged. Public load,
' save and remove calls build a request URL into _strURL and start one BackgroundWorker with an
' action code. DoWork fetches the text and hands it to the matching parser, which rewrites the
' flat collCondOrders list or collOrders; after a tree load the completion handler rebuilds the
' tree under ConditionalOrdersCollection. Only one request runs at a time: while the worker is
' busy, every starter returns a busy code and nothing is queued. Status updates and position
' changes from global objects trigger reloads or notifications until Destroy unsubscribes, and
' copy and route modes mark nodes, with copy mode computing per-node paste locks.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Threading

Public Class clsConditionalOrdersModel
    Implements INotifyPropertyChanged

    ' structure of responce from ordrs.pmvc w/o header and footer
    Private Const ORD_ID As Integer = 1
    ''' <summary>
    ''' Column positions within one "#"-separated row of the conditional-order list; field 0, before
    ''' the first "#", is never read by ParsGetCondOrders.
    ''' </summary>
    Private Const ORD_PRICE_REQ1 As Integer = 2
    Private Const ORD_PRICE_REQ2 As Integer = 3

    Private Const ORD_STATUS As Integer = 4
    Private Const ORD_DATE As Integer = 5
    Private Const ORD_PLACE_DATE As Integer = 6
    Private Const ORD_TYPE As Integer = 7
    Private Const ORD_BUY_SELL As Integer = 8
    Private Const ORD_PARENT_ID As Integer = 9
    Private Const ORD_COUNT As Integer = 10
    Private Const ORD_INSTR_ID As Integer = 11
    ''' <summary>
    ''' ORD_EXE_ID's value 12 also serves as the header length in the Pars functions, since every
    ''' header such as "*LCOND(end)*" is 12 characters. ORD_ROOT_ID, ORD_INST_DCODE and
    ''' ORD_INST_SB_SIZE are reused as a Mid start and as column indices in ParsGetOrders, so
    ''' changing a value here changes those uses as well.
    ''' </summary>
    Private Const ORD_EXE_ID As Integer = 12
    Private Const ORD_ROOT_ID As Integer = 13
    Private Const ORD_INST_DCODE As Integer = 14
    Private Const ORD_INST_SB_SIZE As Integer = 15

    ''' <summary>
    ''' Request URL for the next worker run; each starter writes it just before RunWorkerAsync and
    ''' DoWork reads it, and no starter writes it while IsBusy is true.
    ''' </summary>
    Private _strURL As String = ""
    ''' <summary>
    ''' True from the start of SaveOrders until the worker completes or an early exit in SaveOrders
    ''' resets it.
    ''' </summary>
    Private _isSavingOrders As Boolean
    Private _copyModeActive As Boolean
    ''' <summary>
    ''' The single worker behind every server request; its argument is the action code (-1 remove, 0
    ''' load tree, 1 add, 2 order list) that DoWork uses to pick a parser.
    ''' </summary>
    Private workerCondOrdrs As New BackgroundWorker
    ''' <summary>
    ''' Kept in a field so Destroy can remove the same delegate instance that New added; a fresh
    ''' lambda there would not match.
    ''' </summary>
    Private positionsChangedHandler As EventHandler
    ''' <summary>
    ''' Flat working list of conditional orders, filled by the parsers and by SaveOrders and
    ''' RemoveCondOrd, separate from the tree exposed through ConditionalOrdersCollection.
    ''' </summary>
    Private collCondOrders As New ObservableCollection(Of clsConditionalOrder)
    ''' <summary>
    ''' Plain orders from the GLO requests, parsed by ParsGetOrders and exposed as OrdersCollection.
    ''' </summary>
    Private collOrders As New ObservableCollectionEx(Of clsOrder)
    ''' <summary>
    ''' Node being copied while CopyModeActive is true; CheckAllowPaste tests every other node
    ''' against this node's Price1 and order type.
    ''' </summary>
    Private copyModeRootOrder As clsConditionalOrder
    ''' <summary>
    ''' Set from the tree root's instrument after a load, or from LoadAttachToOrders.
    ''' </summary>
    Private _rootInstrument As clsInstr
    Private _RouteModeActive As Boolean

    ' event of orders will be loaded
    Public Event OrdersLoaded()

    Public Sub New()


        ' The tree collection is created once here; loads clear and refill this same instance
        ' rather than replacing it.
        ConditionalOrdersCollection = New ObservableCollectionEx(Of clsConditionalOrder)

        Dim o As clsConditionalOrder

        o = New clsConditionalOrder

        ' Both worker handlers are wired once; the Load overload with a callback and LoadLast may
        ' add extra RunWorkerCompleted handlers later.
        AddHandler workerCondOrdrs.DoWork, AddressOf workerCondOrdrs_DoWork
        AddHandler workerCondOrdrs.RunWorkerCompleted, AddressOf workerCondOrdrs_AsyncCompleted

        ' Subscriptions to global publishers; Destroy removes both.
        AddHandler Globals.oNewOrdsData.OrderStatusUpdated, AddressOf newOrdsData_OrderStatusUpdatedEvent


        ' Position updates only change computed properties, so the handler just raises
        ' notifications for the two that read position data.
        positionsChangedHandler = Sub()
                                      OnPropertyChanged("CurrentPosition")
                                      OnPropertyChanged("BestExecProfit")
                                  End Sub
        AddHandler Globals.DeltaEvents.PositionsChanged, positionsChangedHandler
    End Sub

    ''' <summary>
    ''' parsing of GetCondOrders-command responce
    ''' </summary>
    ''' <param name="strResponse">command responce</param>
    ''' <returns>0 - if no error, not zero - error code</returns>
    ''' <remarks></remarks>
    Private Function ParsGetCondOrders(ByVal strResponse As String) As Integer
        ' Expects a 12-character "*LCOND(end)*" header, rows separated by "!", and a 6-character
        ' "*endp*" footer. Each row is split on "#", and its columns, placed by the ORD_
        ' constants, are copied into a clsConditionalOrder in collCondOrders, which is marked
        ' IsSaved because it came from the server. A bad frame returns -28 and a server "*ERROR*"
        ' body returns -30; DoWork stops before setting Result on any non-zero value, so no tree
        ' is rebuilt.
        Dim arrStr() As String
        Dim arrStrOrd() As String
        Dim arrStrPrice() As String
        Dim errnum As DTError = DTError.NoError
        Dim cnt As Integer = 0
        Dim cnt1 As Integer = 0
        Dim intErrCode As Integer = 0
        Dim cntdigs As Integer
        Dim o As clsConditionalOrder
        Dim ordID As Long
        Dim strFixMsg As String = ""
        Try
            ' The "*LCOND(end)*ERR:L*endp*" text has a valid frame but is rejected too; VB Or
            ' evaluates all three tests.
            If Left(strResponse, ORD_EXE_ID) <> "*LCOND(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*LCOND(end)*ERR:L*endp*" Then
                intErrCode = -28 ' incorrect responce from server (instruments data)
                Return intErrCode
            End If
            ' Strips header and footer: a 30-character response keeps its middle 12 characters (30
            ' - 12 = 18, then 18 - 6 = 12).
            strResponse = Right(strResponse, strResponse.Length - ORD_EXE_ID)
            strResponse = Left(strResponse, strResponse.Length - 6)
            ' if no errors in responce 
            If Left(strResponse, 7) = "*ERROR*" Then
                intErrCode = -30
                Return intErrCode
            End If


            ' The flat list is rebuilt from scratch on each load; the tree is rebuilt from it
            ' later in workerCondOrdrs_AsyncCompleted.
            collCondOrders.Clear()

            ' split responce on lines (each line - instrument description)
            arrStr = strResponse.Split(CChar("!"))
            cnt1 = arrStr.Length - 1
            ' Element 0, the text before the first "!", is skipped; rows start at index 1.
            cnt = 1
            ' loop through each instrument
            Do While cnt <= cnt1
                ' split instrument descriptor on values
                arrStrOrd = arrStr(cnt).Split(CChar("#"))

                ' Implicit string-to-Long conversion; a non-numeric field throws and ends parsing
                ' in the Catch.
                ordID = arrStrOrd(ORD_ID)

                ' Because the list was just cleared, a match here only happens for an ID repeated
                ' in this same response, which then updates the earlier entry instead of adding a
                ' second one.
                o = GetOrdItem(ordID)

                If o Is Nothing Then
                    o = New clsConditionalOrder
                    o.CondOrderProp.OrderID = ordID
                    collCondOrders.Add(o)
                End If

                ' Prices and dates go through the calc server-to-local converters; status, type
                ' and side are cast from their integer codes.
                o.CondOrderProp.Price1 = calc.Srv2LocDbl(arrStrOrd(ORD_PRICE_REQ1))
                o.CondOrderProp.Price2 = calc.Srv2LocDbl(arrStrOrd(ORD_PRICE_REQ2))
                o.CondOrderProp.Status = CType(CInt(arrStrOrd(ORD_STATUS)), OrdStatus)
                o.CondOrderProp.OrdDate = calc.Srv2LocDT(arrStrOrd(ORD_DATE))
                o.CondOrderProp.OrdPlaceDate = calc.Srv2LocDT(arrStrOrd(ORD_PLACE_DATE))
                o.CondOrderProp.OrderType = CType(CInt(arrStrOrd(ORD_TYPE)), OrdType)
                o.CondOrderProp.OrdBuySell = CType(CInt(arrStrOrd(ORD_BUY_SELL)), BuySell)
                o.CondOrderProp.ParentID = CLng(arrStrOrd(ORD_PARENT_ID))
                o.CondOrderProp.Count = CLng(arrStrOrd(ORD_COUNT))
                o.CondOrderProp.OrdInstrID = CLng(arrStrOrd(ORD_INSTR_ID))
                o.CondOrderProp.OrdIDExe = CLng(arrStrOrd(ORD_EXE_ID))
                o.CondOrderProp.RootOrdID = CLng(arrStrOrd(ORD_ROOT_ID))
                o.CondOrderProp.DispCode = arrStrOrd(ORD_INST_DCODE)
                o.CondOrderProp.InstSBSize = CInt(CLng(arrStrOrd(ORD_INST_SB_SIZE)))

                ' IsSaved marks server-side state; IsAllSaved and SaveOrders use it to tell new
                ' nodes from stored ones.
                o.CondOrderProp.IsSaved = True

                cnt += 1
            Loop
        Catch ex As Exception
            intErrCode = -3
            Util1.WriteToErrorLog("*** ParsInstr:Unexpected error occurre while quote data pasing." & ex.Message)
        End Try

        Return 0
    End Function


    ''' <summary>
    ''' parsing of AddCondOrders-command responce
    ''' </summary>
    ''' <param name="strResponse">command responce</param>
    ''' <returns>0 - if no error, not zero - error code</returns>
    ''' <remarks></remarks>
    Private Function ParsAddCondOrders(ByVal strResponse As String) As Integer
        ' Parses the reply to SaveOrders: the same 12-character header ("*ACOND(end)*") and
        ' "*endp*" footer, then rows "orderID#treeID" after the first "!". Each row is matched to
        ' its node by the TreeID that SaveOrders sent, so the server's order ID lands on the right
        ' node without reloading the tree.
        Dim arrStr() As String
        Dim arrStrOrd() As String
        Dim arrStrPrice() As String
        Dim errnum As DTError = DTError.NoError
        Dim cnt As Integer = 0
        Dim cnt1 As Integer = 0
        Dim intErrCode As Integer = 0
        Dim cntdigs As Integer
        Dim o As clsConditionalOrder
        Dim ordID As Long
        Dim strFixMsg As String = ""
        Dim condTreeID As Long

        Try
            If Left(strResponse, ORD_EXE_ID) <> "*ACOND(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*ACOND(end)*ERR:L*endp*" Then
                intErrCode = -28 ' incorrect responce from server (instruments data)
                Return intErrCode
            End If

            strResponse = Right(strResponse, strResponse.Length - ORD_EXE_ID)
            strResponse = Left(strResponse, strResponse.Length - 6)
            ' if no errors in responce 
            If Left(strResponse, 7) = "*ERROR*" Then
                intErrCode = -30
                Return intErrCode
            End If

            ' split responce on lines (each line - instrument description)
            arrStr = strResponse.Split(CChar("!"))
            cnt1 = arrStr.Length - 1
            cnt = 1
            ' loop through each instrument

            Do While cnt <= cnt1
                ' split instrument descriptor on values
                arrStrOrd = arrStr(cnt).Split(CChar("#"))
                ' A "NO" tree field means the row carries no mapping and is skipped.
                If arrStrOrd(1) <> "NO" Then
                    ordID = arrStrOrd(0)
                    condTreeID = arrStrOrd(1)

                    ' Get Wpf instr based on treeId
                    o = getCondOrdByTreeID(condTreeID)

                    If o IsNot Nothing Then
                        ' update orders ids
                        o.CondOrderProp.OrderID = ordID

                        ' A positive ID means stored and requested; -1 means stored but not sent.
                        ' Any other value, 0 or below -1, only overwrites OrderID and leaves
                        ' IsSaved and Status as they were.
                        If ordID > 0 Then
                            o.CondOrderProp.IsSaved = True
                            o.CondOrderProp.Status = OrdStatus.Requested
                        ElseIf ordID = -1 Then
                            o.CondOrderProp.IsSaved = True
                            o.CondOrderProp.Status = OrdStatus.NotSent
                        End If
                    End If

                End If
                cnt += 1
            Loop

            ' Recalculates from the root once the new IDs and statuses are in place.
            MakeCalculations()


        Catch ex As Exception
            intErrCode = -3
            Util1.WriteToErrorLog("*** ParsAddCondOrders:Unexpected error occurre while quote data pasing." & ex.Message)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' parsing of RemoveCondOrders-command responce
    ''' </summary>
    ''' <param name="strResponse">command responce</param>
    ''' <returns>0 - if no error, not zero - error code</returns>
    ''' <remarks></remarks>
    Private Function ParsRemoveCondOrders(ByVal strResponse As String) As Integer
        ' Parses the reply to RemoveCondOrd: after the "*RCOND(end)*" header, each "!" row is a
        ' bare order ID. Matching nodes in collCondOrders, which RemoveCondOrd filled with the
        ' removed subtree, get DeleteMe and leave the list; IDs not found are ignored.
        Dim arrStr() As String
        Dim errnum As DTError = DTError.NoError
        Dim cnt As Integer = 0
        Dim cnt1 As Integer = 0
        Dim intErrCode As Integer = 0
        Dim cntdigs As Integer
        Dim o As clsConditionalOrder
        Dim ordID As Long
        Dim strFixMsg As String = ""

        Try
            If Left(strResponse, ORD_EXE_ID) <> "*RCOND(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*RCOND(end)*ERR:L*endp*" Then
                intErrCode = -28 ' incorrect responce from server (instruments data)
                Return intErrCode
            End If

            strResponse = Right(strResponse, strResponse.Length - ORD_EXE_ID)
            strResponse = Left(strResponse, strResponse.Length - 6)
            ' if no errors in responce 
            If Left(strResponse, 7) = "*ERROR*" Then
                intErrCode = -30
                Return intErrCode
            End If

            ' split responce on lines (each line - instrument description)
            arrStr = strResponse.Split(CChar("!"))
            cnt1 = arrStr.Length - 1
            cnt = 1
            ' loop through each instrument

            Do While cnt <= cnt1

                ordID = arrStr(cnt)

                o = GetOrdItem(ordID)


                If o IsNot Nothing Then

                    o.DeleteMe()
                    collCondOrders.Remove(o)
                End If

                cnt += 1
            Loop

        Catch ex As Exception
            intErrCode = -3
            Util1.WriteToErrorLog("*** ParsRemoveCondOrders:Unexpected error occurre while quote data pasing." & ex.Message)
        End Try

        Return 0
    End Function

    Private Function ParsGetOrders(ByVal strResponse As String, Optional returnOrderID As Boolean = False) As Long
        ' Fills collOrders from an "*ORDRS(end)*" reply; a "*CHECK(end)*" reply passes the checks
        ' and clears the list but adds nothing. Returns 0 on success or an empty body, and 1 on a
        ' bad frame, an "*ERROR*" body or any runtime error. With returnOrderID set, it returns
        ' the order ID of the first kept row right after filling it.
        Dim arrStr() As String
        Dim arrStrOrd() As String
        Dim intCount1 As Integer = 0
        Dim intCount2 As Integer = 0
        Dim order As clsOrder
        Dim lngOrdID As Long
        Dim intInstID As Integer
        Dim strResp As String = ""
        Dim strRow As String = ""
        Dim strEnd As String = ""

        strResp = ""
        strRow = ""
        strEnd = ""
        intCount1 = 0
        intCount2 = 0

        ' Any runtime failure, such as a short row or a bad number, jumps to ParseError, which
        ' logs it and returns 1.
        On Error GoTo ParseError
        strResp = Left(strResponse, ORD_EXE_ID)
        strEnd = Right(strResponse, 6)
        If (strResp <> "*ORDRS(end)*" And strResp <> "*CHECK(end)*") Or strEnd <> "*endp*" Or (strResponse = "*ORDRS(end)**ERR:L**endp*" Or strResponse = "*CHECK(end)**ERR:L**endp*") Then
            Return 1
        End If

        ' Cleared before the body is checked, so an empty or error body leaves the list empty.
        collOrders.Clear()

        ' Mid is 1-based: starting at 13 skips the 12-character header, and a length of Length -
        ' 18 also drops the 6-character footer.
        strResponse = Mid(strResponse, ORD_ROOT_ID, strResponse.Length - 18)

        If strResponse.Length = 0 Then
            Return 0
        End If

        If Left(strResponse, 7) = "*ERROR*" Then
            Return 1
        End If

        If strResp = "*ORDRS(end)*" Then
            arrStr = Split(strResponse, "!")
            intCount2 = arrStr.Length - 1
            ' A trailing "!" leaves an empty last element, which is dropped; unlike the cond-order
            ' parsers, element 0 is read here.
            If arrStr(intCount2) = "" Then
                intCount2 = intCount2 - 1
            End If

            intCount1 = 0
            Do While intCount1 <= intCount2
                strRow = arrStr(intCount1)
                arrStrOrd = strRow.Split(CChar("#"))
                lngOrdID = arrStrOrd(0)
                ' Column 14 is the note type, also stored in intOrdNoteType; rows with type 2 or 3
                ' are kept out of the list.
                intInstID = CInt(arrStrOrd(ORD_INST_DCODE))

                ' The list was cleared above, so a match only comes from an ID repeated earlier in
                ' this response; a repeated row with note type 2 or 3 removes that earlier entry.
                order = GetCurrentCondOrdItem(lngOrdID)

                If order Is Nothing Then
                    If intInstID = 2 Or intInstID = 3 Then
                        intCount1 = intCount1 + 1
                        Continue Do
                    End If

                    order = New clsOrder()
                    order.lngOrdID = lngOrdID
                    collOrders.Add(order)
                Else
                    If intInstID = 2 Or intInstID = 3 Then
                        collOrders.Remove(order)
                        intCount1 = intCount1 + 1
                        Continue Do
                    End If
                End If

                ' Columns 1 to 28 map one-to-one onto clsOrder fields; a row with fewer than 29
                ' columns raises an index error handled at ParseError.
                order.lngOrdClnID = CLng(arrStrOrd(1))
                order.dtOrdDate = calc.Srv2LocDT(arrStrOrd(2))
                order.dtOrdPlaceDate = calc.Srv2LocDT(arrStrOrd(3))
                order.OrdStatus = CType(CInt(arrStrOrd(4)), OrdStatus)
                order.lngOrdInstID = CLng(arrStrOrd(5))
                order.strOrdInstrCode = arrStrOrd(6)
                order.dblOrdCount = calc.Srv2LocDbl(arrStrOrd(7))
                order.dblOrdPrice = calc.Srv2LocDbl(arrStrOrd(8))
                order.strOrdBuySell = arrStrOrd(9)
                order.intOrdValidity = CInt(arrStrOrd(10))
                order.dblOrdPriceReq1 = calc.Srv2LocDbl(arrStrOrd(11))
                order.dblOrdPriceReq2 = calc.Srv2LocDbl(arrStrOrd(12))
                order.intOrdType = CInt(arrStrOrd(ORD_ROOT_ID))
                order.intOrdNoteType = CInt(arrStrOrd(ORD_INST_DCODE))
                order.strOrdIsCnd = arrStrOrd(ORD_INST_SB_SIZE)
                order.lngOrdCndID = CLng(arrStrOrd(16))
                order.strInstDispCode = arrStrOrd(17)
                order.intKind = CInt(arrStrOrd(18))
                order.strInstCurrID = arrStrOrd(19)
                order.strInstName = arrStrOrd(20)
                order.intInstRound = CInt(arrStrOrd(21))
                order.strOrdTS = arrStrOrd(22)
                order.intTrPips = CInt(arrStrOrd(23))
                order.lngLinkPosLS = CLng(arrStrOrd(24))
                order.lngLinkHPos = CLng(arrStrOrd(25))
                order.lngLinkHPosLS = CLng(arrStrOrd(26))
                order.intOrdInterest = CInt(arrStrOrd(27))
                order.InstSBSize = CInt(arrStrOrd(28))

                If returnOrderID Then
                    Return lngOrdID
                End If

                intCount1 = intCount1 + 1
            Loop
        ElseIf strResp = "*CHECK(end)*" Then
        End If

ParseError:
        ' On success execution falls through to this label with Err.Number 0 and returns 0.
        If (Err.Number <> 0) Then
            ParsGetOrders = 1
            Util1.WriteToErrorLog("*** AddOrder: Unexpected error #" & Err.Number & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If

        Return 0
    End Function


#Region "Properties"

    ''' <summary>
    ''' Holds the tree: its first item is the root order and every other node hangs below it through
    ''' SubOrders; the computed properties below read only that first item.
    ''' </summary>
    Public Property ConditionalOrdersCollection() As ObservableCollectionEx(Of clsConditionalOrder)

    ''' <summary>
    ''' The setter replaces the list object that ParsGetOrders clears and fills on the next
    ''' order-list request, and notifies bindings.
    ''' </summary>
    Public Property OrdersCollection() As ObservableCollectionEx(Of clsOrder)
        Get
            Return collOrders
        End Get
        Set(ByVal value As ObservableCollectionEx(Of clsOrder))
            collOrders = value
            OnPropertyChanged("OrdersCollection")
        End Set
    End Property

    ' valiable indicates, orders is all saved on server 
    Public ReadOnly Property IsAllSaved() As Boolean
        Get
            ' Walks the nodes below the root via ExtractOrder, so the root's own IsSaved is not
            ' consulted. An empty tree gives an empty list and True; any exception gives False.
            Dim itemslist As ObservableCollection(Of clsConditionalOrder)
            Try
                itemslist = New ObservableCollection(Of clsConditionalOrder)
                ExtractOrder(ConditionalOrdersCollection.FirstOrDefault, itemslist)

                For Each o As clsConditionalOrder In itemslist
                    If Not o.CondOrderProp.IsSaved Then Return False
                Next

            Catch ex As Exception
                Util1.WriteToErrorLog("Cond Orders IsAllSavedProperty : " & ex.Message)
                Return False
            End Try


            Return True
        End Get
    End Property

    Public Property IsSavingOrders() As Boolean
        Get
            Return _isSavingOrders
        End Get
        Set(value As Boolean)
            _isSavingOrders = value
            OnPropertyChanged("IsSavingOrders")
        End Set
    End Property

    Public ReadOnly Property CondOrdersCount() As Integer
        Get
            ' Counts the nodes below the root; sorting by Level does not change the count. An
            ' empty tree gives 0, as does an exception.
            Dim itemslist As ObservableCollection(Of clsConditionalOrder)
            Dim query As IEnumerable(Of clsConditionalOrder)
            Try
                itemslist = New ObservableCollection(Of clsConditionalOrder)
                ExtractOrder(ConditionalOrdersCollection.FirstOrDefault, itemslist)

                query = From ord In itemslist Order By ord.Level
                itemslist = New ObservableCollection(Of clsConditionalOrder)(query)


                Return itemslist.Count


            Catch ex As Exception
                Util1.WriteToErrorLog("CondOrders Model CondOrdersCount: " & ex.Message)
            End Try

            Return 0
        End Get
    End Property


    ''' <summary>
    ''' Position for the root order's display code; Nothing when the tree is empty, no position
    ''' exists, or an exception is logged.
    ''' </summary>
    Public ReadOnly Property CurrentPosition() As clsPosition
        Get
            Try
                Dim o As clsConditionalOrder = ConditionalOrdersCollection.FirstOrDefault

                If o Is Nothing Then
                    Return Nothing
                End If

                Dim pos As clsPosition = Globals.oPosData.GetPosItem(o.CondOrderProp.DispCode)

                If pos IsNot Nothing Then
                    Return pos
                End If


            Catch ex As Exception
                Util1.WriteToErrorLog("CondOrders Model CurrentPosition: " & ex.Message)
            End Try

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Formats the root instrument's position revaluation, e.g. DailyRevalSI 1234.5 with currency
    ''' USD gives "1,234.50 USD" in an English culture; "0" when there is no name, no position or an
    ''' error.
    ''' </summary>
    Public ReadOnly Property BestExecProfit() As String
        Get
            Dim strPosMargin As String

            Try
                If RootInstrumentDispName <> "" Then
                    Dim pos As clsPosition = Globals.oPosData.GetPosItem(RootInstrumentDispName)

                    If pos IsNot Nothing Then
                        strPosMargin = String.Format("{0:###,##0.00} {1}", pos.DailyRevalSI, pos.ClnCurrency)
                        Return strPosMargin
                    Else
                        Return "0"
                    End If
                Else
                    Return "0"
                End If

            Catch ex As Exception
                Util1.WriteToErrorLog("CondOrders Model CurrentPosition: " & ex.Message)
            End Try

            Return "0"
        End Get
    End Property


    ''' <summary>
    ''' "-" stands for an empty tree or an exception.
    ''' </summary>
    Public ReadOnly Property RootInstrumentDispName() As String
        Get
            Try

                Dim o As clsConditionalOrder = ConditionalOrdersCollection.FirstOrDefault

                If o IsNot Nothing Then
                    Return o.CondOrderProp.DispCode
                End If

            Catch ex As Exception
                Util1.WriteToErrorLog("CondOrders Model CurrentPosition: " & ex.Message)
            End Try

            Return "-"
        End Get
    End Property

    ''' <summary>
    ''' Set by StartCopy and StopCopy; after each tree load a true value makes AsyncCompleted
    ''' recompute paste locks.
    ''' </summary>
    Public Property CopyModeActive() As Boolean
        Get
            Return _copyModeActive
        End Get
        Set(value As Boolean)
            _copyModeActive = value
            OnPropertyChanged("CopyModeActive")
        End Set
    End Property

    ''' <summary>
    ''' Route mode and copy mode exclude each other: starting either one stops the other first.
    ''' </summary>
    Public Property RouteModeActive() As Boolean
        Get
            Return _RouteModeActive
        End Get
        Set(value As Boolean)
            _RouteModeActive = value
            OnPropertyChanged("RouteModeActive")
        End Set
    End Property

    Public Property RootInstrument() As clsInstr
        Get
            Return _rootInstrument
        End Get
        Set(ByVal value As clsInstr)
            _rootInstrument = value
            OnPropertyChanged("RootInstrument")
        End Set
    End Property
#End Region

#Region "Functions"

    ''' <summary>
    ''' Builds a clsInstrExtended whose FakeBid and FakeAsk bracket the order's trigger price, so
    ''' the limit and stop checks in CheckAllowPaste can treat an order like a live quote. A missing
    ''' instrument or a different DispCode gives zero fake prices.
    ''' </summary>
    Public Shared Function CondOrderToFakeInstrument(instrument As clsInstr, order As clsConditionalOrder) As clsInstrExtended
        Dim fakeInstrument As New clsInstrExtended
        If instrument Is Nothing Then
            fakeInstrument.FakeAsk = 0
            fakeInstrument.FakeBid = 0
            Return fakeInstrument
        End If

        fakeInstrument.DispCode = instrument.DispCode

        If Not (instrument.DispCode = order.CondOrderProp.DispCode) Then
            fakeInstrument.FakeAsk = 0
            fakeInstrument.FakeBid = 0
            Return fakeInstrument
        End If

        fakeInstrument.intRound = instrument.RoundProperty
        fakeInstrument.intRound_Pips = instrument.PropertyRoundPips

        ' Bid and Ask are copied in before OriginalSpread is read below.
        fakeInstrument.Bid = instrument.Bid
        fakeInstrument.Ask = instrument.Ask

        Dim spr As Double = fakeInstrument.OriginalSpread

        ' OCO: the fake quotes span both prices plus the spread on each side. Price1 1.2000,
        ' Price2 1.1900 and spread 0.0002 give FakeBid 1.1898 and FakeAsk 1.2002; swapping the two
        ' prices gives the same result.
        If order.CondOrderProp.OrderType = OrdType.OCO Then
            If order.CondOrderProp.Price1 > order.CondOrderProp.Price2 Then
                fakeInstrument.FakeBid = (order.CondOrderProp.Price2 - fakeInstrument.OriginalSpread)
                fakeInstrument.FakeAsk = (order.CondOrderProp.Price1 + fakeInstrument.OriginalSpread)
            Else
                fakeInstrument.FakeBid = (order.CondOrderProp.Price1 - fakeInstrument.OriginalSpread)
                fakeInstrument.FakeAsk = (order.CondOrderProp.Price2 + fakeInstrument.OriginalSpread)

            End If
            Return fakeInstrument
        End If

        ' if BuySell is BUY
        If order.CondOrderProp.OrdBuySell = BuySell.Buy Then
            ' A buy puts the ask on Price1 and the bid one spread below; a sell puts the bid on
            ' Price1 and the ask one spread above. Price1 1.2000 with spread 0.0002 gives
            ' 1.1998/1.2000 for a buy and 1.2000/1.2002 for a sell.
            fakeInstrument.FakeBid = order.CondOrderProp.Price1 - fakeInstrument.OriginalSpread
            fakeInstrument.FakeAsk = order.CondOrderProp.Price1
        Else
            fakeInstrument.FakeBid = order.CondOrderProp.Price1
            fakeInstrument.FakeAsk = order.CondOrderProp.Price1 + fakeInstrument.OriginalSpread
        End If
        Return fakeInstrument

    End Function

    ''' <summary>
    ''' Depth-first: each child is added after all of its own descendants, and condOrd itself is
    ''' never added. Root R with child A and grandchild B yields [B, A], so callers that need the
    ''' root add it themselves; a Nothing node adds nothing.
    ''' </summary>
    Private Sub ExtractOrder(condOrd As clsConditionalOrder, collCondOrders_ As ObservableCollection(Of clsConditionalOrder))
        If condOrd IsNot Nothing Then
            For Each newOrder In condOrd.SubOrders
                ExtractOrder(newOrder, collCondOrders_)
                collCondOrders_.Add(newOrder)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns the flat collCondOrders from ParsGetCondOrders into the tree, making the first item
    ''' the root and the sole entry of ConditionalOrdersCollection. Items with ParentID 0 hang under
    ''' the root; others hang under the item whose OrderID equals their ParentID, found in the flat
    ''' list, so response order does not matter. Items whose parent is not in the list stay out of
    ''' the tree. An empty list throws at index 0 and is only logged.
    ''' </summary>
    Private Sub ConvertCollectionToThree()
        Dim o As clsConditionalOrder
        Try
            o = collCondOrders(0)
            RootInstrument = o.CondOrderProp.Instrument
            ConditionalOrdersCollection.Clear()
            ConditionalOrdersCollection.Add(o)

            For Each subOrd In collCondOrders
                If subOrd Is o Then
                    Continue For
                End If

                If subOrd.CondOrderProp.ParentID = 0 Then
                    o.SubOrders.Add(subOrd)
                    subOrd.Parent = o
                Else

                    Dim orderItem As clsConditionalOrder = GetOrdItem(subOrd.CondOrderProp.ParentID)

                    If orderItem IsNot Nothing Then
                        orderItem.SubOrders.Add(subOrd)
                        subOrd.Parent = orderItem
                    End If
                End If
            Next


        Catch ex As Exception
            Util1.WriteToErrorLog("clsConditionalOrdersModel -> ConvertCollectionToThree : " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Sets LockPaste on every node of the tree, root included, for the node held in
    ''' copyModeRootOrder. A node is locked if its status is not Requested, Confirmed or NotSent, or
    ''' if it is the copied node itself. Otherwise its prices become fake quotes and the copied
    ''' node's Price1 is tested against them with the limit and stop checks; an unknown instrument
    ''' or an order type other than Limit, Stop_ and OCO leaves the node unlocked.
    ''' </summary>
    Private Sub CheckAllowPaste()
        Dim rootOrd As clsConditionalOrder = copyModeRootOrder
        Dim ordersItemList As New ObservableCollection(Of clsConditionalOrder)
        Dim fakeInstrument As clsInstrExtended

        Dim instr As clsInstr

        Dim rootNode As clsConditionalOrder = ConditionalOrdersCollection.FirstOrDefault
        If rootNode Is Nothing Then
            Exit Sub
        End If

        ExtractOrder(rootNode, ordersItemList)
        ordersItemList.Add(rootNode)

        For Each currOrd In ordersItemList
            currOrd.CondOrderProp.LockPaste = False

            If Not (currOrd.CondOrderProp.Status = OrdStatus.Requested) And Not (currOrd.CondOrderProp.Status = OrdStatus.Confirmed) And Not (currOrd.CondOrderProp.Status = OrdStatus.NotSent) Then
                currOrd.CondOrderProp.LockPaste = True
            ElseIf currOrd Is rootOrd Then
                currOrd.CondOrderProp.LockPaste = True
            Else
                instr = Globals.oInstData.getInstrByInstrID(currOrd.CondOrderProp.OrdInstrID)
                If instr Is Nothing Then
                    currOrd.CondOrderProp.LockPaste = False
                Else
                    fakeInstrument = CondOrderToFakeInstrument(instr, currOrd)
                    Dim limitAllow = Util1.CheckLimitPrice(rootOrd.CondOrderProp.OrdBuySell, rootOrd.CondOrderProp.Price1, fakeInstrument.FakeBid, fakeInstrument.FakeAsk, fakeInstrument.OriginalSpread)
                    Dim stopAllow = Util1.CheckStopPrice(rootOrd.CondOrderProp.OrdBuySell, rootOrd.CondOrderProp.Price1, fakeInstrument.FakeBid, fakeInstrument.FakeAsk, fakeInstrument.OriginalSpread)


                    If rootOrd.CondOrderProp.OrderType = OrdType.Limit Then
                        currOrd.CondOrderProp.LockPaste = Not limitAllow
                    ElseIf rootOrd.CondOrderProp.OrderType = OrdType.Stop_ Then
                        currOrd.CondOrderProp.LockPaste = Not stopAllow
                    ElseIf rootOrd.CondOrderProp.OrderType = OrdType.OCO Then
                        ' OCO needs both the limit and the stop check to pass.
                        currOrd.CondOrderProp.LockPaste = Not (limitAllow And stopAllow)
                    End If

                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Builds a text for the root's position: with spread betting the count becomes a stake per
    ''' point via calc.QtyToStake, otherwise count 1500 at 1.25 gives "1,500 x 1.25" in an English
    ''' culture, followed by a P/L line.
    ''' </summary>
    Private Sub GetPosition()
        Dim rootOrd = ConditionalOrdersCollection.FirstOrDefault

        If rootOrd Is Nothing Then Exit Sub

        Dim strCurPOS As String = ""
        Dim pos As clsPosition

        pos = Globals.oPosData.GetPosItem(rootOrd.CondOrderProp.DispCode)

        If pos IsNot Nothing Then
            If Globals.Company IsNot Nothing AndAlso Globals.Company.SpreadBetting Then
                strCurPOS = String.Format("{0} £/pt at {1}", calc.QtyToStake(pos.dblPosCount, pos.CurInstrument.SpreadBettingSize), pos.dblAverPrice)
            Else
                strCurPOS = pos.dblPosCount.ToString("###,##0") & " x " & pos.dblAverPrice
            End If

            strCurPOS += vbNewLine & My.Resources.Resources.PL & " " & pos.dblResult & " " & pos.PosCurrID


        End If

    End Sub

    ''' <summary>
    ''' First clsOrder in collOrders with the given ID, or Nothing.
    ''' </summary>
    Private Function GetCurrentCondOrdItem(ordID As Long) As clsOrder
        Dim query As IEnumerable(Of clsOrder) = From ord In collOrders Where ord.lngOrdID = ordID
        Dim collOrdItems As New ObservableCollection(Of clsOrder)(query)
        If collOrdItems.Count = 0 Then
            Return Nothing
        Else
            Return collOrdItems(0)
        End If
    End Function


    ''' <summary>
    ''' Navigation over collOrders: ID 0 gives the first order; otherwise the candidates are orders
    ''' with a higher ID (Forward) or a lower ID, and the one with the greatest strOrdTS wins.
    ''' strOrdTS is compared as a string, so its text format decides the ordering; Nothing when no
    ''' candidate exists.
    ''' </summary>
    Public Function GetCondOrdItem(ordID As Long, Optional Forward As Boolean = False) As clsOrder
        Dim query As IEnumerable(Of clsOrder)
        If ordID = 0 Then
            query = From ord In collOrders Take 1
        ElseIf Forward Then
            query = From ord In collOrders Where ord.lngOrdID > ordID Order By ord.strOrdTS Descending Take 1
        ElseIf Not Forward Then
            query = From ord In collOrders Where ord.lngOrdID < ordID Order By ord.strOrdTS Descending Take 1
        End If

        Dim collOrdItems As New ObservableCollection(Of clsOrder)(query)
        If collOrdItems.Count = 0 Then
            Return Nothing
        Else
            Return collOrdItems(0)
        End If
    End Function

#End Region

#Region "Threads"

    ''' <summary>
    ''' Runs on the worker thread: one HTTP GET to _strURL with the shared cookie container, the
    ''' whole response read as text and passed to the parser chosen by the action code. Only action
    ''' 0 has its parser result checked, and a non-zero result there ends the run early; a null
    ''' argument exits at once.
    ''' </summary>
    Private Sub workerCondOrdrs_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim strResponse As String = ""
        Dim httpRequest As System.Net.HttpWebRequest
        Dim httpResponse As System.Net.HttpWebResponse
        Dim stReader As IO.StreamReader
        Dim intActionType As Integer

        Try

            If e.Argument IsNot Nothing Then
                intActionType = CInt(e.Argument)
            Else
                Exit Sub
            End If

            ' Create the request/response objects
            httpRequest = CType(System.Net.HttpWebRequest.Create(_strURL), System.Net.HttpWebRequest)
            httpRequest.CookieContainer = Globals.CookieContainer

            ' Using disposes the response once its stream has been read.
            httpResponse = CType(httpRequest.GetResponse(), System.Net.HttpWebResponse)
            Using httpResponse
                stReader = New IO.StreamReader(httpResponse.GetResponseStream())
                strResponse = stReader.ReadToEnd
            End Using
            If strResponse IsNot Nothing Then
                Select Case intActionType
                    Case -1
                        ParsRemoveCondOrders(strResponse)
                    Case 0
                        If ParsGetCondOrders(strResponse) <> 0 Then Return
                    Case 1
                        ParsAddCondOrders(strResponse)
                    Case 2
                        ParsGetOrders(strResponse)
                End Select

            End If
            ' Result is the action code only when the request and its parsing went through. After
            ' an exception it is the message, and Exit Sub and the Return above leave it unset.
            e.Result = intActionType
        Catch ex As Exception

            Util1.WriteToErrorLog("*** workerCondOrdrs_DoWork: Unexpected error " + ex.Message + ".")
            e.Result = ex.Message

        End Try
    End Sub


    Private Sub workerCondOrdrs_AsyncCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' Reset first, so the saving flag clears even when the request failed or parsing stopped
        ' early.
        IsSavingOrders = False
        ' Only a tree load (action 0) that went through rebuilds the tree and raises OrdersLoaded.
        ' Every action clears the saving flag and refreshes the bound properties.
        If Equals(e.Result, 0) Then
            ' The rebuild must come before Calc and OrdersLoaded, which read the rebuilt tree;
            ' collCondOrders(0) is the root that ConvertCollectionToThree chose.
            ConvertCollectionToThree()
            If (collCondOrders.Count > 0) Then
                collCondOrders.Item(0).Calc()
            End If
            RaiseEvent OrdersLoaded()

            If CopyModeActive Then
                ' A load replaces every node, so paste locks are recomputed for the new ones.
                CheckAllowPaste()
            End If

        End If


        ' Computed properties have no backing fields, so bindings only refresh through this call.
        ForceIsAllSavedPropertyChanged()

    End Sub
#End Region

#Region "Working with collection items"

    ' get order info from internal collection by ordID
    ' return:
    '      collCondOrders.Item(number) - item of internal collection
    '      Nothing - item not found
    Public Function GetParentOrdItem(ordID As Long) As clsConditionalOrder
        ' First conditional order in the flat list with the given OrderID, the same lookup as
        ' GetOrdItem.
        Dim query As IEnumerable(Of clsConditionalOrder) = From pord In collCondOrders Where pord.CondOrderProp.OrderID = ordID
        Dim collOrdItems As New ObservableCollection(Of clsConditionalOrder)(query)

        If collOrdItems.Count = 0 Then
            Return Nothing
        Else
            Return collOrdItems(0)
        End If
    End Function

    ''' <summary>
    ''' The status event may arrive off the UI thread, so the check and any reload are posted to the
    ''' application dispatcher. A reload starts when the updated ID is the execution order of a node
    ''' in the flat list or the root's own order ID; an empty tree returns before posting.
    ''' </summary>
    Private Sub newOrdsData_OrderStatusUpdatedEvent(ordID As Long, status As OrdStatus)

        Dim rootinstr As clsConditionalOrder

        rootinstr = ConditionalOrdersCollection.FirstOrDefault
        If (rootinstr Is Nothing) Then Return

        Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                                  Dim IsExeOrder As Boolean = Not (GetOrdItemExeID(ordID) Is Nothing)
                                                                                  ' Compares with rootinstr captured before posting,
                                                                                  ' so a tree rebuilt in between does not change which
                                                                                  ' root is checked.
                                                                                  Dim IsCurrentOrder As Integer = If(ConditionalOrdersCollection.Count > 0 AndAlso rootinstr.CondOrderProp.OrderID = ordID, 1, 0)

                                                                                  If IsExeOrder Or IsCurrentOrder Then
                                                                                      Refresh()
                                                                                  End If
                                                                              End Sub)

    End Sub

    ''' <summary>
    ''' Lookup by the client-side TreeID, which ParsAddCondOrders uses because the reply to
    ''' SaveOrders identifies nodes by the TreeID sent with them.
    ''' </summary>
    Public Function getCondOrdByTreeID(TreeID As Long) As clsConditionalOrder
        Dim query As IEnumerable(Of clsConditionalOrder) = From cond In collCondOrders Where cond.CondOrderProp.TreeID = TreeID
        Dim collOrdItems As New ObservableCollection(Of clsConditionalOrder)(query)

        If collOrdItems.Count = 0 Then
            Return Nothing
        Else
            Return collOrdItems(0)
        End If
    End Function

    ' get order info from internal collection by ordID
    ' return:
    '      collCondOrders.Item(number) - item of internal collection
    '      Nothing - item not found
    Public Function GetOrdItem(ordID As Long) As clsConditionalOrder
        Dim query As IEnumerable(Of clsConditionalOrder) = From ord In collCondOrders Where ord.CondOrderProp.OrderID = ordID
        Dim collOrdItems As New ObservableCollection(Of clsConditionalOrder)(query)

        If collOrdItems.Count = 0 Then
            Return Nothing
        Else
            Return collOrdItems(0)
        End If
    End Function

    ''' <summary>
    ''' Matches on OrdIDExe, the execution order ID, rather than OrderID; first match or Nothing.
    ''' </summary>
    Public Function GetOrdItemExeID(ordID As Long) As clsConditionalOrder
        Dim query As IEnumerable(Of clsConditionalOrder) = From ord In collCondOrders Where ord.CondOrderProp.OrdIDExe = ordID
        Dim collOrdItems As New ObservableCollection(Of clsConditionalOrder)(query)

        If collOrdItems.Count = 0 Then
            Return Nothing
        Else
            Return collOrdItems(0)
        End If
    End Function

#End Region

#Region "Sending requests to server"


    ' load data from server
    Public Function LoadFromBaseOrder(baseOrdID As Long)
        ' Loads the tree by base order ID (RID), with CID 0.
        Return Load(baseOrdID, 0)
    End Function

    ''' <summary>
    ''' Loads the tree by conditional order ID (CID), with RID 0.
    ''' </summary>
    Public Function LoadFromCondOrder(condOrdID As Long)
        Return Load(0, condOrdID)
    End Function

    ''' <summary>
    ''' Loads by order ID through the UID query; a given callback runs when this job completes,
    ''' alongside workerCondOrdrs_AsyncCompleted.
    ''' </summary>
    Public Function LoadFromOrder(orderId As Long, Optional ByRef callback As RunWorkerCompletedEventHandler = Nothing) As Integer
        Return Load(orderId, callback)
    End Function

    ''' <summary>
    ''' Loads the latest tree for an instrument through LoadLast.
    ''' </summary>
    Public Function LoadLastOrder(instrument As clsInstr, Optional ByRef callback As RunWorkerCompletedEventHandler = Nothing) As Integer
        Return LoadLast(instrument, callback)
    End Function



    ' load orders from server
    ' lngOrdCln - client code
    ' local storage: orders collection
    ' return 0 - load started
    '        1 - server request failed
    '        2 - already loading (background worker is busy)
    ' event OrdersLoaded  when request is complete
    Private Function Load(lngBaseCondOrdID As Long, lngCondOrdID As Long) As Integer
        ' For RID 7 and CID 0 the URL ends in "?A=G&RID=7&CID=0"; action 0 makes DoWork parse the
        ' reply with ParsGetCondOrders.
        Dim strReq As String = ""
        Try
            strReq = Globals.strURLServer & Globals.URL_CondOrdrs & "?A=G&RID=" & lngBaseCondOrdID & "&CID=" & lngCondOrdID
            If Not workerCondOrdrs.IsBusy Then
                _strURL = strReq

                workerCondOrdrs.RunWorkerAsync(0)
                Return 0
            Else
                Return 2
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("AddCondOrdr: Unexpected error " + ex.Message + ".")
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the other Load overload, but selects by UID and can attach a completion
    ''' callback.
    ''' </summary>
    Private Function Load(orderId As Long, Optional ByRef callback As RunWorkerCompletedEventHandler = Nothing) As Integer
        Dim strReq As String = ""
        Try
            strReq = Globals.strURLServer & Globals.URL_CondOrdrs &
                        "?A=G&UID=" & orderId

            If Not workerCondOrdrs.IsBusy Then
                _strURL = strReq
                ' The callback is attached before RunWorkerAsync, so it cannot miss this job's
                ' completion.
                If callback IsNot Nothing Then
                    AddHandler workerCondOrdrs.RunWorkerCompleted, callback
                End If

                workerCondOrdrs.RunWorkerAsync(0)
                Return 0
            Else
                Return 2
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("AddCondOrdr: Unexpected error " + ex.Message + ".")
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Requests by instrument with "?BPO=1&amp;IID="; a Nothing instrument throws while the URL is
    ''' built, and the method returns 1.
    ''' </summary>
    Private Function LoadLast(instrument As clsInstr, Optional ByRef callback As RunWorkerCompletedEventHandler = Nothing) As Integer
        Dim strReq As String = ""
        Try
            strReq = Globals.strURLServer & Globals.URL_CondOrdrs &
                         "?BPO=1&IID=" & instrument.lngInstrID.ToString

            If Not workerCondOrdrs.IsBusy Then
                _strURL = strReq
                If callback IsNot Nothing Then
                    AddHandler workerCondOrdrs.RunWorkerCompleted, callback
                End If

                workerCondOrdrs.RunWorkerAsync(0)
                Return 0
            Else
                Return 2
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("AddCondOrdr: Unexpected error " + ex.Message + ".")
            Return 1
        End Try
    End Function


    ' remove order from server
    ' lngOrdID - order ID
    Public Function RemoveCondOrd(condOrdNode_ As clsConditionalOrder) As Integer
        ' Sends a removal for condOrdNode_ and every node below it. collCondOrders is refilled
        ' with that subtree and re-sorted by Level descending, which fixes the order of the
        ' request rows; ParsRemoveCondOrders later looks the returned IDs up in this same list.
        Dim cond As clsConditionalOrder


        Try
            collCondOrders.Clear()
            ExtractOrder(condOrdNode_, collCondOrders)
            collCondOrders.Add(condOrdNode_)


            collCondOrders = New ObservableCollection(Of clsConditionalOrder)((From condRem In collCondOrders
                                                                     Order By condRem.Level Descending))

            If Not workerCondOrdrs.IsBusy Then
                _strURL = Globals.strURLServer & Globals.URL_CondOrdrs &
                             "?A=R&L="
                For Each cond In collCondOrders
                    ' Each entry is "RootOrdID*OrderID!": node 10 under root 5, with one child 11
                    ' at a higher Level, gives "L=5*11!5*10!".
                    _strURL &= cond.CondOrderProp.RootOrdID & "*" & cond.CondOrderProp.OrderID & "!"
                Next
                workerCondOrdrs.RunWorkerAsync(-1)
                Return 0
            Else
                Return 2
            End If
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ' save on server orders or change in orders (only added orders will be added)
    ' No parameters - orders to server are added from internal storage (must be filled)
    ' local storage: orders collection
    ' return 0 - save started
    '        1 - server request failed
    '        2 - too many orders
    '        3 - already saving (background worker is busy)
    '        
    ' event OrdersSaved:
    '      no errors all orders is save - error code is 0 (OK)
    '      no errors not all orders is save - error code is 1 (OR_PROCESSED)
    '      errors and all orders is save - error code is 1 (OR_PROCESSED)
    '      errors  and not all orders is save - error code is 2 (error)
    Public Function SaveOrders() As Integer
        ' Sends every unsaved node below the root in one add request. IsSavingOrders is raised
        ' first and cleared on each early exit or by AsyncCompleted.
        IsSavingOrders = True

        collCondOrders.Clear()

        ExtractOrder(ConditionalOrdersCollection.FirstOrDefault, collCondOrders)
        ' Rows are sent in ascending Level order.
        collCondOrders = New ObservableCollection(Of clsConditionalOrder)((From condRem In collCondOrders
                                                                     Order By condRem.Level))

        For Each cond In collCondOrders

            If cond.Level = 0 Then
                collCondOrders.Remove(cond)
            End If

        Next


        Dim ordersCount As Integer = 0
        ordersCount = collCondOrders.Count
        ' A count above the client limit returns 2 before anything is sent; saved nodes count
        ' toward the limit too.
        If ordersCount > Globals.oClnPrms.MaxCndOrdRestrict Then
            IsSavingOrders = False
            Return 2
        End If

        Dim currCondOrd As clsConditionalOrder
        Dim currParam As String = ""
        Try
            For Each currCondOrd In Me.collCondOrders
                ' Only nodes not yet IsSaved are serialized, as
                ' "Price1*Price2*Count*InstrID*Type*BuySell*RootOrdID*ParentID*TreeID*ParentTreeID"
                ' with rows joined by "!". The TreeID lets ParsAddCondOrders match each reply row
                ' back to its node.
                If Not currCondOrd.CondOrderProp.IsSaved Then

                    If currParam <> "" Then currParam += "!"
                    currParam += calc.Loc2SrvDbl(currCondOrd.CondOrderProp.Price1) + "*"
                    currParam += calc.Loc2SrvDbl(currCondOrd.CondOrderProp.Price2) + "*"
                    currParam += calc.Loc2SrvDbl(currCondOrd.CondOrderProp.Count) + "*"
                    currParam += currCondOrd.CondOrderProp.OrdInstrID & "*"
                    currParam += CInt(currCondOrd.CondOrderProp.OrderType).ToString + "*"
                    currParam += CInt(currCondOrd.CondOrderProp.OrdBuySell).ToString + "*"
                    currParam += currCondOrd.CondOrderProp.RootOrdID & "*"
                    currParam += currCondOrd.CondOrderProp.ParentID & "*"
                    currParam += (currCondOrd.CondOrderProp.TreeID & "*")
                    currParam += (currCondOrd.CondOrderProp.ParentTreeID)
                End If
            Next

            ' With no unsaved node, currParam is empty and the request still goes out with an
            ' empty list.
            If Not workerCondOrdrs.IsBusy Then
                _strURL = Globals.strURLServer & Globals.URL_CondOrdrs &
                             "?A=A&L=" & currParam
                workerCondOrdrs.RunWorkerAsync(1)
                Return 0
            Else
                IsSavingOrders = False
                ForceIsAllSavedPropertyChanged()
                Return 3
            End If

        Catch ex As Exception
            ForceIsAllSavedPropertyChanged()
            IsSavingOrders = False
            Util1.WriteToErrorLog("AddCondOrdr: Unexpected error " + ex.Message + ".")
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Reloads the tree using the root's OrderID as the base ID; the busy result is not checked, so
    ''' a refresh during a running request starts nothing.
    ''' </summary>
    Public Sub Refresh()
        Try
            If ConditionalOrdersCollection IsNot Nothing AndAlso ConditionalOrdersCollection.Count > 0 Then

                Dim rootinstr As clsConditionalOrder = ConditionalOrdersCollection.FirstOrDefault
                If rootinstr IsNot Nothing Then
                    Dim orderId = rootinstr.CondOrderProp.OrderID
                    LoadFromBaseOrder(orderId)
                End If

            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("conditionalOrdersModel Refresh: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts Calc at the root node; nothing happens for an empty tree.
    ''' </summary>
    Public Sub MakeCalculations()

        Dim rootinstr As clsConditionalOrder = ConditionalOrdersCollection.FirstOrDefault

        If rootinstr IsNot Nothing Then
            Dim ordItem As clsConditionalOrder = rootinstr
            ordItem.Calc()
        End If

    End Sub

    ' loading orders pending for client lngOrdCln from server 
    ' no parameters - client code from current client data
    ' local storage: orders collection
    ' return 0 - loading started
    '        1 - server request failed
    '        3 - already loading (background worker is busy)
    ' event GetOrdersComplete:
    '      no errors - error code is 0 (Success)
    '      with errors - error description (can be DTError.NoData)
    Public Function LoadAttachToOrders(isPending As Boolean) As Integer
        ' Same as the overload with no instrument, so IID is sent empty.
        Return LoadAttachToOrders(isPending, Nothing)
    End Function

    ''' <summary>
    ''' RootInstrument is set even when the worker is busy. GLO=1 is sent when isPending is True and
    ''' GLO=2 otherwise; action 2 hands the reply to ParsGetOrders, which replaces the contents of
    ''' collOrders.
    ''' </summary>
    Public Function LoadAttachToOrders(isPending As Boolean, instrument As clsInstr) As Integer
        Dim strReq As String = ""
        Try
            RootInstrument = instrument

            If Not workerCondOrdrs.IsBusy Then

                Dim lngInstrId = If(instrument Is Nothing, String.Empty, instrument.lngInstrID.ToString())
                If isPending Then

                    _strURL = Globals.strURLServer & Globals.URL_clnOrd & "?GLO=1&IID=" & lngInstrId
                Else
                    _strURL = Globals.strURLServer & Globals.URL_clnOrd & "?GLO=2&IID=" & lngInstrId

                End If
                workerCondOrdrs.RunWorkerAsync(2)
                Return 0
            Else
                Return 3
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("AttachOrders: Unexpected error " + ex.Message + ".")
            Return 1
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Ends any running copy or route mode, marks the chosen node, and computes paste locks for
    ''' every node against it.
    ''' </summary>
    Public Sub StartCopy(order As clsConditionalOrder)
        If CopyModeActive Then
            StopCopy()
        End If
        If RouteModeActive Then
            StopMarkRoute()
        End If

        order.Mark()
        copyModeRootOrder = order
        CopyModeActive = True
        CheckAllowPaste()
    End Sub

    ''' <summary>
    ''' Unmark is called on the tree root rather than on the copied node.
    ''' </summary>
    Public Sub StopCopy()
        CopyModeActive = False
        copyModeRootOrder = Nothing

        Dim currCondOrdNode = ConditionalOrdersCollection.FirstOrDefault

        If currCondOrdNode IsNot Nothing Then
            currCondOrdNode.Unmark()
        End If

    End Sub

    ''' <summary>
    ''' Ignored outside copy mode, and a locked target shows a dialog instead. Otherwise a copy of
    ''' the copied node, from GetACopy(True), is attached under the target with ParentID set to the
    ''' target's OrderID, and RefreshLevel updates levels for its new place. Locks are recomputed
    ''' because the tree has gained nodes.
    ''' </summary>
    Public Sub PasteToOrder(pasteOrder As clsConditionalOrder)
        If Not CopyModeActive Then
            Return
        End If

        If pasteOrder.CondOrderProp.LockPaste Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.CantPaste, "", DeltaDialogTypeEnum.DialogOK, False, "", MessageTypeEnum.Info)
            Return
        End If

        Dim newOrder As clsConditionalOrder = copyModeRootOrder.GetACopy(True)

        newOrder.Parent = pasteOrder
        pasteOrder.SubOrders.Add(newOrder)
        newOrder.CondOrderProp.ParentID = pasteOrder.CondOrderProp.OrderID
        newOrder.RefreshLevel(True)

        ForceIsAllSavedPropertyChanged()

        CheckAllowPaste()
    End Sub

    ''' <summary>
    ''' Raises change notices for the computed properties, which bindings cannot otherwise see
    ''' change.
    ''' </summary>
    Public Sub ForceIsAllSavedPropertyChanged()
        OnPropertyChanged("IsAllSaved")
        OnPropertyChanged("CurrentPosition")
        OnPropertyChanged("RootInstrumentDispName")
        OnPropertyChanged("CondOrdersCount")
        OnPropertyChanged("BestExecProfit")
    End Sub
#Region "Linear route"

    ''' <summary>
    ''' Sets the route flag on the model and on the node before PLRouteMark shows it.
    ''' </summary>
    Public Sub StartMarkRoute(order As clsConditionalOrder)
        If CopyModeActive Then ' if active and veery fast pressed another one root menu
            StopCopy()
        End If
        If RouteModeActive Then
            StopMarkRoute()
        End If
        RouteModeActive = True
        order.CondOrderProp.PLRouteMarked = True

        'it is view
        order.PLRouteMark()
    End Sub

    ''' <summary>
    ''' Clears the route marks starting from the root node; nothing is cleared when the tree is
    ''' empty.
    ''' </summary>
    Public Sub StopMarkRoute()
        RouteModeActive = False

        'Mark View as appropr

        Dim currCondOrdNode = ConditionalOrdersCollection.FirstOrDefault
        If currCondOrdNode IsNot Nothing Then
            currCondOrdNode.RouteUnmark()
        End If

    End Sub
#End Region


#Region "Destroy Model"

    ''' <summary>
    ''' Detaches from global events; while subscribed, the global publishers keep this model
    ''' reachable and its handlers keep firing.
    ''' </summary>
    Public Sub Destroy()
        RemoveHandler Globals.oNewOrdsData.OrderStatusUpdated, AddressOf newOrdsData_OrderStatusUpdatedEvent
        RemoveHandler Globals.DeltaEvents.PositionsChanged, positionsChangedHandler
        Me.Finalize()
    End Sub

#End Region

#Region "Property changed handler"

    ''' <summary>
    ''' Any exception thrown by a subscriber is caught and discarded, so a failing handler does not
    ''' interrupt the setter, parser or handler that raised the notice.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))

        Catch ex As Exception

        End Try

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
