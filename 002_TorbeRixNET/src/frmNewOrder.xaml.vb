' Hosts the new-order window together with an instrument comparer and the WPF multi-value
' converters behind its readouts. The window forwards each OpenNewOrder overload to
' NewOrderControl and completes instrument drag-and-drop through Globals.InstrArranegementManager.
' The converters read positional binding arrays, consult shared state in Globals such as company
' settings, client currency and positions, and call calc for currency conversion, margin, fee and
' stake figures, returning display strings. The trade-value, margin, fee and status converters
' show a placeholder while key inputs are unset, log exceptions through WriteToErrorLog and then
' return an empty string; no converter here supports ConvertBack.
Imports TorbeRix.NET.Converters
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Interaction logic for frmNewOrder.xaml
''' </summary>
Partial Public Class frmNewOrder
    Inherits TorbeRix.NET.Controls.MyWindowClass

    ''' <summary>
    ''' Each OpenNewOrder overload only forwards its arguments to the same-named overload on
    ''' NewOrderControl; the window adds no logic of its own.
    ''' </summary>
    Public Sub OpenNewOrder()
        NewOrderControl.OpenNewOrder()
    End Sub

    Public Sub OpenNewOrder(ByVal dispCode As String, ByVal sendedQuantity As Long)
        NewOrderControl.OpenNewOrder(dispCode, sendedQuantity)
    End Sub

    Public Sub OpenNewOrder(instrument_ As clsInstr, sendedQuantity As Long)
        NewOrderControl.OpenNewOrder(instrument_, sendedQuantity)
    End Sub

    Public Sub OpenNewOrder(instrument_ As clsInstr, stopPrice_ As Double, limitPrice_ As Double, orderType As OrdType, ordBuySell_ As BuySell)
        NewOrderControl.OpenNewOrder(instrument_, stopPrice_, limitPrice_, orderType, ordBuySell_)
    End Sub

    ''' <summary>
    ''' Completes a drop: once the left button is no longer pressed and a dragged instrument is
    ''' pending, it becomes the control's selected instrument, and the drag is cleared so it is
    ''' applied only once.
    ''' </summary>
    Private Sub NewOrderWindow_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If e.LeftButton <> Input.MouseButtonState.Pressed Then
            If Not Globals.InstrArranegementManager.DraggedInstrument Is Nothing Then
                NewOrderControl.SelectedInstrument = Globals.InstrArranegementManager.DraggedInstrument
                Globals.InstrArranegementManager.ClearCurrentDrag()
            End If
        End If
    End Sub

    Private Sub NewOrderWindow_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Reuses the move handler; at button-up LeftButton already reads Released, so a pending
        ' dragged instrument is applied at once instead of on the next mouse move.
        Me.NewOrderWindow_MouseMove(sender, e)
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Any command routed to this binding closes the window.
        Me.Close()
    End Sub

End Class

