' Edits the limit price, stop price and trailing-stop distance of one open position and sends them
' to the server. ChangePosition binds the window to a clsPosition, copies its saved values into
' the fields and subscribes to its status and property events, and the Closed handler removes
' those subscriptions. Each price can be typed directly or through its result field, and the
' ValueChanged handlers convert between price and result using the position's average price, size
' and, optionally, an account-currency factor. Lock flags suppress one echo of these paired
' updates. Price setters revalidate against the current bid/ask spread, and btnSave_Click sends
' only the changed parts, marking them REQUESTED until LSPStatusChangedEventHandler reports the
' server's status.
Imports Infragistics.Controls.Editors
Imports ValraNorObject.clsPosition
Imports System.ComponentModel
Partial Public Class frmLSPos
    Inherits Controls.MyWindowClass


    Sub New(ByVal position As clsPosition)
        MyBase.New()

        InitializeComponent()
        If Not position Is Nothing Then
            Dim isLogicPosition = position.IsLogicalPos
        End If
        Dim wndCheck As System.Windows.Window

        ' Takes the window named "MainWindow" as owner; if several match, the last one wins, and
        ' if none matches the owner stays unset.
        For Each wndCheck In Windows.Application.Current.Windows
            If wndCheck.Name = "MainWindow" Then
                Owner = wndCheck
            End If
        Next
        ' The delegate is stored in a field so that the same instance can later be passed to
        ' RemoveHandler in ChangePosition and frmLSPos_Closed.
        lspStatus_Delegate = AddressOf LSPStatusChangedEventHandler
        ' Zeroing the fields first runs each setter's check with 0, which marks limit and stop
        ' valid before any position is loaded.
        ClearFields()
        'Determine position 
        ChangePosition(position)
        ' PositionPropertyChanged is attached here, not in ChangePosition, so a later
        ' ChangePosition call does not detach it; only the Closed handler removes it.
        If CurPosition IsNot Nothing Then
            AddHandler CurPosition.PropertyChanged, AddressOf PositionPropertyChanged
        End If
    End Sub

    Private _isShortPosition As Boolean
    Public ReadOnly Property IsShortPosition As Boolean
        Get
            ' True only for a negative position count; a flat (0) or long position, or no
            ' position, gives False.
            Return (CurPosition IsNot Nothing AndAlso CurPosition.dblPosCount < 0)
        End Get
    End Property

    Private _positionClosed As Boolean
    ''' <summary>
    ''' Set from PositionPropertyChanged when the position count drops to 0; once true, Save only
    ''' closes the window.
    ''' </summary>
    Public Property PositionClosed As Boolean
        Get
            Return _positionClosed
        End Get
        Set(value As Boolean)
            _positionClosed = value
            OnPropertyChanged("PositionClosed")
        End Set
    End Property

    ''' <summary>
    ''' Bit mask built in btnSave_Click: 1 means the limit changed, 2 the stop, 4 the trailing stop.
    ''' </summary>
    Dim intWP As Integer

    Private _curPosition As clsPosition

    Public Property CurPosition As clsPosition
        Get
            Return _curPosition
        End Get
        Set(value As clsPosition)
            _curPosition = value
            OnPropertyChanged("CurPosition")
        End Set
    End Property

    Private _curInstr As clsInstr
    Public Property CurInstrument As clsInstr
        Get
            Return _curInstr
        End Get
        Set(value As clsInstr)
            _curInstr = value
            OnPropertyChanged("CurInstrument")
        End Set
    End Property


    Private _limitStatus As LSP_REQ_STATUS = LSP_REQ_STATUS.NOT_PROCESSED
    Public Property LimitStatus As LSP_REQ_STATUS
        Get
            Return _limitStatus
        End Get
        Set(ByVal value As LSP_REQ_STATUS)
            _limitStatus = value
            OnPropertyChanged("LimitStatus")
        End Set
    End Property

    Private _stopStatus As LSP_REQ_STATUS = LSP_REQ_STATUS.NOT_PROCESSED

    Public Property StopStatus As LSP_REQ_STATUS
        Get
            Return _stopStatus
        End Get
        Set(ByVal value As LSP_REQ_STATUS)
            _stopStatus = value
            OnPropertyChanged("StopStatus")
        End Set
    End Property
    ''' <summary>
    ''' Set while the user types in the trailing-stop box so that a typed value below the minimum is
    ''' marked invalid instead of being snapped up to the default minimum; cleared after each
    ''' trailing-stop update.
    ''' </summary>
    Private mDontSetMinimalTrailingStopPrice As Boolean

