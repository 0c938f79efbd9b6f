' WPF binding converters that turn instrument quotes, order prices and flags into visibility,
' brushes, booleans, input masks and display strings. The price-check converters share one input
' layout: values(0) holds the instrument, values(1) the buy flag and values(2) the entered price.
' They return Visible or Brushes.Red when the price falls inside a band around the current quote,
' where the band's width comes from the spread. BrushToToolTipTextConverter matches that same
' shared Brushes.Red instance to produce a warning text. Only VisibilityToBoolean, BooleanInvertor
' and GreaterThanZeroConvertor implement ConvertBack; every other converter throws
' NotSupportedException there and so suits one-way bindings only.
Imports System.Globalization
Imports System.Windows

Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports TorbeRix.Contracts
Imports TorbeRix.NET.Objects
Imports Infragistics.Windows.DataPresenter
Imports TorbeRix.Interface

Namespace Converters

    ''' <summary>
    ''' Multi-binding converter that shows an element (Visible) when a limit price lies inside the
    ''' quote band for its side, and hides it otherwise.
    ''' </summary>
    Public Class LimitPriceToVisibilityConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' Any failure, such as a missing array element or a non-numeric price, lands in the Catch
        ''' and yields Hidden, so a bad binding silently hides the element.
        ''' </summary>
        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                Dim intBid As Double
                Dim intAsk As Double
                '================================================================
                '  Parameter 0 holds the Instrument
                '  Parameter 1 holds the "IsBuy" boolean
                '  Parameter 2 holds the LimitPrice
                '================================================================
                Dim frmInstr As clsInstr = TryCast(values(0), clsInstr)


                Dim bIsBuy As Boolean
                Dim intMinimumIncrement As Double
                ' CDbl throws on DependencyProperty.UnsetValue or non-numeric text, and the Catch
                ' turns that into Hidden.
                Dim intLimitPrice = CDbl(values(2))

                ' This check runs only after values(2) has been converted, so a bad price is
                ' handled by the Catch even when the instrument is missing.
                If frmInstr Is Nothing Then Return Visibility.Hidden
                With frmInstr
                    intBid = .Bid : intAsk = .Ask
                End With

                ' With no ConverterParameter, values(1) is taken as the buy flag and the margin is
                ' the full spread. With "LSP", the flag is inverted and the margin is half the
                ' spread. Any other parameter leaves bIsBuy False and the margin 0.
                If parameter Is Nothing Then
                    bIsBuy = CBool(values(1))


                    ' Example: bid 1.2000, ask 1.2004, intRound 4 gives a margin of 0.0004.
                    intMinimumIncrement = Math.Round(intAsk - intBid, frmInstr.intRound)
                ElseIf parameter = "LSP" Then
                    ' Not on an Object operand is late-bound, so values(1) must convert to Boolean
                    ' or the Catch returns Hidden.
                    bIsBuy = Not values(1)

                    ' Example: bid 1.2000, ask 1.2004, intRound 4 gives (0.0004)/2 = 0.0002.
                    intMinimumIncrement = Math.Round((intAsk - intBid) / 2, frmInstr.intRound)
                End If

                ' A buy is flagged when the limit is below ask plus margin. With ask 1.2004 and
                ' margin 0.0004, a limit of 1.2007 shows Visible and 1.2008 stays Hidden. A sell
                ' is flagged when the limit is above bid minus margin.
                If bIsBuy Then
                    If intLimitPrice < intAsk + intMinimumIncrement Then Return Visibility.Visible
                Else
                    If intLimitPrice > intBid - intMinimumIncrement Then Return Visibility.Visible
                End If

                Return Visibility.Hidden
            Catch ex As Exception
                Return Visibility.Hidden
            End Try

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class


    ''' <summary>
    ''' Colors a stop price red when it sits inside the quote band for its side, and gray otherwise.
    ''' Any exception also gives gray.
    ''' </summary>
    Public Class StopPriceToBrushConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert


            Try


                Dim intBid As Double
                Dim intAsk As Double
                '================================================================
                '  Parameter 0 holds the Instrument
                '  Parameter 1 holds the "IsBuy" boolean
                '  Parameter 2 holds the StopPrice
                '================================================================
                Dim frmInstr As clsInstr = TryCast(values(0), clsInstr)
                Dim bIsBuy As Boolean
                Dim dMinimumIncrement As Double
                Dim intStopPrice = CDbl(values(2))

                If frmInstr Is Nothing Then Return Brushes.Gray
                With frmInstr
                    intBid = .Bid : intAsk = .Ask
                End With

                ' A zero bid or ask is treated as "no quote yet" and yields gray before any margin
                ' is computed.
                If intBid = 0 Or intAsk = 0 Then Return Brushes.Gray

                ' Same parameter handling as the limit converters: no parameter means full spread
                ' and the flag as given; "LSP" means half spread and the flag inverted.
                If parameter Is Nothing Then
                    bIsBuy = CBool(values(1))

                    dMinimumIncrement = Math.Round(intAsk - intBid, frmInstr.intRound)

                ElseIf parameter = "LSP" Then
                    bIsBuy = Not values(1)

                    dMinimumIncrement = Math.Round((intAsk - intBid) / 2, frmInstr.intRound)
                End If

                If bIsBuy Then
                    ' The buy test runs opposite to the limit check: a buy stop is red when it is
                    ' above bid minus margin. Example: bid 1.2000 and margin 0.0004 put the
                    ' threshold at 1.1996, so 1.1997 is red and 1.1995 is gray. A sell stop is red
                    ' when it is below ask plus margin.
                    If intStopPrice > intBid - dMinimumIncrement Then Return Brushes.Red
                Else
                    If intStopPrice < intAsk + dMinimumIncrement Then Return Brushes.Red
                End If

                Return Brushes.Gray


            Catch ex As Exception
                Return Brushes.Gray
            End Try

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
    ''' <summary>
    ''' Brush counterpart of LimitPriceToVisibilityConverter: the same band test, returning Red
    ''' instead of Visible. Unlike that converter, it also returns gray when the bid or ask is zero.
    ''' </summary>
    Public Class LimitPriceToBrushConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            Try

                Dim intBid As Double
                Dim intAsk As Double
                '================================================================
                '  Parameter 0 holds the Instrument
                '  Parameter 1 holds the "IsBuy" boolean
                '  Parameter 2 holds the LimitPrice
                '================================================================
                Dim frmInstr As clsInstr = TryCast(values(0), clsInstr)


                Dim bIsBuy As Boolean
                Dim intMinimumIncrement As Double
                Dim intLimitPrice = CDbl(values(2))

                If frmInstr Is Nothing Then Return Brushes.Gray

                With frmInstr
                    intBid = .Bid : intAsk = .Ask
                End With

                ' Zero quotes short-circuit to gray, so a price entered before the first tick is
                ' never marked red.
                If intBid = 0 Or intAsk = 0 Then Return Brushes.Gray

                If parameter Is Nothing Then
                    bIsBuy = CBool(values(1))

                    intMinimumIncrement = Math.Round(intAsk - intBid, frmInstr.intRound)
                ElseIf parameter = "LSP" Then
                    bIsBuy = Not values(1)

                    intMinimumIncrement = Math.Round((intAsk - intBid) / 2, frmInstr.intRound)
                End If

                If bIsBuy Then
                    ' Example: ask 1.2004 and margin 0.0004 make a buy limit of 1.2005 red, since
                    ' 1.2005 < 1.2008. A sell limit is red when it is above bid minus margin.
                    If intLimitPrice < intAsk + intMinimumIncrement Then Return Brushes.Red
                Else
                    If intLimitPrice > intBid - intMinimumIncrement Then Return Brushes.Red
                End If

                Return Brushes.Gray

            Catch ex As Exception
                Return Brushes.Gray
            End Try

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Stop-price check for new conditional orders. It works against the instrument's FakeBid and
    ''' FakeAsk, and widens them by OriginalSpread as given, with no rounding and no
    ''' ConverterParameter handling.
    ''' </summary>
    Public Class NewCondOrderStopPriceToBrushConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            Try

                Dim intFakeBid As Double
                Dim intFakeAsk As Double
                '================================================================
                '  Parameter 0 holds the Instrument
                '  Parameter 1 holds the "IsBuy" boolean
                '  Parameter 2 holds the LimitPrice
                '================================================================
                Dim frmInstr As clsInstrExtended = TryCast(values(0), clsInstrExtended)


                Dim bIsBuy As Boolean
                Dim intOderiginalSpread As Double
                Dim intLimitPrice = CDbl(values(2))
                ' A zero price is red before the instrument is even examined, so an empty entry is
                ' flagged even when values(0) is not a clsInstrExtended.
                If intLimitPrice = 0 Then Return Brushes.Red
                If frmInstr Is Nothing Then Return Brushes.Gray

                With frmInstr
                    intFakeBid = .FakeBid : intFakeAsk = .FakeAsk
                    intOderiginalSpread = .OriginalSpread
                End With

                ' A zero FakeBid or FakeAsk means no reference quote and yields gray.
                If intFakeBid = 0 Or intFakeAsk = 0 Then Return Brushes.Gray

                bIsBuy = CBool(values(1))


                If bIsBuy Then
                    ' Example: FakeBid 1.3000 and OriginalSpread 0.0002 give a threshold of
                    ' 1.2998, so a buy stop of 1.2999 is red and 1.2997 is gray. A sell stop is
                    ' red when it is below FakeAsk plus the spread.
                    If intLimitPrice > intFakeBid - intOderiginalSpread Then Return Brushes.Red
                Else
                    If intLimitPrice < intFakeAsk + intOderiginalSpread Then Return Brushes.Red
                End If

                Return Brushes.Gray

            Catch ex As Exception
                Return Brushes.Gray
            End Try

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Limit-price check for new conditional orders. It uses the same inputs and zero-price rule as
    ''' the stop variant, with the buy and sell comparisons swapped.
    ''' </summary>
    Public Class NewCondOrderLimitPriceToBrushConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            Try

                Dim intFakeBid As Double
                Dim intFakeAsk As Double
                '================================================================
                '  Parameter 0 holds the Instrument
                '  Parameter 1 holds the "IsBuy" boolean
                '  Parameter 2 holds the LimitPrice
                '================================================================
                Dim frmInstr As clsInstrExtended = TryCast(values(0), clsInstrExtended)

                Dim bIsBuy As Boolean
                Dim intOriginalSpread As Double
                Dim intLimitPrice = CDbl(values(2))

                If intLimitPrice = 0 Then Return Brushes.Red
                If frmInstr Is Nothing Then Return Brushes.Gray

                With frmInstr
                    intFakeBid = .FakeBid : intFakeAsk = .FakeAsk
                    intOriginalSpread = .OriginalSpread
                End With

                If intFakeBid = 0 Or intFakeAsk = 0 Then Return Brushes.Gray

                bIsBuy = CBool(values(1))

                If bIsBuy Then
                    ' Example: FakeAsk 1.3002 and OriginalSpread 0.0002 give 1.3004, so a buy
                    ' limit of 1.3003 is red and 1.3005 is gray. A sell limit is red when it is
                    ' above FakeBid minus the spread.
                    If intLimitPrice < intFakeAsk + intOriginalSpread Then Return Brushes.Red
                Else
                    If intLimitPrice > intFakeBid - intOriginalSpread Then Return Brushes.Red
                End If

                Return Brushes.Gray

            Catch ex As Exception
                Return Brushes.Gray
            End Try

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
    ''' <summary>
    ''' Computes the quote for a quantity: the lot count is scaled to units and passed to the
    ''' instrument's GetBidAskByQty, using the bid by default or the ask when the parameter is "A".
    ''' </summary>
    Public Class MarketPriceConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object,
        ByVal targetType As System.Type, ByVal parameter As Object,
        ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            ' Any binding source that has not resolved yet yields 0.0 instead of throwing during
            ' conversion.
            For Each CurrentObject As Object In values
                If CurrentObject Is DependencyProperty.UnsetValue Then Return 0.0
            Next

            '-----------------------------------------------------------------------------
            '   Parameter 0 holds the instrument
            '   Parameter 1 holds the lot count
            '   Parameter 2 (optional) can tell if we are buying/A(ask) or selling/B(bid)
            '-----------------------------------------------------------------------------
            Try

                ' CType, unlike TryCast, throws when values(0) is some other type. The Catch logs
                ' that and the method falls through to 0.0.
                Dim instr As clsInstr = CType(values(0), clsInstr)
                Dim lngLotCount = CDbl(values(1))
                Dim kind As BidAsk = BidAsk.Bid

                If instr IsNot Nothing Then
                    ' Under Company.SpreadBetting every instrument's count is scaled by
                    ' SpreadBettingSize. Otherwise only Majors and Crosses are multiplied by
                    ' oClnPrms.lngOneLot, and other kinds pass the lot count through unchanged.
                    If Company.SpreadBetting Then
                        lngLotCount *= instr.SpreadBettingSize
                    Else
                        If instr.Kind = InstrumentKind.Majors Or instr.Kind = InstrumentKind.Crosses Then
                            lngLotCount *= oClnPrms.lngOneLot
                        End If
                    End If
                    ' Any parameter other than "A", including Nothing, keeps the bid side.
                    If parameter = "A" Then kind = BidAsk.Ask

                    If instr IsNot Nothing Then
                        ' CLng rounds the scaled count to a whole quantity before the lookup.
                        ' Example: 1.5 lots times a lot size of 100000 gives 150000.
                        Dim dblConverted As Double = instr.GetBidAskByQty(CLng(lngLotCount), kind)
                        Return dblConverted
                    End If


                End If

            Catch ex As Exception
                ' Failures are written to the error log and the method falls through to 0.0, so
                ' the bound price shows zero rather than breaking the binding.
                WriteToErrorLog("AddSpreadConverter : " & ex.Message)
            End Try

            Return 0.0

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type,
        ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

    ''' <summary>
    ''' Returns True when the watched instrument's ask or bid rose since the last call, False when
    ''' it fell, and Nothing when it is unchanged or the parameter is neither "Ask" nor "Bid".
    ''' </summary>
    Public Class PriceToColorConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            ' The converter is stateful: each rise or fall writes the new price into LastAsk or
            ' LastBid on the bound object. A second evaluation with the same quote therefore
            ' returns Nothing, not the previous direction.
            Dim ww = TryCast(values(0), WatchQuotesClsInstr)
            If ww Is Nothing Then Return Nothing


            Dim type = CType(parameter, String)
            Select Case type
                Case "Ask"
                    ' Example: LastAsk 1.1000 and a current ask of 1.0998 set LastAsk to 1.0998
                    ' and return False. A later ask of 1.1001 returns True.
                    If ww.LastAsk > ww.Instrument.Ask Then
                        ww.LastAsk = ww.Instrument.Ask
                        Return False
                    ElseIf ww.LastAsk < ww.Instrument.Ask Then
                        ww.LastAsk = ww.Instrument.Ask
                        Return True
                    End If
                Case "Bid"
                    If ww.LastBid > ww.Instrument.Bid Then
                        ww.LastBid = ww.Instrument.Bid
                        Return False
                    ElseIf ww.LastBid < ww.Instrument.Bid Then
                        ww.LastBid = ww.Instrument.Bid
                        Return True
                    End If
            End Select

            Return Nothing

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Gives a red border when the bound quantity is zero and gray otherwise. Unresolved sources
    ''' and conversion failures also give gray.
    ''' </summary>
    Public Class QuantityToBorderBrushConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                For Each CurrentObject As Object In values
                    If CurrentObject Is DependencyProperty.UnsetValue Then Return Brushes.Gray
                Next

                Dim value As Double = CDbl(values(0))
                ' values(1) must still convert to Integer. If it does not, the exception is logged
                ' and the result is gray even when the quantity is zero.
                Dim volume As Integer = CInt(values(1))

                If value = 0 Then
                    Return Brushes.Red
                End If

                Return Brushes.Gray


            Catch ex As Exception
                WriteToErrorLog("QuantityToBorderBrushConverter : " & ex.Message)
            End Try
            Return Brushes.Gray
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Joins the first two bound values as "first/second". For example, 5 and 10 give "5/10". Both
    ''' must be non-null, because ToString is called on each.
    ''' </summary>
    Public Class TilesStringConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

            Dim firstValue As String = values(0).ToString()
            Dim secondValue As String = values(1).ToString()

            Dim valueim = firstValue & "/" & secondValue

            Return valueim
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

            Throw New NotSupportedException()

        End Function
    End Class
    ''' <summary>
    ''' Formats a price to a bound number of decimals. values(0) is the price, values(1) the digit
    ''' count, and FormatDouble supplies the format string for that count.
    ''' </summary>
    Public Class PriceToFormatedPriceConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each CurrentObject As Object In values
                ' Unresolved bindings render as an empty string instead of "0".
                If CurrentObject Is DependencyProperty.UnsetValue Then Return String.Empty
            Next

            Dim value As Double = CDbl(values(0))
            Dim digits As Double = CDbl(values(1))

            Return value.ToString(FormatDouble(CInt(digits)))

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Two-way bridge between Visibility and Boolean. Only Visible maps to True. On the way back,
    ''' True gives Visible and False gives Collapsed, so a Hidden source comes back as Collapsed.
    ''' </summary>
    Public Class VisibilityToBoolean
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' The comparison of an Object with an enum is late-bound, relying on Option Strict
            ' Off.
            If value = Visibility.Visible Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            If value Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Function
    End Class

    ''' <summary>
    ''' Negates the value in both directions, so the same instance works for two-way Boolean
    ''' bindings.
    ''' </summary>
    Public Class BooleanInvertor
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return Not value
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Not value
        End Function
    End Class

    ''' <summary>
    ''' Late-bound test of value &gt; 0 in both directions. ConvertBack applies the same test rather
    ''' than inverting it, so a True coming back becomes a comparison of True with 0.
    ''' </summary>
    Public Class GreaterThanZeroConvertor
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return (value > 0)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return (value > 0)
        End Function
    End Class

    ''' <summary>
    ''' Builds an Infragistics input mask from a decimal count: seven "n" placeholders, then a point
    ''' and one "n" per decimal. For example, 4 gives "nnnnnnn.nnnn", and 0 or any negative count
    ''' gives "nnnnnnn" with no point.
    ''' </summary>
    Public Class RoundToXamNumInputMaskConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim intRoundValue As Integer = CInt(value)
            Dim strMask As String = "nnnnnnn"
            If intRoundValue > 0 Then strMask &= "."
            For intDigit As Integer = 1 To intRoundValue
                strMask &= "n"
            Next
            Return strMask

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Like RoundToXamNumInputMaskConverter but with a leading "+" and eight integer placeholders.
    ''' For example, 2 gives "+nnnnnnnn.nn".
    ''' </summary>
    Public Class SignalsRoundToXamNumInputMaskConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim intRoundValue As Integer = CInt(value)

            Dim strMask As String = "+nnnnnnnn"

            If intRoundValue > 0 Then strMask &= "."

            For intDigit As Integer = 1 To intRoundValue
                strMask &= "n"
            Next
            Return strMask
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class


    ''' <summary>
    ''' Turns the brush produced by the price-check converters into a tooltip: "Wrong Price!" for
    ''' red, Nothing for anything else.
    ''' </summary>
    Public Class BrushToToolTipTextConverter
        Implements IValueConverter


        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim brush As SolidColorBrush = TryCast(value, SolidColorBrush)
            If brush IsNot Nothing Then
                ' The test is reference equality with the shared Brushes.Red instance the
                ' converters above return, so a separately created red SolidColorBrush would not
                ' match.
                If brush Is Brushes.Red Then Return "Wrong Price!"

                Return Nothing
            Else
                Return Nothing

            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Passes values(0) through when it is a clsInstr and returns Nothing otherwise. The other
    ''' bound values only make the multi-binding re-evaluate and are not read.
    ''' </summary>
    Public Class InstrumentFakeConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try

                Dim frmInstr As clsInstr = TryCast(values(0), clsInstr)

                If frmInstr IsNot Nothing Then Return frmInstr

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Uses the ConverterParameter as a composite format string over all bound values. For example,
    ''' "{0} - {1}" with 3 and 7 gives "3 - 7".
    ''' </summary>
    Public Class StringFormatConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each CurrentObject As Object In values
                ' One unresolved source blanks the whole string, so a partial result is never
                ' shown.
                If CurrentObject Is DependencyProperty.UnsetValue Then Return String.Empty
            Next

            Return String.Format(parameter, values)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
