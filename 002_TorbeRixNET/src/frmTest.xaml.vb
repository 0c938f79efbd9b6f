' A WPF test window that polls level-2 market data and position history on a half-second timer.
' Each tick rebuilds the instrument combo when the instrument count changes and redraws the offers
' of the selected instrument as buy and sell columns side by side. The buttons add or remove
' instrument subscriptions, place a new level-2 order, or request updates, all through the oL2Data
' object held outside this class. Handlers create that object when it is missing. The constructor
' starts the timer, and closing the window stops it and clears the oL2Data reference.
Imports System.ComponentModel
Imports System.Windows.Controls

Class frmTest
    ''' <summary>
    ''' Instrument count seen at the last tick. It starts at 0, so the combo is loaded as soon as
    ''' oL2Data reports any instruments.
    ''' </summary>
    Dim intCountL2Instr As Integer = 0
    ''' <summary>
    ''' A WinForms timer raises Tick on the thread that created it, so Tim_Tick can update the
    ''' window's controls directly.
    ''' </summary>
    Dim timerQuotes As New System.Windows.Forms.Timer

    Private oPosHist As clsPosHistory

    Private Sub frmTest_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        ' With the reference cleared, the next handler that needs oL2Data creates a new clsL2Data.
        oL2Data = Nothing
        timerQuotes.Stop()
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        If oL2Data Is Nothing Then
            oL2Data = New NET.clsL2Data
        End If
        ' S=A with the typed instrument code asks to add a subscription. btnDel sends the same
        ' request with S=R to remove it.
        oL2Data.ExecuteRequest(NET.URL_L2ARInst & "?S=A&I=" & txtInstr.Text, 0)
    End Sub
    Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDel.Click
        If oL2Data Is Nothing Then
            oL2Data = New NET.clsL2Data
        End If
        oL2Data.ExecuteRequest(NET.URL_L2ARInst & "?S=R&I=" & txtInstr.Text, 0)
    End Sub

    ''' <summary>
    ''' Walks the subscribed instruments as a chain. Each call gets the previous code and returns
    ''' the next one, starting from "" and stopping when "" comes back. For example, with codes A
    ''' and B the calls receive "", "A" and "B", return "A", "B" and "", and the label shows 2.
    ''' </summary>
    Private Sub LoadCombo()
        Dim oItem As ComboBoxItem
        Dim strInstr As String = ""
        Dim strNextInstr As String = "11"

        Me.ComboBox1.Items.Clear()
        Do
            strNextInstr = oL2Data.GetNextL2SubscrInstr(strInstr)
            If strNextInstr = "" Then
                Exit Do
            End If
            oItem = New ComboBoxItem
            oItem.Content = strNextInstr
            ComboBox1.Items.Add(oItem)
            strInstr = strNextInstr
        Loop
        Me.lblInstCnt.Content = CStr(ComboBox1.Items.Count)
    End Sub

    Private Sub Tim_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intIndex As Integer = 0
        Dim oItem As ComboBoxItem
        Dim strInstr As String
        Dim oL2Offer As clsL2Offer
        Dim oL2Offers As clsL2Offers

        If oL2Data IsNot Nothing Then
            ' The combo is rebuilt only when the count changes, so the selection survives ticks
            ' where the count stays the same.
            If oL2Data.GetL2InstrCount <> intCountL2Instr Then
                LoadCombo()
                intCountL2Instr = oL2Data.GetL2InstrCount()
            End If
            If Me.ComboBox1.SelectedIndex >= 0 Then
                oItem = Me.ComboBox1.Items.Item(Me.ComboBox1.SelectedIndex)
                strInstr = oItem.Content
                oL2Offers = oL2Data.GetL2OffersByInstrDCode(strInstr)
                If oL2Data IsNot Nothing Then
                    lstOffers.Items.Clear()
                    ' Rows run to the longer side, and row i pairs buy offer i with sell offer i.
                    ' With 3 buys and 1 sell there are 3 rows, and the last two have no sell part.
                    Do While intIndex < oL2Offers.collL2_BuyOffers.Count Or intIndex < oL2Offers.collL2_SellOffers.Count
                        strInstr = ""
                        If intIndex < oL2Offers.collL2_BuyOffers.Count Then
                            oL2Offer = oL2Offers.collL2_BuyOffers.Item(intIndex)
                            ' Each side is 23 characters wide. For example, count 1500 and price
                            ' 1.2345 give "000 001 500 X 001.23450".
                            strInstr = strInstr & Format(oL2Offer.lngOrdCount, "000 000 000") & " X " & Format(oL2Offer.dblOrdPrice, "000.00000")
                        Else
                            ' Twenty-three spaces stand in for a missing buy entry, so the sell
                            ' column stays aligned.
                            strInstr = strInstr & "                       "
                        End If
                        strInstr = strInstr & "   "
                        If intIndex < oL2Offers.collL2_SellOffers.Count Then
                            oL2Offer = oL2Offers.collL2_SellOffers.Item(intIndex)
                            strInstr = strInstr & Format(oL2Offer.lngOrdCount, "000 000 000") & " X " & Format(oL2Offer.dblOrdPrice, "000.00000")
                        End If
                        lstOffers.Items.Add(strInstr)
                        intIndex += 1
                    Loop
                End If
            End If
        End If

        If oPosHist IsNot Nothing Then
            ' Flag 1 means a new history list is ready, so the list is reloaded and the flag reset
            ' to 0. Flag 2 fetches the next chunk. In both cases the label finally shows the plain
            ' item count.
            If oPosHist.flgNewPosHistLoaded = 1 Then
                oPosHist.ReloadPosHistList(lstPosHist)
                oPosHist.flgNewPosHistLoaded = 0
                Me.Label7.Content = CStr(oPosHist.GetPosHistItems())
            ElseIf oPosHist.flgNewPosHistLoaded = 2 Then
                Me.Label7.Content = oPosHist.GetPosHistItems() & "*"
                oPosHist.GetNextPosHistChunk()
                Me.Label7.Content = CStr(oPosHist.GetPosHistItems())
            End If
            Me.Label7.Content = CStr(oPosHist.GetPosHistItems())
        End If

    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Добавить код инициализации после вызова InitializeComponent().
        AddHandler timerQuotes.Tick, AddressOf Tim_Tick
        ' 500 ms gives two refreshes per second.
        timerQuotes.Interval = 500
        timerQuotes.Start()

    End Sub

    Private Sub btnExecute_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExecute.Click
        Dim intOrdSide As Integer = -1 'Sell unless Buy is checked
        Dim oItem As ComboBoxItem
        Dim strInstr As String = ""
        Dim intOrdType As Integer = 1
        Dim strInstrDispCode As String = ""
        Dim lngOrdCount As Long = 0
        Dim lngLPID As Long = -1
        Dim oInstr As NET.clsInstr
        Dim oL2NewOrd As NET.clsL2NewOrd
        Dim strReqID As String

        'Messages handling
        Dim strMess As String

        ' The display code stays "" when nothing is selected, and the check below then rejects the
        ' order.
        If Me.ComboBox1.SelectedIndex >= 0 Then
            oItem = Me.ComboBox1.Items.Item(Me.ComboBox1.SelectedIndex)
            strInstrDispCode = oItem.Content
        End If
        If strInstrDispCode = "" Then
            MsgBox("No instrument selected!")
            Exit Sub
        End If

        oInstr = NET.calc.getInstrByDCode(strInstrDispCode)
        If oInstr Is Nothing Then
            MsgBox("Instrument " & strInstrDispCode & " not found!")
            Exit Sub
        End If

        If Me.optBuy.IsChecked Then
            intOrdSide = 1
        End If

        If Not IsNumeric(txtL2OrdCount.Text) Then
            MsgBox("Instrument " & strInstrDispCode & " not found!")
            Exit Sub
        End If

        ' Index 0 is rejected, so the first entry of cmbLP can never be used. The selected item's
        ' Name becomes the provider ID.
        If Me.cmbLP.SelectedIndex < 1 Then
            MsgBox("Select LP or DS in <Liq. prov. ID> combo.")
            Exit Sub
        End If

        lngLPID = Me.cmbLP.Items(Me.cmbLP.SelectedIndex).Name

        ' Order type is 1 unless Limit is checked, which makes it 2.
        If Me.optLimit.IsChecked Then
            intOrdType = 2
        End If

        If Not IsNumeric(Me.txtNewPrx.Text) Then
            MsgBox("Enter a valid price.")
            Exit Sub
        End If

        strReqID = NET.GetReqID()

        ' The order is keyed in collNewL2Orders as "R" plus the request ID. If that key already
        ' exists, nothing is placed and the user is told to try again.
        oL2NewOrd = NET.GetThisItem(NET.collNewL2Orders, "R" & strReqID)
        If oL2NewOrd Is Nothing Then
            oL2NewOrd = New NET.clsL2NewOrd(strReqID, oInstr.strDispCode, lngLPID)
            NET.collNewL2Orders.Add(oL2NewOrd, "R" & strReqID)
            ' Side is 1 for buy and -1 for sell. The count and price text passed IsNumeric above
            ' before CLng and CDbl convert them.
            oL2NewOrd.AddNewL2Order(oInstr.DispCode, intOrdSide, CLng(Me.txtL2OrdCount.Text), CDbl(Me.txtNewPrx.Text), intOrdType, strReqID, lngLPID)
        Else
            strMess = "btnPlace_Stop_Click: The Request not sent! " &
                                "Try again."
            MsgBox(strMess)
        End If

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click

    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Makes sure clsL2Data exists before LoadLP2Combo fills the provider combo.
        If NET.oL2Data Is Nothing Then
            NET.oL2Data = New NET.clsL2Data
        End If
        oL2Data.LoadLP2Combo(cmbLP)
    End Sub


    Private Sub Button2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click

        Dim lsp_ret As LSP_REQ_STATUS
        Dim lsp_wh As LSP_REQ_STATUS
        Dim main_stat As LSP_REQ_STATUS

        ' Calls ConvLSPRetStatus with fixed inputs 33 and 2 and three local status variables.
        calc.ConvLSPRetStatus(33, 2, lsp_ret, lsp_wh, main_stat)
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button3.Click
        oAccOperData.UpdateAccOper()
    End Sub

    Private Sub btnPosHistNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPosHistNext.Click
        ' Does nothing until oPosHist exists.
        If oPosHist IsNot Nothing Then
            oPosHist.GetNextPosHistChunk()
        End If

    End Sub

    Private Sub btnPosHistPrev_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPosHistPrev.Click

    End Sub

    Private Sub Button4_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button4.Click
        Dim lngRes As Integer = 0
        Try
            If oL2Data Is Nothing Then
                oL2Data = New clsL2Data()
            End If
            ' Requests orders from three days before today through today. For example, if today is
            ' day 10, the range is days 7 to 10. Any exception is caught and ignored.
            lngRes = oL2Data.UpdateL2Orders(0, DateAdd(DateInterval.Day, -3, Date.Today), Date.Today)

        Catch ex As Exception

        End Try

    End Sub

End Class