#Region "Status of request LSP"

    ''' <summary>
    ''' Handler for the position's LSPStatusChangedEvent, pointing at LSPStatusChangedEventHandler.
    ''' </summary>
    Dim lspStatus_Delegate As clsPosition.LSPStatusChanged

#End Region

#Region "Current info"

    Public ReadOnly Property PositionCountAbs As Double
        Get
            ' Nothing converts to 0 for a Double, so no position yields 0.
            If CurPosition Is Nothing Then Return Nothing
            Return Math.Abs(CurPosition.dblPosCount)
        End Get
    End Property


#End Region


#Region "Properties"
    Dim _stopPrice As Double
    ''' <summary>
    ''' Every assignment, including from code, reruns StopPriceCheck before notifying, so
    ''' IsStopPriceValid always reflects the latest value; IsLSPSaved is renotified because it
    ''' compares this value with the saved one.
    ''' </summary>
    Public Property StopPrice
        Get
            Return _stopPrice
        End Get
        Set(ByVal value)
            _stopPrice = value
            'StopPrice  Set from some sourse
            StopPriceCheck()
            OnPropertyChanged("StopPrice")
            OnPropertyChanged("StopPriceBinding")
            OnPropertyChanged("IsLSPSaved")
        End Set
    End Property
    Dim _stopResult As Double
    Public Property StopResult
        Get
            Return _stopResult
        End Get
        Set(ByVal value)
            _stopResult = value
            OnPropertyChanged("StopResult")
        End Set
    End Property
    Dim _limitPrice As Double
    ''' <summary>
    ''' As with StopPrice, every assignment reruns LimitPriceCheck and renotifies IsLSPSaved.
    ''' </summary>
    Public Property LimitPrice
        Get
            Return _limitPrice
        End Get
        Set(ByVal value)
            _limitPrice = value
            LimitPriceCheck()
            OnPropertyChanged("LimitPrice")
            OnPropertyChanged("IsLSPSaved")
        End Set
    End Property
    Dim _limitResult As Double
    Public Property LimitResult
        Get
            Return _limitResult
        End Get
        Set(ByVal value)
            _limitResult = value
            OnPropertyChanged("LimitResult")
        End Set
    End Property
    Dim _trailingStop As Double
    ''' <summary>
    ''' Typed as Object but backed by a Double, so an assigned value is converted to Double and
    ''' comparisons with it are late-bound.
    ''' </summary>
    Public Property TrailingStop As Object
        Get
            Return _trailingStop
        End Get
        Set(value As Object)
            _trailingStop = value
            OnPropertyChanged("TrailingStop")
            OnPropertyChanged("IsLSPSaved")
        End Set
    End Property

    Private _isFieldsValid As Boolean

    Public ReadOnly Property IsFieldsValid As Boolean
        Get
            ' Uses And rather than AndAlso, so all three flags are read; the form is valid only
            ' when limit, stop and trailing stop are all valid.
            Return IsLimitPriceValid And IsStopPriceValid And IsTrailingStopValid
        End Get
    End Property
    Private _isStopPriceValid As Boolean
    ''' <summary>
    ''' Each validity setter also raises IsFieldsValid, since that property has no field of its own
    ''' to notify from.
    ''' </summary>
    Public Property IsStopPriceValid As Boolean
        Get
            Return _isStopPriceValid
        End Get
        Set(value As Boolean)
            _isStopPriceValid = value
            OnPropertyChanged("IsFieldsValid")
            OnPropertyChanged("IsStopPriceValid")

        End Set
    End Property
    Private _isLimitPriceValid As Boolean
    Public Property IsLimitPriceValid As Boolean
        Get
            Return _isLimitPriceValid
        End Get
        Set(value As Boolean)
            _isLimitPriceValid = value
            OnPropertyChanged("IsFieldsValid")
            OnPropertyChanged("IsLimitPriceValid")
        End Set
    End Property
    Private _isTrailingStopValid As Boolean
    Public Property IsTrailingStopValid As Boolean
        Get
            Return _isTrailingStopValid
        End Get
        Set(value As Boolean)
            _isTrailingStopValid = value
            OnPropertyChanged("IsFieldsValid")
            OnPropertyChanged("IsTrailingStopValid")
        End Set
    End Property

#Region "IsLSPSaved (for control when Stop-Limit is saved|notsaved"
    ''' <summary>
    ''' True only when all three entered values equal those stored on the position; btnSave_Click
    ''' uses it to close without sending anything.
    ''' </summary>
    Public ReadOnly Property IsLSPSaved As Boolean
        Get
            Return (CurPosition IsNot Nothing AndAlso
                    (LimitPrice = CurPosition.dblPosLPrx And
                    StopPrice = CurPosition.dblPosSPrx And TrailingStop = CurPosition.intTrPips))
        End Get
    End Property
#End Region

#End Region

    ''' <summary>
    ''' When the position switches between account currency and price units, rerunning the price
    ''' handlers recomputes both result fields from the current prices.
    ''' </summary>
    Public Sub CurPositionPropertyChanged(s As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsResultInAccountCurrency" Then
            XamNumInput_LimitPrice_ValueChanged(Nothing, Nothing)
            XamNumInput_StopPrice_ValueChanged(Nothing, Nothing)
        End If
    End Sub
    Sub ChangePosition(ByVal position As clsPosition)
        ' A disabled root grid means the window is not accepting a new position, so the current
        ' one is kept.
        If Not rootGrid.IsEnabled Then
            Exit Sub
        End If

        ' The previous position's handlers are removed first so it no longer updates this window.
        If CurPosition IsNot Nothing Then
            RemoveHandler CurPosition.LSPStatusChangedEvent, lspStatus_Delegate
            RemoveHandler CurPosition.PropertyChanged, AddressOf CurPositionPropertyChanged
        End If
        ' With no position the old handlers are already detached, but CurPosition keeps its
        ' previous value.
        If position Is Nothing Then
            'Not connected with account
            Exit Sub
        End If
        AddHandler position.LSPStatusChangedEvent, lspStatus_Delegate
        AddHandler position.PropertyChanged, AddressOf CurPositionPropertyChanged

        CurPosition = position
        'Find instrument
        CurInstrument = Globals.oInstData.getInstrByDCode(position.strDispCode)
        If CurInstrument Is Nothing Then
            DeltaFormsManager.ShowDialogWindow("Error finding instrument " & position.strDispCode, "")
        End If
        If CurInstrument IsNot Nothing Then
            Dim strTrailingStopMask As String
            Dim i As Integer
            strTrailingStopMask = "nnnn"
            ' Majors and Crosses take the trailing stop in whole pips. Other kinds take it in
            ' price units with intRound decimals, e.g. intRound 2 gives step 0.01 and mask
            ' "nnnn.nn", and intRound 0 gives step 1 and mask "nnnn".
            If CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses Then
                XamNumInput_TrailingStop.SpinIncrement = 1
                txtTrailingStopUnit.Text = My.Resources.Resources.Pips
            Else
                XamNumInput_TrailingStop.SpinIncrement = 1 / (10 ^ CurInstrument.intRound)
                txtTrailingStopUnit.Text = CurInstrument.Currency
                If CurInstrument.intRound > 0 Then
                    strTrailingStopMask = strTrailingStopMask + "."
                End If
                For i = 1 To CurInstrument.intRound
                    strTrailingStopMask = strTrailingStopMask + "n"
                Next
            End If
            XamNumInput_TrailingStop.Mask = strTrailingStopMask
        End If
        ' The lock makes the limit-result handler ignore one change and clear itself, so loading
        ' the saved price does not recompute the price from a result; it is cleared again right
        ' after.
        lockLimitResultChanged = True
        LimitPrice = position.dblPosLPrx
        lockLimitResultChanged = False

        lockStopResultChanged = True
        StopPrice = position.dblPosSPrx
        lockStopResultChanged = False
        ' With a saved trailing stop, the lock makes the explicit trailing handler call below
        ' return before it recomputes StopPrice from the trailing distance, so the saved stop
        ' price is kept.
        If Not position.intTrPips = 0 Then
            lockTrailingStopChanged = True
        End If
        TrailingStop = position.intTrPips
        If Not position.intTrPips = 0 Then
            lockTrailingStopChanged = True
        End If


        ' Called directly to validate the loaded trailing value and, when no saved trailing stop
        ' exists, clear the typing flag.
        XamNumInput_TrailingStop_ValueChanged(Nothing, Nothing)
        OnPropertyChanged("LSPHeader")
        OnPropertyChanged("IsShortPosition")

    End Sub

#Region "Infillment of label"
    Public ReadOnly Property LSPHeader As String
        Get
            If CurPosition IsNot Nothing Then
                If (Not Globals.Company Is Nothing) AndAlso Globals.Company.SpreadBetting Then
                    ' In spread-betting mode the stake is the count divided by SpreadBettingSize,
                    ' e.g. count 20 with size 10 shows a stake of 2.
                    Return String.Format("Current position: {0}Stake {1} £/pt at {2} price", String.Empty, CurPosition.dblPosCount / CurInstrument.SpreadBettingSize, CurPosition.dblAverPrice.ToString(Globals.FormatDouble(CurInstrument.RoundProperty)))
                Else
                    ' Other modes choose the sold or bought resource format and pass the absolute
                    ' count, an empty string and the average price formatted to the instrument's
                    ' rounding.
                    If IsShortPosition Then

                        Return String.Format(My.Resources.Resources.LSPSoldHeader, Math.Abs(CurPosition.dblPosCount), String.Empty, CurPosition.dblAverPrice.ToString(Globals.FormatDouble(CurInstrument.RoundProperty)))

                    Else
                        Return String.Format(My.Resources.Resources.LSPBoughtHeader, Math.Abs(CurPosition.dblPosCount), String.Empty, CurPosition.dblAverPrice.ToString(Globals.FormatDouble(CurInstrument.RoundProperty)))
                    End If

                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

#End Region


#Region "Clear fields"

    'Clear input fields.
    Sub ClearFields()
        ' Each result is cleared before its price; assigning 0 to a price marks it valid through
        ' its setter check.
        LimitResult = 0
        LimitPrice = 0
        StopResult = 0
        StopPrice = 0

        TrailingStop = 0
    End Sub

    Sub ClearStop()
        StopResult = 0
        StopPrice = 0

        ' The trailing stop is cleared with the stop because the trailing handler derives
        ' StopPrice from it.
        TrailingStop = 0
    End Sub

    Sub ClearLimit()
        LimitResult = 0
        LimitPrice = 0

    End Sub
#End Region

#Region "validation"
    ' Checks Stop values
    Private Sub StopPriceCheck()

        ' Cancel stop order
        If StopPrice = 0 Then
            Me.IsStopPriceValid = True
            Return
        End If

        ' Without instrument, position or quotes the check returns early and leaves
        ' IsStopPriceValid at its previous value.
        If CurInstrument Is Nothing Or CurPosition Is Nothing Then Return

        ' Get bid and ask (close) price of position aligning by positions quantity
        Dim bid As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Bid)
        Dim ask As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Ask)
        Dim [short] As Boolean = False
        ' Here the flag is set for a positive position count, and the branch below then tests the
        ' stop against the bid side.
        If CurPosition.dblPosCount > 0 Then
            [short] = True
        End If
        If bid = 0 Or ask = 0 Then Return

        ' minGap is the spread rounded to the instrument's decimals; e.g. bid 1.1000 and ask
        ' 1.1002 with intRound 4 give 0.0002.
        Dim minGap = Math.Round(ask - bid, CurInstrument.intRound)

        ' Check that stopPrice not in stop-loss zone
        If [short] Then
            ' For a positive count the stop must lie in [bid/10, bid - 2*minGap]; with the example
            ' figures that is [0.11, 1.0996], and both ends are accepted since the tests are
            ' strict.
            If _
                StopPrice > bid - minGap * 2 Or
                StopPrice < bid / 10 Then
                Me.IsStopPriceValid = False
                Return    ' Do not save
            End If
        Else
            ' Otherwise the stop must lie in [ask + 2*minGap, ask*10]; with the example figures
            ' that is [1.1006, 11.002].
            If _
                StopPrice < ask + minGap * 2 Or
                StopPrice > ask * 10 Then
                Me.IsStopPriceValid = False
                Return    ' Do not save
            End If
        End If

        Me.IsStopPriceValid = True
    End Sub

    ' Check Limit values
    Private Sub LimitPriceCheck()

        ' Cancel limit order
        If LimitPrice = 0 Then
            Me.IsLimitPriceValid = True
            Return
        End If

        ' As in StopPriceCheck, missing data or zero quotes leave IsLimitPriceValid unchanged.
        If CurInstrument Is Nothing Or CurPosition Is Nothing Then Return


        ' Get bid and ask (close) price of position aligning by positions quantity
        Dim bid As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Bid)
        Dim ask As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Ask)
        Dim [short] As Boolean = False
        If CurPosition.dblPosCount > 0 Then
            [short] = True
        End If

        If bid = 0 Or ask = 0 Then Return

        Dim minGap = Math.Round(ask - bid, CurInstrument.intRound)

        ' Check that entry not in stop-loss zone
        If [short] Then
            ' For a positive count the limit must lie in [bid + 2*minGap, 10*bid]; with bid 1.1000
            ' and minGap 0.0002 that is [1.1004, 11.0].
            If _
                Me.LimitPrice < bid + minGap * 2 Or
                Me.LimitPrice > 10 * bid Then
                Me.IsLimitPriceValid = False
                Return    ' Do not save
            End If
        Else
            ' Otherwise the limit must lie in [ask/10, ask - 2*minGap]; with ask 1.1002 that is
            ' [0.11002, 1.0998].
            If _
                Me.LimitPrice > ask - minGap * 2 Or
                Me.LimitPrice < ask / 10 Then
                Me.IsLimitPriceValid = False
                Return    ' Do not save
            End If
        End If

        Me.IsLimitPriceValid = True
    End Sub
#End Region

    Private Sub CommandBinding_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btn_SetStopPrice_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If CurInstrument Is Nothing Then Exit Sub
        ' Get bid and ask (close) price of position aligning by positions quantity
        Dim ask As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Ask)
        Dim bid As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Bid)
        Dim minGap = Math.Round(ask - bid, CurInstrument.intRound)
        ' Places the stop two spreads beyond the closing side; e.g. for a negative count with ask
        ' 1.1002 and minGap 0.0002 it becomes 1.1006. The StopPrice setter then validates it, and
        ' this value sits exactly on the accepted boundary.
        If IsShortPosition Then
            StopPrice = ask + minGap * 2
        Else
            StopPrice = bid - minGap * 2
        End If
    End Sub

    Private Sub btn_SetLimitPrice_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If CurInstrument Is Nothing Then Exit Sub
        ' Get bid and ask (close) price of position aligning by positions quantity
        Dim ask As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Ask)
        Dim bid As Double = CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Bid)

        Dim minGap = Math.Round(ask - bid, CurInstrument.intRound)
        ' Places the limit two spreads inside the closing side; for a positive count with bid
        ' 1.1000 it becomes 1.1004, the nearest value LimitPriceCheck accepts.
        If IsShortPosition Then
            LimitPrice = ask - minGap * 2
        Else
            LimitPrice = bid + minGap * 2
        End If

    End Sub

    Private Sub btn_ClearStop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ClearStop()
    End Sub

    Private Sub btn_ClearLimit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ClearLimit()
    End Sub


#Region "Procedure for new LSP value from server"
    ''' <summary>
    ''' Only the limit and stop statuses are stored; btnSave_Click marks StopStatus for both stop
    ''' and trailing changes.
    ''' </summary>
    Private Sub LSPStatusChangedEventHandler(ByVal limitStatus_ As LSP_REQ_STATUS, ByVal stopStatus_ As LSP_REQ_STATUS, ByVal trsStatus_ As LSP_REQ_STATUS)
        LimitStatus = limitStatus_
        StopStatus = stopStatus_
    End Sub

#End Region

#Region "Changed LSP value"
    ' Source of change for simultaneous changed values of edit boxes
    Private lockLimitPriceChanged As Boolean
    Private lockLimitResultChanged As Boolean
    Private lockStopPriceChanged As Boolean
    Private lockStopResultChanged As Boolean
    Private lockTrailingStopChanged As Boolean

#Region "stopPriceTextBox"
    Private Sub XamNumInput_LimitResult_ValueChanged(sender As Object, e As EventArgs)
        ' A set lock means this change came from loading a saved price; it is consumed here so
        ' only one change is skipped.
        If lockLimitResultChanged Then
            lockLimitResultChanged = False
            Exit Sub
        End If

        ' A zero count would divide by zero in the conversion below, so nothing is recomputed.
        If CurPosition Is Nothing OrElse CurPosition.dblPosCount = 0 Then Exit Sub

        If CurPosition.IsResultInAccountCurrency Then
            Dim err As DTError = DTError.NoError
            ' The conversion factor mp multiplies the result when it is shown in account currency;
            ' if it cannot be obtained, the result is zeroed instead of converted.
            Dim mp As Double = calc.GetFMMrktPrx(CurPosition.oFM, "BS", err)
            If Not err = DTError.NoError Then
                LimitResult = 0
                Return
            End If
            ' Inverse of the result formula: price = result / mp / count + average; e.g. result
            ' 50, mp 1, count 1000, average 1.1000 gives 1.1500.
            LimitPrice = LimitResult / mp / CurPosition.dblPosCount + CurPosition.dblAverPrice
        Else
            LimitPrice = LimitResult / CurPosition.dblPosCount + CurPosition.dblAverPrice
        End If

    End Sub
    Private Sub XamNumInput_LimitPrice_ValueChanged(sender As Object, e As EventArgs)

        ' A zero limit means no limit order, so the result is zeroed too.
        If (LimitPrice = 0) Then
            LimitResult = 0
            LimitPrice = 0
            Exit Sub
        End If

        ' A value exactly one spin step, such as a single spin up from an empty field, is replaced
        ' by the default limit from btn_SetLimitPrice_Click.
        If LimitPrice = XamNumInput_LimitPrice.SpinIncrement Then
            btn_SetLimitPrice_Click(Nothing, Nothing)
            Exit Sub
        End If

        If CurPosition Is Nothing Then Exit Sub

        If CurPosition.IsResultInAccountCurrency Then
            Dim err As DTError = DTError.NoError
            Dim mp As Double = calc.GetFMMrktPrx(CurPosition.oFM, "BS", err)
            If Not err = DTError.NoError Then
                LimitResult = 0
                Return
            End If
            ' Result = (price - average) * count * mp; e.g. price 1.0950, average 1.1000, count
            ' -1000, mp 1 gives 5.
            LimitResult = (LimitPrice - CurPosition.dblAverPrice) * CurPosition.dblPosCount * mp
        Else
            LimitResult = (LimitPrice - CurPosition.dblAverPrice) * CurPosition.dblPosCount
        End If

    End Sub
#End Region
#Region "stopResultTextBox"
    Private Sub XamNumInput_StopResult_ValueChanged(sender As Object, e As EventArgs)
        If lockStopResultChanged Then
            lockStopResultChanged = False
            Exit Sub
        End If

        If CurPosition Is Nothing OrElse CurPosition.dblPosCount = 0 Then Exit Sub
        If CurPosition.IsResultInAccountCurrency Then
            Dim err As DTError = DTError.NoError
            Dim mp As Double = calc.GetFMMrktPrx(CurPosition.oFM, "BS", err)
            If Not err = DTError.NoError Then
                ' On conversion failure the result is zeroed, as in the limit path.
                StopResult = 0
                Return
            End If

            ' Same inverse conversion as the limit result: price = result / mp / count + average.
            StopPrice = StopResult / mp / CurPosition.dblPosCount + CurPosition.dblAverPrice
        Else
            StopPrice = StopResult / CurPosition.dblPosCount + CurPosition.dblAverPrice
        End If

    End Sub

    Private Sub XamNumInput_StopPrice_ValueChanged(sender As Object, e As EventArgs)
        ' This lock is consumed here if set, skipping one recomputation of the stop result.
        If lockStopPriceChanged Then
            lockStopPriceChanged = False
            Exit Sub
        End If

        ' The user clicks on up down control of stop input
        If StopPrice = 0 Then
            StopResult = 0
            StopPrice = 0
            ' Clearing the stop also clears the trailing stop, whose handler would otherwise
            ' derive a new stop price.
            TrailingStop = 0
            Exit Sub
        End If

        ' As for the limit, a value of exactly one spin step is replaced by the default stop from
        ' btn_SetStopPrice_Click.
        If StopPrice = XamNumInput_StopPrice.SpinIncrement Then
            btn_SetStopPrice_Click(Nothing, Nothing)
            Exit Sub
        End If

        If CurPosition Is Nothing Then Exit Sub

        If CurPosition.IsResultInAccountCurrency Then
            Dim err As DTError = DTError.NoError
            Dim mp As Double = calc.GetFMMrktPrx(CurPosition.oFM, "BS", err)
            If Not err = DTError.NoError Then
                StopResult = 0
                Return
            End If

            ' Same formula as the limit result; e.g. stop 1.0950, average 1.1000, count 1000, mp 1
            ' gives -50.
            StopResult = (StopPrice - CurPosition.dblAverPrice) * CurPosition.dblPosCount * mp
        Else
            StopResult = (StopPrice - CurPosition.dblAverPrice) * CurPosition.dblPosCount
        End If

    End Sub


#End Region

#End Region

#Region "Button Save Click"

    ' Save all entered values of stop/limit, if there is values to save
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim res As DTError

            ' Nothing to send when the entries already match the position or the position is flat.
            If Me.IsLSPSaved Or Me.PositionClosed Then
                Me.Close()
                Exit Sub
            End If

            If Not Me.IsLimitPriceValid Then
                DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.WrongLimitPrice, "")
                Exit Sub
            End If

            If Not Me.IsStopPriceValid Then
                DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.WrongStopPrice, "")
                Exit Sub
            End If


            ' Builds the change mask; e.g. only stop and trailing changed gives 2 Or 4 = 6.
            Me.intWP = 0
            If Me.LimitPrice <> CurPosition.dblPosLPrx Then
                Me.intWP = Me.intWP Or 1
            End If

            If Me.StopPrice <> CurPosition.dblPosSPrx Then
                Me.intWP = Me.intWP Or 2
            End If

            If Me.TrailingStop <> CurPosition.intTrPips Then
                Me.intWP = Me.intWP Or 4
            End If
            Dim trailingStop_val As Double

            trailingStop_val = Me.TrailingStop
            ' For kinds other than Majors and Crosses the price-unit distance is scaled by
            ' 10^intRound_Pips before sending; e.g. 0.05 with intRound_Pips 2 becomes 5.
            If Not CurInstrument.Kind = InstrumentKind.Majors And Not CurInstrument.Kind = InstrumentKind.Crosses Then
                trailingStop_val = trailingStop_val * (10 ^ CurInstrument.intRound_Pips)
            End If
            res = Globals.oPosData.SendLSP(CurPosition.lngClnPosID, Me.LimitPrice, Me.StopPrice, Me.intWP, trailingStop_val, CurPosition.IsLogicalPos, 0, 1, False)
            ' A busy background worker ends the click silently, leaving the window open for
            ' another try.
            If res = DTError.BackgroundWorkerBusy Then
                Exit Sub
            End If

            'Do other succesful actions
            If Not res = DTError.NoError Then
                DeltaFormsManager.ShowDialogWindow(Globals.GetErrorDescr(res), "")
                Exit Sub
            End If


            ' When the position already holds the entered values after rounding to the
            ' instrument's decimals, the request needs no status tracking and the window closes.
            If Math.Round(CurPosition.dblPosSPrx, CurInstrument.intRound) = Math.Round(Me.StopPrice, CurInstrument.intRound) And Math.Round(CurPosition.dblPosLPrx, CurInstrument.intRound) = Math.Round(Me.LimitPrice, CurInstrument.intRound) And CurPosition.intTrPips = Me.TrailingStop Then
                Me.Close()
                Exit Sub
            End If

            'Volume was changed - notify user and waiting update of order
            If (intWP And 1) = 1 Then
                LimitStatus = LSP_REQ_STATUS.REQUESTED
            End If

            If (intWP And 2) = 2 Or (intWP And 4) = 4 Then
                StopStatus = LSP_REQ_STATUS.REQUESTED
            End If

        Catch ex As Exception

            ' Any exception is only written to the error log, so the window stays open with no
            ' message shown.
            Util1.WriteToErrorLog("frmLSPos btnSave_Click : " + ex.Message)
        End Try
    End Sub

#End Region

    Private Sub XamNumInput_TrailingStop_ValueChanged(sender As Object, e As EventArgs)
        ' callback for trailing logic
        If TrailingStop = 0 Then
            ' cancel trailing
            Me.IsTrailingStopValid = True
            ' A zero distance cancels trailing and is always valid.
            mDontSetMinimalTrailingStopPrice = False
            Exit Sub
        End If

        If CurInstrument Is Nothing Then Exit Sub
        Dim SmlTS As Double

        ' SmlTS is the minimum distance, three spreads rounded to intRound_Pips, converted to pips
        ' for Majors and Crosses; e.g. a spread of 0.0002 with intRound_Pips 4 gives 0.0006, or 6
        ' pips.
        SmlTS = Math.Round((CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Ask) - CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Bid)) * 3, CurInstrument.intRound_Pips)
        If CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses Then
            SmlTS = SmlTS * (10 ^ CurInstrument.intRound_Pips)
        End If
        If TrailingStop < SmlTS Then
            Dim minimalTrailingStop_prx_treshold As Double
            ' Outside typing, a value below the minimum jumps to a default of four spreads, 8 pips
            ' in the example, unless it equals one spin step below the minimum (5 pips there).
            If Not mDontSetMinimalTrailingStopPrice _
                And Not TrailingStop = Math.Round(SmlTS - XamNumInput_TrailingStop.SpinIncrement, CurInstrument.intRound) Then
                minimalTrailingStop_prx_treshold = Math.Round((CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Ask) - CurInstrument.GetBidAskByQty(CLng(CurPosition.dblPosCount), BidAsk.Bid)) * 4, CurInstrument.intRound_Pips)
                If CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses Then
                    minimalTrailingStop_prx_treshold = minimalTrailingStop_prx_treshold * (10 ^ CurInstrument.intRound_Pips)
                End If
                'SetMinimumTrailingStop
                TrailingStop = minimalTrailingStop_prx_treshold
                Exit Sub
            Else
                ' A value one step below the minimum, reached by spinning down from it, cancels
                ' trailing by setting it to 0.
                If TrailingStop = Math.Round(SmlTS - XamNumInput_TrailingStop.SpinIncrement, CurInstrument.intRound) Then
                    TrailingStop = 0
                    Exit Sub
                End If

            End If


            ' A typed value below the minimum stays but is marked invalid, and the stop price is
            ' still derived from it below.
            Me.IsTrailingStopValid = False
        Else
            Me.IsTrailingStopValid = True
        End If

        ' After a saved position is loaded, the lock skips deriving StopPrice once so the saved
        ' stop stays.
        If lockTrailingStopChanged Then
            lockTrailingStopChanged = False
            mDontSetMinimalTrailingStopPrice = False

            Exit Sub
        End If
        ' For a negative count the stop is placed above the displayed quote price, otherwise below
        ' it; e.g. price 1.1000 and 8 pips with intRound_Pips 4 give 1.0992 for a positive count.
        If CurPosition.dblPosCount < 0 Then
            If CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses Then
                Me.StopPrice = Me.quoteDisplayBidAsk.Price + Me.TrailingStop / (10 ^ CurInstrument.intRound_Pips)
            Else
                Me.StopPrice = Me.quoteDisplayBidAsk.Price + Me.TrailingStop
            End If
        Else
            If CurInstrument.Kind = InstrumentKind.Majors Or CurInstrument.Kind = InstrumentKind.Crosses Then
                Me.StopPrice = Me.quoteDisplayBidAsk.Price - Me.TrailingStop / (10 ^ CurInstrument.intRound_Pips)
            Else
                Me.StopPrice = Me.quoteDisplayBidAsk.Price - Me.TrailingStop
            End If
        End If
        mDontSetMinimalTrailingStopPrice = False
    End Sub

    Private Sub XamNumInput_TrailingStop_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Any key press in the trailing box marks the next value as typed, turning off snapping to
        ' the minimum.
        mDontSetMinimalTrailingStopPrice = True
    End Sub


    Private Sub imgCondOrders_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Opens the conditional-orders window with the order object when the order list still
            ' holds it, otherwise with the order id only.
            If Not CurPosition Is Nothing AndAlso CurPosition.isFromCondOrder Then
                Dim cndpos As clsOrder = Globals.oOrdrData.GetOrdItem(CurPosition.PositionOpenOrdId)
                If Not cndpos Is Nothing Then
                    DeltaFormsManager.OpenConditionalOrders(cndpos)
                Else
                    DeltaFormsManager.OpenConditionalOrders(CurPosition.PositionOpenOrdId)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("positions OpenCondOrdersForm " + ex.Message)
        End Try
    End Sub


    Private Sub PositionPropertyChanged(ByVal s As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' A change to the saved limit or stop on the position can change whether the entries count
        ' as saved.
        If e.PropertyName = "dblPosLPrx" Or
            e.PropertyName = "dblPosSPrx" Then

            OnPropertyChanged("IsLSPSaved")
        ElseIf e.PropertyName = "dblPosCount" Then
            OnPropertyChanged("IsShortPosition")
            OnPropertyChanged("LSPHeader")
            ' A count of 0 marks the position as closed, after which Save only closes the window.
            PositionClosed = CurPosition.dblPosCount = 0
        End If
    End Sub

    Private Sub frmLSPos_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Detaches all three handlers so the position no longer calls into this closed window.
        If CurPosition IsNot Nothing Then
            RemoveHandler CurPosition.LSPStatusChangedEvent, lspStatus_Delegate
            RemoveHandler CurPosition.PropertyChanged, AddressOf CurPositionPropertyChanged
            RemoveHandler CurPosition.PropertyChanged, AddressOf PositionPropertyChanged
        End If
    End Sub

End Class
