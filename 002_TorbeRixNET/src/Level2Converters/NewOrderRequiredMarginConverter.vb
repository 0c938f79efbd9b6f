' Builds the "Buy : " or "Sell : " margin text for a new order from a multi-binding of lot count,
' instrument, a selector, two hedge coefficients and a flag. The position count for the instrument
' is read from Globals.oPosData, and the lot count is scaled to units for Majors and Crosses.
' GetOrderMargin is then reduced by GetOrderReleasedMargin and subtracted from GetTotalFM. When
' the flag in values(5) is set, the raw order margin is shown instead.
Imports System.Windows
Imports System.Windows.Data

Namespace Level2Converters
    Public Class NewOrderRequiredMarginConverter : Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            ' While the lot count or instrument binding is unresolved, the number 0 is returned
            ' rather than a string.
            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Then Return 0
            Dim value As String = String.Empty
            Dim pos As Double
            Dim lots As Double
            Dim instr As clsInstr
            Dim p As clsPosition
            Dim qnt As Integer
            Dim orderMargin As Double
            Dim IsPositionend As Boolean = False
            Dim hed_coeff As Double = 0.0F
            lots = CDbl(values(0))
            instr = CType(values(1), clsInstr)
            qnt = CInt(values(2))
            IsPositionend = CBool(values(5))
            If instr IsNot Nothing Then
                p = Globals.oPosData.GetPosItem(instr.DispCode)
                If p IsNot Nothing Then
                    pos = p.dblPosCount
                End If
                'calculate required margin for maximum possible quantity, as opposite direction position
                If instr.Kind = InstrumentKind.Majors Or instr.Kind = InstrumentKind.Crosses Then
                    lots = lots * Globals.BASE_LOT
                End If

                ' A selector of 0 takes the hedge coefficient from values(3) and a selector of 1
                ' takes it from values(4). Any other value leaves the coefficient at zero.
                If qnt = CDbl("0") Then
                    hed_coeff = values(3)
                ElseIf qnt = CDbl("1") Then
                    hed_coeff = values(4)
                End If

                Dim e As DTError = DTError.NoError
                Dim marginNeeded As String = String.Empty

                ' With no ConverterParameter, or with no instrument, the result stays an empty
                ' string.
                If parameter IsNot Nothing Then
                    'calculate required margin for well position, as opposite direction position

                    If (parameter < 0) Then
                        orderMargin = Math.Round(GetOrderMargin(-lots, pos, instr, e, hed_coeff, False, False), 2)
                        If Not IsPositionend Then
                            ' The released margin is rounded and formatted to two decimals, then
                            ' parsed back before it is subtracted. For example, an order margin of
                            ' 150.00 and a released margin of 40.00 leave 110.00. With GetTotalFM
                            ' returning 1000, the text becomes "Sell : 890.00".
                            orderMargin = (orderMargin - CDbl(Math.Round(GetOrderReleasedMargin(-lots, pos, instr, e, hed_coeff), 2).ToString("###,##0.00")))
                            Dim AccountTotalFM As Double = GetTotalFM(e)
                            marginNeeded = Math.Round(AccountTotalFM - orderMargin, 2).ToString("###,##0.00")
                            value = marginNeeded
                        Else
                            value = orderMargin.ToString("###,##0.00")
                        End If
                        value = "Sell : " & value
                    Else
                        orderMargin = Math.Round(GetOrderMargin(lots, pos, instr, e, hed_coeff, False, False), 2)
                        If Not IsPositionend Then
                            orderMargin = (orderMargin - CDbl(Math.Round(GetOrderReleasedMargin(lots, pos, instr, e, hed_coeff), 2).ToString("###,##0.00")))
                            Dim AccountTotalFM As Double = GetTotalFM(e)
                            marginNeeded = Math.Round(AccountTotalFM - orderMargin, 2).ToString("###,##0.00")
                            value = marginNeeded
                        Else
                            value = orderMargin.ToString("###,##0.00")
                        End If
                        value = "Buy : " & value
                    End If
                End If

            End If
            Return value

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
