' Three multi-binding converters split one price into the three text pieces of a quote display,
' chosen by the shared UserSettings.QuotesView. Each reads values(0) price, values(1) pips,
' values(2) intRound and values(3) intDefaultRound and formats the price with
' FormatDouble(intRound). In SpreadBetting view the second and third converters also read
' values(4). In the cases traced below, the three converters cut the same string at matching
' positions, so the pieces concatenate back to the formatted price; Normal view puts the whole
' price in the middle piece. An unset input returns Nothing, a zero price or NaN pips returns an
' empty string, and caught exceptions yield an empty result.
Imports System.Windows.Data
Imports System.Windows
Imports TorbeRix.NET.DeltaUserSettings
Imports TorbeRix.Library.Business
Imports System.Text

Namespace QuoteDisplayConverters
    ''' <summary>
    ''' Leading piece: empty in Normal and SpreadBetting, the characters before the pips digits in
    ''' Extended, and everything before startIndex in other views.
    ''' </summary>
    Public Class PricePart1Converter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim pipsPart As String = ""
            Dim pricePart1 As String = ""

            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Or values(2) Is DependencyProperty.UnsetValue Or values(3) Is DependencyProperty.UnsetValue Then _
                Return Nothing

            ' These are implicit late-bound conversions; a Nothing in a slot converts to 0, so a
            ' missing price ends in the empty-string return below.
            Dim price As Double = values(0)
            Dim pips As Double = values(1)
            Dim intRound As Integer = values(2)
            Dim intDefaultRound As Integer = values(3)
            Dim strPrice As String = price.ToString(FormatDouble(intRound))

            Try
                If price = 0 Or Double.IsNaN(pips) Then Return ""

                ' CInt rounds to the nearest integer, with banker's rounding on .5; only the digit
                ' count is used, in the default branch. An overflow ends in the outer Catch.
                Dim intPips As Integer = CInt(pips)

                Select Case UserSettings.QuotesView
                    Case QuotesViews.Normal
                        Return String.Empty

                    Case QuotesViews.Extended
                        strPrice = price.ToString(FormatDouble(intRound))

                        ' Example with intRound 5 and intDefaultRound 4: "1.23456" loses its last
                        ' three characters, giving "1.23", while PricePart2 takes "45" and
                        ' PricePart3 "6". With equal rounds, "1.2345" loses two characters, giving
                        ' "1.23". Prices too short to cut show "0".
                        If intRound <> intDefaultRound Then
                            If strPrice.Length > 3 Then
                                pipsPart = strPrice.Substring(0, strPrice.Length - 3)

                            Else
                                pipsPart = "0"
                            End If

                        Else
                            If strPrice.Length > 2 Then
                                pipsPart = strPrice.Substring(0, strPrice.Length - 2)

                            Else
                                pipsPart = "0"
                            End If


                        End If

                        Return pipsPart

                    Case QuotesViews.SpreadBetting
                        Return String.Empty

                    ' Default view: the pips digit count locates decimalCharIndex, the last
                    ' character of the middle piece. startIndex marks its first character,
                    ' normally one position earlier.
                    Case Else
                        Dim pipsLength As Integer = intPips.ToString().Length
                        Dim numberOfDecimals As Integer = 0
                        Dim decimalCharIndex As Integer
                        Dim startIndex As Integer

                        If intRound <> intDefaultRound Then
                            numberOfDecimals = 1
                        End If

                        ' Example: "1.23456" with pips 45 (two digits) and differing rounds gives
                        ' 7 − 2 − 1 = 4, pointing at "4". Its neighbour "3" is a digit, so
                        ' startIndex is 3, and the pieces are "1.2", "34" and "56".
                        decimalCharIndex = strPrice.Length - pipsLength - numberOfDecimals

                        ' A negative index, when the pips have more digits than the price string,
                        ' throws on the character lookup and ends in the outer Catch with an empty
                        ' string.
                        If decimalCharIndex <> 0 Then
                            ' On the decimal separator the index steps back one digit and the
                            ' piece starts one earlier: "12.34" with three pips digits gives index
                            ' 2, then 1 and startIndex 0, so the pieces are "", "12" and ".34".
                            If Not Char.IsDigit(strPrice(decimalCharIndex)) Then
                                decimalCharIndex -= 1

                                If decimalCharIndex <> 0 Then
                                    startIndex = decimalCharIndex - 1
                                End If

                            ElseIf Not Char.IsDigit(strPrice(decimalCharIndex - 1)) Then
                                ' A separator just before the index is pulled into the middle
                                ' piece, which then spans three characters: "12.34" with two pips
                                ' digits gives index 3 and startIndex 1, so the pieces are "1",
                                ' "2.3" and "4".
                                startIndex = decimalCharIndex - 2

                            Else
                                startIndex = decimalCharIndex - 1
                            End If
                        End If

                        Try
                            ' A startIndex of 0, which is also the default when decimalCharIndex
                            ' is 0, leaves nothing before the middle piece.
                            If startIndex <> 0 Then
                                pricePart1 = strPrice.Substring(0, startIndex)
                            End If

                        Catch ex As Exception
                        End Try
                End Select

            Catch
            End Try

            Return pricePart1

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()

        End Function
    End Class

    ''' <summary>
    ''' Middle piece: the whole price in Normal and the two pips digits in Extended. In
    ''' SpreadBetting it is the price without its last intRound − spreadBetValueLength characters,
    ''' and in other views it runs from startIndex to decimalCharIndex inclusive.
    ''' </summary>
    Public Class PricePart2Converter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim pipsPart As String = ""
            Dim pricePart2 As String = ""

            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Or values(2) Is DependencyProperty.UnsetValue Or values(3) Is DependencyProperty.UnsetValue Then _
                Return Nothing

            Dim Price As Double = values(0)
            Dim Pips As Double = values(1)
            Dim intRound As Integer = values(2)
            Dim intDefaultRound As Integer = values(3)
            Dim strPrice As String = Price.ToString(FormatDouble(intRound))

            If Price = 0 Or Double.IsNaN(Pips) Then Return ""

            Try
                Dim intPips As Integer = CInt(Pips)

                Select Case UserSettings.QuotesView
                    Case QuotesViews.Normal
                        strPrice = Price.ToString(FormatDouble(intRound))
                        Return strPrice

                    Case QuotesViews.Extended
                        strPrice = Price.ToString(FormatDouble(intRound))

                        If intRound <> intDefaultRound Then
                            If strPrice.Length > 3 Then
                                pipsPart = strPrice.Substring(strPrice.Length - 3, 2)

                            Else
                                pipsPart = String.Empty
                            End If

                        Else
                            ' Equal rounds take the last two characters, or only the last one of a
                            ' two-character price, e.g. "12" gives "2".
                            If strPrice.Length > 2 Then
                                pipsPart = strPrice.Substring(strPrice.Length - 2, 2)

                            Else
                                If strPrice.Length = 2 Then
                                    pipsPart = strPrice.Substring(strPrice.Length - 1, 1)

                                Else
                                    pipsPart = String.Empty

                                End If

                            End If

                        End If

                        Return pipsPart

                    Case QuotesViews.SpreadBetting
                        Dim spreadBetValue As Double = values(4)
                        ' This is the digit count of the spread-bet value minus one: 100 formats
                        ' as "100", giving 2.
                        Dim spreadBetValueLength As Integer = spreadBetValue.ToString("###########").Length - 1

                        ' Example with intRound 5 and spread-bet value 100: 5 − 2 = 3 characters
                        ' are cut off, so "1.23456" shows "1.23" here and "456" in PricePart3. A
                        ' missing values(4) throws and ends in the outer Catch.
                        If strPrice.Length >= intRound - spreadBetValueLength Then
                            Return strPrice.Substring(0, strPrice.Length - (intRound - spreadBetValueLength))

                        Else
                            Return String.Empty

                        End If

                    Case Else
                        Dim pipsLength As Integer = intPips.ToString().Length
                        Dim numberOfDecimals As Integer = 0
                        Dim decimalCharIndex As Integer
                        Dim startIndex As Integer

                        If intRound <> intDefaultRound Then
                            numberOfDecimals = 1
                        End If

                        decimalCharIndex = strPrice.Length - pipsLength - numberOfDecimals

                        If decimalCharIndex <> 0 Then
                            If Not Char.IsDigit(strPrice(decimalCharIndex)) Then
                                decimalCharIndex -= 1

                                If decimalCharIndex <> 0 Then
                                    startIndex = decimalCharIndex - 1
                                End If

                            ElseIf Not Char.IsDigit(strPrice(decimalCharIndex - 1)) Then
                                startIndex = decimalCharIndex - 2

                            Else
                                startIndex = decimalCharIndex - 1
                            End If
                        End If

                        Try
                            ' Length decimalCharIndex − startIndex + 1 makes the piece inclusive
                            ' at both ends; a failing Substring leaves pricePart2 empty.
                            pricePart2 = strPrice.Substring(startIndex, (decimalCharIndex - startIndex) + 1)
                            Return pricePart2
                        Catch ex As Exception
                        End Try
                End Select
            Catch
            End Try

            Return pricePart2

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()

        End Function
    End Class

    ''' <summary>
    ''' Trailing piece: empty in Normal, the last intRound − intDefaultRound characters in Extended,
    ''' and the last intRound − spreadBetValueLength characters in SpreadBetting. In other views it
    ''' is everything after decimalCharIndex.
    ''' </summary>
    Public Class PricePart3Converter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim pricePart3 As String = ""

            If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Or values(2) Is DependencyProperty.UnsetValue Or values(3) Is DependencyProperty.UnsetValue Then _
                Return Nothing

            Dim Price As Double = values(0)
            Dim Pips As Double = values(1)
            Dim intRound As Integer = values(2)
            Dim intDefaultRound As Integer = values(3)
            Dim strPrice As String = Price.ToString(FormatDouble(intRound))

            If Price = 0 Or Double.IsNaN(Pips) Then Return ""

            Try
                Dim intPips As Integer = CInt(Pips)

                Select Case UserSettings.QuotesView
                    Case QuotesViews.Normal
                        Return String.Empty

                    Case QuotesViews.Extended
                        strPrice = Price.ToString(FormatDouble(intRound))
                        ' With equal rounds the length is 0 and an empty string results. A
                        ' negative difference throws, and the outer Catch returns an empty string.
                        Return strPrice.Substring(strPrice.Length - (intRound - intDefaultRound), intRound - intDefaultRound)

                    Case QuotesViews.SpreadBetting
                        Dim spreadBetValue As Double = values(4)
                        Dim spreadBetValueLength As Integer = spreadBetValue.ToString("###########").Length - 1

                        If strPrice.Length >= intRound - spreadBetValueLength Then
                            Return strPrice.Substring(strPrice.Length - (intRound - spreadBetValueLength), intRound - spreadBetValueLength)

                        Else
                            Return String.Empty

                        End If

                    Case Else
                        Dim pipsLength As Integer = intPips.ToString().Length
                        Dim numberOfDecimals As Integer = 0
                        Dim decimalCharIndex As Integer
                        Dim startIndex As Integer

                        If intRound <> intDefaultRound Then
                            numberOfDecimals = 1
                        End If

                        decimalCharIndex = strPrice.Length - pipsLength - numberOfDecimals

                        If decimalCharIndex <> 0 Then
                            If Not Char.IsDigit(strPrice(decimalCharIndex)) Then
                                decimalCharIndex -= 1

                                If decimalCharIndex <> 0 Then
                                    startIndex = decimalCharIndex - 1
                                End If

                            ElseIf Not Char.IsDigit(strPrice(decimalCharIndex - 1)) Then
                                startIndex = decimalCharIndex - 2

                            Else
                                startIndex = decimalCharIndex - 1
                            End If
                        End If

                        Try
                            ' When decimalCharIndex is the last character, nothing follows it and
                            ' the tail stays empty.
                            If decimalCharIndex < strPrice.Length - 1 Then
                                pricePart3 = strPrice.Substring(decimalCharIndex + 1, strPrice.Length - (decimalCharIndex + 1))
                            End If

                        Catch ex As Exception
                        End Try
                End Select
            Catch
            End Try

            Return pricePart3

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()

        End Function
    End Class
End Namespace