''' <summary>
''' Orders instruments by DispCode with VB string operators, so the result follows the project's
''' Option Compare setting; a null instrument throws, while a Nothing DispCode compares as an empty
''' string.
''' </summary>
Public Class SortInstrumentsAlphabeticalOrder
    Implements System.Collections.Generic.IComparer(Of clsInstr)

    Public Function Compare(x As clsInstr, y As clsInstr) As Integer Implements System.Collections.Generic.IComparer(Of clsInstr).Compare
        If x.DispCode > y.DispCode Then Return 1
        If x.DispCode = y.DispCode Then Return 0
        Return -1
    End Function
End Class

Namespace Converters
    ''' <summary>
    ''' Ignores the first bound value and passes the second through when it is a String; any other
    ''' value, including an unset one, yields Nothing.
    ''' </summary>
    Public Class InstrumentToFeedCodeConverter
        Implements IMultiValueConverter
        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim feedCode As String = TryCast(values(1), String)
            Return feedCode
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Builds the trade-value text. Values by position: 0 stake, 1 instrument kind, 2 price
    ''' configuration, 3 and 4 the prices for a negative and a positive direction, 5 and 6 the
    ''' prices for configurations 1 to 3, 7 the currency handed to CurrConvert, 8 position currency,
    ''' 9 stake-used flag, 10 open position; the converter parameter gives the direction.
    ''' </summary>
    Public Class NewOrderTradeValueConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            ' These seven slots must all be set before anything is computed; otherwise the
            ' placeholder "0" is shown.
            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Or values(2) Is DependencyProperty.UnsetValue Or values(4) Is DependencyProperty.UnsetValue Or
                values(5) Is DependencyProperty.UnsetValue Or values(6) Is DependencyProperty.UnsetValue Or values(7) Is DependencyProperty.UnsetValue Then
                Return "0"
            End If

            Try
                Dim intDir As Integer
                ' A missing parameter leaves intDir at 0, which returns "0" on the next line, as
                ' an explicit zero does.
                If Not parameter Is Nothing Then intDir = CType(parameter, System.Int32)

                If intDir = 0 Then Return "0"

                Dim dblPrice As Double
                Dim currCode As String = values(7)
                Dim posCurrCode As String = values(8)
                Dim Valta2 As Double
                Dim strVAlta As String = String.Empty
                ' strBS starts as "B" and becomes "S" for a negative direction; it is the side
                ' passed to CurrConvert.
                Dim strBS As String = "B"
                Dim sh As Boolean = False
                Dim bStakeUsed As Boolean = values(9)
                Dim posOpen As clsPosition = values(10)

                ' Stake mode values the order from the chosen price and stake; without it the text
                ' describes the existing open position instead.
                If bStakeUsed Then

                    'If calc For Spread Betting
                    If intDir < 0 Then
                        strBS = "S"
                    End If
                    Dim stake As Double = values(0)
                    Dim new_instrKind As InstrumentKind = CType(values(1), InstrumentKind)
                    ' Configuration 0 and unknown values take the market price for the direction;
                    ' 1 and 2 take slot 5 or 6 but show nothing for a sell; 3 takes slot 5
                    ' labelled Limit for a buy or slot 6 labelled Stop otherwise.
                    Select Case CType(values(2), System.Int32)
                        Case 0
                            If intDir < 0 Then
                                dblPrice = values(3)
                            Else
                                dblPrice = values(4)
                            End If
                        Case 1
                            If intDir < 0 Then
                                Return String.Empty
                            End If
                            dblPrice = values(5)
                        Case 2
                            If intDir < 0 Then
                                Return String.Empty
                            End If
                            dblPrice = values(6)
                        Case 3
                            If intDir > 0 Then
                                dblPrice = values(5)
                                strVAlta = My.Resources.Limit & " "
                            Else
                                dblPrice = values(6)
                                strVAlta = My.Resources.StopOrder & " "
                            End If
                        Case Else
                            If intDir < 0 Then
                                dblPrice = values(3)
                            Else
                                dblPrice = values(4)
                            End If
                    End Select

                    ' =-same as amount in currency
                    If (new_instrKind <> InstrumentKind.Majors And new_instrKind <> InstrumentKind.Crosses) Or Globals.Company.SpreadBetting Then
                        Dim lot As Double = stake
                        Valta2 = dblPrice * lot
                        If posCurrCode <> Globals.oClnPrms.strClnCurrency Then
                            sh = True
                        End If

                    Else
                        'Lot Amount
                        Dim lot As Double = Globals.BASE_LOT * stake
                        ' Majors and Crosses scale the stake by Globals.BASE_LOT; when the
                        ' position currency equals the client currency the lot amount itself is
                        ' the value with no price applied, otherwise price × lot is converted.
                        If posCurrCode <> Globals.oClnPrms.strClnCurrency Then
                            sh = True
                            Valta2 = dblPrice * lot
                        Else
                            Valta2 = lot
                        End If

                    End If


                    ' Conversion to the client currency starts from the slot-7 currency, while the
                    ' decision to convert was made on the slot-8 position currency.
                    If sh = True Then
                        Dim cie As DTError
                        Valta2 = calc.CurrConvert(currCode, Valta2, Globals.oClnPrms.strClnCurrency, strBS, cie)
                    End If
                    ' Example: configuration 3 on a buy prefixes the Limit resource text and a
                    ' space, so 1234.567 shows as that prefix, 1,234.57 in the current culture's
                    ' separators, a space and the client currency code.
                    Return strVAlta & Math.Round(Valta2, 2).ToString("###,##0.00") & " " & Globals.oClnPrms.strClnCurrency
                Else

                    ' Without stake mode, a buy direction with an open position shows its size and
                    ' average price (as a £/pt stake via calc.QtyToStake for spread betting), a
                    ' sell direction shows its result and currency, and anything else falls
                    ' through to the empty string.
                    If intDir > 0 Then
                        If Not posOpen Is Nothing Then
                            If Not Globals.Company Is Nothing AndAlso Globals.Company.SpreadBetting Then
                                Return calc.QtyToStake(posOpen.dblPosCount, posOpen.CurInstrument.SpreadBettingSize) & " £/pt at " & posOpen.dblAverPrice
                            Else
                                Return posOpen.dblPosCount.ToString("###,##0") & " x " & posOpen.dblAverPrice
                            End If
                        End If

                    Else
                        If Not posOpen Is Nothing Then
                            Return My.Resources.PL & " " & posOpen.dblResult & " " & posOpen.PosCurrID
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any failure, such as a slot that cannot be cast, is logged and the empty string
                ' below is returned.
                WriteToErrorLog("frmNewOrder.vb NewOrderTradeValueConverter: " & ex.Message)

            End Try
            Return String.Empty
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

            Throw New NotSupportedException

        End Function
    End Class

    ''' <summary>
    ''' Builds the required-margin text. Values by position: 0 stake, 1 instrument, 3 price
    ''' configuration, 4 and 5 the prices picked by configuration, 6 the buy/sell side, 7 stake-used
    ''' flag. A positive parameter prices a buy; any other non-null parameter prices a sell with the
    ''' stake negated.
    ''' </summary>
    Public Class NewOrderRequiredMarginConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Then Return "0"

            Try
                Dim strMsgHedg As String = String.Empty
                Dim dblPositionCount As Double = 0
                Dim dblMargin_Old As Double = 0
                Dim new_Stake As Double = values(0)
                Dim new_instrument As clsInstr = values(1)
                Dim new_OrdPriceConfig As Integer = values(3)
                Dim bStakeUsed As Boolean = values(7)

                Dim dblPr As Double = 0
                ' No instrument, like a null parameter further down, returns the empty string.
                If new_instrument Is Nothing Then Return strMsgHedg

                ' The existing position count for the same DispCode goes into both margin calls;
                ' without a position it stays 0.
                Dim pos As clsPosition = Globals.oPosData.GetPosItem(new_instrument.DispCode)
                If Not pos Is Nothing Then
                    dblPositionCount = pos.dblPosCount
                    dblMargin_Old = pos.dblPosMargin
                End If

                If (new_instrument.Kind = InstrumentKind.Majors) Or (new_instrument.Kind = InstrumentKind.Crosses) Then
                    ' Majors and Crosses multiply the stake by Globals.BASE_LOT, as the fee and
                    ' trade-value converters also do.
                    new_Stake = new_Stake * Globals.BASE_LOT
                End If

                ' The string case labels are compared numerically with the Integer setting;
                ' configuration 0 leaves the price at 0, and 3 takes slot 5 for a Buy side and
                ' slot 4 otherwise.
                Select Case new_OrdPriceConfig
                    Case "0"
                        dblPr = 0
                    Case "1" ' bar in buy price
                        dblPr = values(4)

                    Case "2" ' bar in sell price
                        dblPr = values(5)

                    Case "3" ' Limit or Stop
                        If values(6) = BuySell.Buy Then
                            dblPr = values(5)
                        Else
                            dblPr = values(4)
                        End If

                End Select

                ' Any configuration other than 0 is passed to GetOrderMargin as the limit-order
                ' flag.
                Dim bUsedAsLimitOrder As Boolean = new_OrdPriceConfig <> 0 ' Not clicked on market price


                Dim dblTotalMarginRelease As Double
                Dim dblNewTotalMargin As Double
                Dim cie As DTError


                If Not parameter Is Nothing Then
                    If parameter > 0 Then ' Buy order
                        ' The margin is rounded and formatted with group separators here; the
                        ' subtraction on the following lines relies on late-bound conversion of
                        ' these strings back to numbers.
                        strMsgHedg = Math.Round(calc.GetOrderMargin(new_Stake, dblPositionCount, new_instrument, cie, dblPr, False, bUsedAsLimitOrder), 2).ToString("###,##0.00")
                        If Not bStakeUsed Then
                            ' Without stake mode the shown figure becomes GetTotalFM minus (order
                            ' margin minus released margin): e.g. margin 500, released 200 and
                            ' GetTotalFM 10,000 give 9,700.00.
                            strMsgHedg = strMsgHedg - Math.Round(calc.GetOrderReleasedMargin(new_Stake, dblPositionCount, new_instrument, cie, dblPr), 2).ToString("###,##0.00")
                            dblTotalMarginRelease = calc.GetTotalFM(cie)
                            strMsgHedg = Math.Round(dblTotalMarginRelease - strMsgHedg, 2).ToString("###,##0.00")
                        End If
                        strMsgHedg = My.Resources.Buy & " " & strMsgHedg

                    Else
                        ' The sell path mirrors the buy path with the stake negated and prefixes
                        ' the Sell resource text.
                        strMsgHedg = Math.Round(calc.GetOrderMargin(-new_Stake, dblPositionCount, new_instrument, cie, dblPr, False, bUsedAsLimitOrder), 2).ToString("###,##0.00")
                        If Not bStakeUsed Then
                            strMsgHedg = strMsgHedg - Math.Round(calc.GetOrderReleasedMargin(-new_Stake, dblPositionCount, new_instrument, cie, dblPr), 2).ToString("###,##0.00")
                            dblNewTotalMargin = calc.GetTotalFM(cie)
                            strMsgHedg = Math.Round(dblNewTotalMargin - strMsgHedg, 2).ToString("###,##0.00")
                        End If
                        strMsgHedg = My.Resources.Sell & " " & strMsgHedg

                    End If
                End If

                Return strMsgHedg

            Catch ex As Exception
                WriteToErrorLog("frmNewOrder.vb NewOrderRequiredMarginConverter: " & ex.Message)

            End Try

            Return String.Empty

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

    ''' <summary>
    ''' Builds the fee text in stake mode or the pip-value text otherwise. Values: 0 stake, 1
    ''' instrument, 2 price, 3 stake-used flag, 4 price configuration, 5 buy price, 6 sell price;
    ''' slots 0 to 2 must be set or "0" is shown.
    ''' </summary>
    Public Class NewOrderFeeConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Or values(2) Is DependencyProperty.UnsetValue Then Return "0"

            Try
                Dim sh As Double = 0
                Dim new_Stake As Double = values(0)
                Dim new_instrument As clsInstr = values(1)
                Dim new_Price As Double = values(2)
                Dim bstakeUsed As Boolean = values(3)
                Dim bprice As Integer = values(4)
                Dim dblPrice_BUY As Double = values(5)
                Dim dblPrice_SELL As Double = values(6)
                Dim cie1 As DTError = DTError.NoError
                Dim cie As DTError = DTError.NoError
                If bstakeUsed Then

                    If Not new_instrument Is Nothing Then

                        ' Configurations 1 and 3 price at slot 5, 2 at slot 6, and any other keeps
                        ' the bound slot-2 price.
                        If bprice = 1 Or bprice = 3 Then
                            new_Price = dblPrice_BUY
                        ElseIf bprice = 2 Then
                            new_Price = dblPrice_SELL
                        End If
                        ' Majors and Crosses scale by BASE_LOT; other kinds except Futures become
                        ' stake × price converted to EUR, or to GBP for spread betting; Futures
                        ' pass the raw stake to GetFee.
                        If (new_instrument.Kind = InstrumentKind.Majors) Or (new_instrument.Kind = InstrumentKind.Crosses) Then
                            new_Stake = new_Stake * Globals.BASE_LOT

                        ElseIf new_instrument.Kind <> InstrumentKind.Futures Then
                            If Not Globals.Company.SpreadBetting Then
                                new_Stake = calc.CurrConvert(new_instrument.Currency, new_Stake * new_Price, "EUR", "BS", cie1)

                            Else
                                new_Stake = calc.CurrConvert(new_instrument.Currency, new_Stake * new_Price, "GBP", "BS", cie1)

                            End If

                        End If

                        sh = calc.GetFee(new_Stake, new_instrument.intFeeType, cie)

                    End If
                    ' With no instrument the fee stays 0 and is still formatted.
                    Return sh.ToString(Globals.FormatDouble(2))

                Else

                    Dim dblPip As Double = 0

                    If Not new_instrument Is Nothing Then
                        If (new_instrument.Kind = InstrumentKind.Majors) Or (new_instrument.Kind = InstrumentKind.Crosses) Then
                            new_Stake = new_Stake * Globals.BASE_LOT

                        End If
                        ' Pip value is one unit at the instrument's pip precision times the stake:
                        ' intRound_Pips 4 and a stake of 10,000 give 0.0001 × 10,000 = 1, which is
                        ' then converted to the client currency.
                        dblPip = 0.1 ^ new_instrument.intRound_Pips * new_Stake
                        dblPip = calc.CurrConvert(new_instrument.Currency, dblPip, Globals.oClnPrms.strClnCurrency, "BS", cie)
                    End If

                    ' Rounded to the instrument's pip digits and shown with 2 to 5 decimals; with
                    ' no instrument this line raises an exception, which the catch turns into the
                    ' empty string.
                    Return Math.Round(dblPip, new_instrument.intRound_Pips).ToString("###,##0.00###")

                End If

            Catch ex As Exception
                WriteToErrorLog("frmNewOrder.vb NewOrderFeeConverter: " & ex.Message)

            End Try
            Return String.Empty

        End Function


        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

            Throw New NotSupportedException


        End Function
    End Class

    ''' <summary>
    ''' Builds the order status line from the clsNewOrd in slot 1, with slot 0 only checked for
    ''' being set. Spread-betting companies get fixed English formats showing the stake in £/pt;
    ''' others get resource formats showing OrderCount.
    ''' </summary>
    Public Class NewOrderDisplayStatusConverter

        Implements System.Windows.Data.IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Then Return String.Empty

            Try
                Dim ord As clsNewOrd = TryCast(values(1), clsNewOrd)
                Dim strMessage As String = String.Empty
                If Not ord Is Nothing Then

                    If Not Globals.Company Is Nothing AndAlso Globals.Company.SpreadBetting Then
                        ' Only an executed market order that is not IsGATOrder shows the execution
                        ' price, rounded to 5 places; other market orders show the DispCode
                        ' instead.
                        If ord.OrderType = OrdType.Market And ord.OrderStatus = OrdStatus.Executed And Not ord.IsGATOrder Then
                            strMessage = String.Format("ID {0}, Stake {1} £/pt at {2} Price {3} - {4}", ord.lngOrdID, ord.OrderStake, ord.OrderBS, Math.Round(ord.ExecutionPrice, 5), ord.OrderStatus)
                        ElseIf ord.OrderType = OrdType.Market Then
                            strMessage = String.Format("ID {0}, Stake {1} £/pt {2} {3} - {4}", ord.lngOrdID, ord.OrderStake, ord.OrderBS, ord.DispCode, ord.OrderStatus)
                        ElseIf ord.OrderType = OrdType.Limit Then
                            strMessage = String.Format("Limit {0}, Stake {1} £/pt at {2} Price {3} - {4}", ord.lngOrdID, ord.OrderStake, ord.OrderBS, Math.Round(ord.LimitPrice, 5), ord.OrderStatus)
                        ElseIf ord.OrderType = OrdType.Stop_ Then
                            strMessage = String.Format("Stop {0}, Stake {1} £/pt at {2} Price {3} - {4}", ord.lngOrdID, ord.OrderStake, ord.OrderBS, ord.StopPrice, ord.OrderStatus)
                        ElseIf ord.OrderType = OrdType.OCO Then

                            strMessage = String.Format("OCO {0}, Stake {1} £/pt {2} L {3} S {4} - {5}", ord.lngOrdID, ord.OrderStake, ord.OrderBS, ord.LimitPrice, ord.StopPrice, ord.OrderStatus)
                        End If
                        ' Returning here keeps the spread-betting text from being overwritten; an
                        ' order type other than Market, Limit, Stop_ or OCO leaves the message
                        ' empty.
                        Return strMessage

                    End If

                    If ord.OrderType = OrdType.Market And ord.OrderStatus = OrdStatus.Executed And Not ord.IsGATOrder Then
                        strMessage = String.Format(My.Resources.NewOrderStatusMessage_Executed, ord.lngOrdID, ord.OrderBS, ord.OrderCount, Math.Round(ord.ExecutionPrice, 5), ord.OrderStatus)

                    ElseIf ord.OrderType = OrdType.Market Then
                        strMessage = String.Format(My.Resources.NewOrderStatusMessage_NotExecuted, ord.lngOrdID, ord.OrderBS, ord.OrderCount, ord.DispCode, ord.OrderStatus)

                    ElseIf ord.OrderType = OrdType.Limit Then
                        strMessage = String.Format(My.Resources.NewOrderStatusMessage_Limit, ord.lngOrdID, ord.OrderBS, ord.OrderCount, Math.Round(ord.LimitPrice, 5), ord.OrderStatus)

                    ElseIf ord.OrderType = OrdType.Stop_ Then
                        strMessage = String.Format(My.Resources.NewOrderStatusMessage_Stop, ord.lngOrdID, ord.OrderBS, ord.OrderCount, Math.Round(ord.StopPrice, 5), ord.OrderStatus)

                    ElseIf ord.OrderType = OrdType.OCO Then
                        strMessage = String.Format(My.Resources.NewOrderStatusMessage_OCO, ord.lngOrdID, ord.OrderBS, ord.OrderCount, Math.Round(ord.LimitPrice, 5), Math.Round(ord.StopPrice, 5), ord.OrderStatus)

                    End If

                    ' An order of any other type returns the empty message; a value in slot 1 that
                    ' is not a clsNewOrd falls through to the empty string at the end.
                    Return strMessage

                End If

            Catch ex As Exception
                WriteToErrorLog("frmNewOrder.vb NewOrderDisplayStatusConverter: " & ex.Message)

            End Try
            Return String.Empty

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
