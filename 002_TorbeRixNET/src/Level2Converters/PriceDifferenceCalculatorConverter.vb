' Computes the price difference for a level 2 row: the bound open price minus the average price,
' less a per-unit fee from GetL2Fee. A parameter of "A" reverses the sign of the difference. When
' the count is non-zero and the values(4) flag is off, the result becomes an amount by multiplying
' by the count, which is scaled to units for currency pairs. Otherwise the result is shown as
' signed pips.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports TorbeRix.NET.Classes

Namespace Level2Converters

    Public Class PriceDifferenceCalculatorConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values As Object(), ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
            Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each binding As Object In values
                If binding Is DependencyProperty.UnsetValue Then
                    Return "0"
                End If
            Next

            Dim open_price As Double = CDbl(values(0))
            Dim avgprice As Double = CDbl(values(1))
            Dim instr As clsInstr = CType(values(3), clsInstr)
            Dim posTrX As Boolean = CBool(values(4))
            Dim posCount As Double = CDbl(values(5))
            Dim oRes As Double
            Dim Dir As String = CStr(parameter)
            Dim dblFee As Double

            ' A non-positive open price yields "0" before any fee lookup.
            If open_price <= 0 Then
                Return "0"
            End If

            dblFee = GetL2Fee(posCount, avgprice, instr)

            oRes = open_price - avgprice
            If UCase(Dir) = "A" Then
                oRes = oRes * -1
            End If
            oRes = oRes - dblFee
            ' Example: a difference of 0.005 with a count of 2 on a non-currency instrument gives
            ' 0.01, returned without fixed formatting.
            If (Not posTrX) And posCount <> 0 Then
                oRes = Math.Round(oRes, instr.intRound)
                If instr.Kind = InstrumentKind.Majors Or instr.Kind = InstrumentKind.Crosses Then
                    posCount = posCount * oClnPrms.lngOneLot
                End If
                oRes = oRes * posCount
                Return oRes.ToString()
            Else
                ' Example: a difference of 0.0050 with intRound 5 and intRound_Pips 4 becomes
                ' 0.0050 × 10^4 = 50, rounded to one decimal and shown as "+50". A zero result
                ' prints "0" with no sign.
                oRes = Math.Round(oRes * 10 ^ instr.intRound_Pips, instr.intRound - instr.intRound_Pips)
                Return oRes.ToString("+###0.#####;-###0.#####;0")
            End If
        End Function


        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Returns a fee per unit of quantity in the instrument's currency, picking a size tier
        ''' from oLevel2OrdersData.collL2Fees. With no order price it falls back to Level2Bid. It
        ''' returns 0 when the count or price is still not positive, and on any exception, which is
        ''' logged.
        ''' </summary>
        Private Function GetL2Fee(l2cnt As Double, ordPrice1 As Double, instrument As clsInstr) As Double
            Dim l2Fee As Double
            Dim dblRes As Double

            Try
                If ordPrice1 <= 0 Then ordPrice1 = instrument.Level2Bid
                If l2cnt <= 0 Or ordPrice1 <= 0 Then Return 0

                Dim c As String 'currency
                Dim fee As clsL2Fee
                If instrument.Kind = InstrumentKind.Majors Or instrument.Kind = InstrumentKind.Crosses Then
                    c = instrument.DispCode.Substring(0, 3)
                    l2cnt = l2cnt * oClnPrms.lngOneLot

                    ' For currency pairs, the tier threshold is 10000 units of count times
                    ' oClnPrms.lngOneLot. The per-unit fee is the coefficient divided by one
                    ' million, priced in the pair's first three letters.
                    If l2cnt <= 10000 Then
                        fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T2*Q10000")
                    Else
                        fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T2*Q100000000")
                    End If
                    If fee IsNot Nothing Then
                        Dim feePerc As Double = fee.dblL2FeeCoeff
                        dblRes = l2cnt * (feePerc / 1000000.0)
                        l2Fee = feePerc / 1000000.0
                    End If
                Else
                    c = instrument.Currency

                    ' Other instruments compare the notional value, count times price, with 10000.
                    ' They charge twice the spread times the coefficient per unit, in the
                    ' instrument's own currency.
                    If l2cnt * ordPrice1 <= 10000 Then
                        fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T5*Q10000")
                    Else
                        fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T5*Q100000000")
                    End If
                    If fee IsNot Nothing Then
                        Dim feePerc As Double = fee.dblL2FeeCoeff
                        dblRes = l2cnt * ((instrument.dblSpread * 2) * feePerc)
                        l2Fee = (instrument.dblSpread * 2) * feePerc
                    End If
                End If

                Dim dd As DTError
                ' The fee is converted into the instrument currency. If no tier entry was found,
                ' the fee stays 0.
                l2Fee = calc.CurrConvert(c, l2Fee, instrument.Currency, "BS", dd)

                Return l2Fee
            Catch ex As Exception
                WriteToErrorLog("Level2ViewModel.GetL2Tax error: " + ex.Message)
                Return 0
            End Try

        End Function
    End Class
End Namespace
