' These are WPF binding converters that turn bound data into display values: brushes from
' application resources, a Boolean, a product, a profit/loss string, a clock-hand angle, time text
' and currency flag images. Brush lookups use Application.Current.TryFindResource, which gives
' Nothing for a missing key, so the target falls back to its default look. Every converter is
' one-way, and each ConvertBack throws NotSupportedException. The only state kept between calls is
' the shared start time in TimeLeftToAngle.
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Media

Namespace Converters
Public Class IsValidBooleanToBorderBrushColorConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is DependencyProperty.UnsetValue Then Return Nothing
        Dim IsValid As Boolean
        ' A value that is not a Boolean leaves IsValid False and so gets the wrong-price brush.
        ' Only an unset value returns Nothing.
        If TypeOf (value) Is Boolean Then
            IsValid = DirectCast(value, Boolean)
        End If
        Dim b As SolidColorBrush = Nothing
        ' The found resource is implicitly converted to SolidColorBrush, so both keys must hold
        ' brushes of that type.
        If IsValid Then b = Application.Current.TryFindResource("ValidPriceBorderBrush") Else b = Application.Current.TryFindResource("WrongPriceBorderBrush")
        Return b
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class

Public Class OrBooleanConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        ' If any binding has no value yet, the result is False before any Boolean is read.
        For Each o As Object In values
            If o Is DependencyProperty.UnsetValue Then Return False
        Next

        ' Values are scanned in order. The first True wins, but a non-Boolean reached before any
        ' True ends the scan with False. For example, {False, Nothing, True} gives False, while
        ' {False, True, "x"} gives True.
        For Each o As Object In values
            If TypeOf (o) Is Boolean Then
                If o Then Return True
            Else
                Return False
            End If
        Next

        ' Reached for an empty array or when every value is False.
        Return False

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Public Class NumberToForegroundStringConverter
    Implements IValueConverter
#Region "IValueConverter Members"
    ''' <summary>
    ''' Converts a number to a foreground brush: the increase brush if the value is zero or positive, the decrease brush if it is negative.
    ''' </summary>
    ''' <param name="value">The value you need to convert</param>
    ''' <param name="targetType">The type to return a value as</param>
    ''' <returns>
    ''' 1) the normal foreground brush if the value is empty or cannot be converted,
    ''' 2) the decrease foreground brush if negative,
    ''' 3) the increase foreground brush otherwise
    ''' </returns>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CStr of Nothing compares equal to "", so a null value takes the normal brush. A
        ' non-numeric string such as "abc" makes CDbl throw, and the Catch also gives the normal
        ' brush. Zero counts as an increase.
        Try
            If CStr(value) <> "" AndAlso CDbl(value) >= 0 Then
                Return Application.Current.TryFindResource("ValueIncreaseForeground")
            ElseIf (CStr(value) <> "") Then
                Return Application.Current.TryFindResource("ValueDecreaseForeground")
            Else
                Return Application.Current.TryFindResource("ValueNormalForeground")
            End If
        Catch ex As Exception
            Return Application.Current.TryFindResource("ValueNormalForeground")
        End Try

    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
#End Region
End Class

Public Class MultiplicationConverter : Implements IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        For Each o As Object In values
            If o Is DependencyProperty.UnsetValue Then Return Nothing
        Next
        ' The product starts at 1, so with no numeric values the result is 1.
        Dim res As Double = 1

        Try
            For Each multiple As Object In values
                ' Only Double, Integer and Long take part; other types such as Decimal, Single or
                ' strings are skipped. So {2, "x", 3.5} gives 7.
                If TypeOf multiple Is Double Or TypeOf multiple Is Integer Or TypeOf multiple Is Long Then
                    res = res * multiple
                End If
            Next
        Catch e As Exception
            Return Nothing
        End Try
        Return res
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class

''' <summary>
''' Simple class which will tell if all the objects passed in parameter are the same.
''' </summary>
''' <remarks></remarks>
Public Class IdenticalObjectsConverter : Implements IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            For Each o As Object In values
                ' Any unset binding means "not identical".
                If o Is DependencyProperty.UnsetValue Then Return False
            Next

            ' An empty array or a single value counts as identical and returns True.
            If values.Length > 0 Then
                Dim val As Object = values(0)
                For i As Integer = 1 To values.Length - 1
                    ' IsNot compares references, not values. Two separately boxed numbers such as
                    ' 5 and 5 are different objects and give False.
                    If val IsNot values(i) Then Return False
                Next
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Public Class PLConverter : Implements IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' The expected order is position, quantity, price, majors flag, instrument. Only the first
        ' two slots are checked for an unset value; a failed conversion of the others lands in the
        ' Catch.
        If values(0) Is DependencyProperty.UnsetValue Or values(1) Is DependencyProperty.UnsetValue Then Return "0"

        Try
            Dim isMajors As Boolean = values(3)
            Dim curPos As clsPosition = values(0)
            Dim curInstr As clsInstr = values(4)
            Dim dblQty As Double = values(1)
            Dim dblPrice As Double = values(2)
            Dim Error1 As DTError = DTError.NoError
            Dim dblPL As String = String.Empty
            Dim base As Double = 1
            ' Quantity is scaled by Globals.BASE_LOT for majors and crosses and by 1 otherwise.
            ' Under spread betting it is passed through StakeToQty, but only when the instrument's
            ' SpreadBettingSize is non-zero. Otherwise the quantity stays unscaled. With no
            ' instrument the quantity is 0, giving "0.00".
            If curInstr IsNot Nothing Then
                base = 1
                If curInstr.Kind = InstrumentKind.Majors Or _
                           curInstr.Kind = InstrumentKind.Crosses Then

                    base = Globals.BASE_LOT
                End If

                If Not Globals.Company.SpreadBetting Then
                    dblQty = dblQty * base
                ElseIf Globals.Company.SpreadBetting AndAlso _
                    curInstr.SpreadBettingSize <> 0 Then
                    dblQty = StakeToQty(dblQty * base, curInstr.SpreadBettingSize)
                End If
            Else
                dblQty = 0
            End If

            ' A missing position shows "0", after the quantity has already been worked out.
            If curPos Is Nothing Then Return "0"

            ' A negative position count marks a short position, so the sign of the quantity flips.
            ' With an average of 100, a price of 103, a quantity of 2 and a base of 1, a long
            ' position gives 6.00 and a short one gives -6.00.
            If curPos.dblPosCount < 0 Then
                dblQty *= -1
            End If

            If isMajors = True Then
                Dim dblConvert As Double
                ' With the majors flag set, the price difference is also multiplied by the market
                ' price that GetFMMrktPrx returns for the position's oFM with "BS".
                dblConvert = GetFMMrktPrx(curPos.oFM, "BS", Error1)
                ' The result is rounded to two places and formatted with group separators, so
                ' 12345.678 becomes "12,345.68".
                dblPL = Math.Round(((dblPrice - curPos.dblAverPrice) * dblQty * dblConvert), 2).ToString("###,##0.00")
            Else
                dblPL = Math.Round(((dblPrice - curPos.dblAverPrice) * dblQty), 2).ToString("###,##0.00")
            End If
            Return dblPL
        Catch ex As Exception
            ' Conversion or lookup failures are logged and shown as an empty string, not raised to
            ' the binding.
            WriteToErrorLog("PLConverter " & ex.Message)
            Return String.Empty
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

Public Class TimeLeftToAngle : Implements IValueConverter
    ''' <summary>
    ''' 720 minutes map to a full 360 degrees, so scale is 0.5 degrees per minute.
    ''' </summary>
    Private Const TotalMinutes As Integer = 720 'half a day
    Private Const scale As Double = 360 / TotalMinutes
    ''' <summary>
    ''' date1 is shared by all instances and starts at midnight of the day the class is first used.
    ''' </summary>
    Private Shared date1 As Date = Today

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' An unset value draws the full circle.
        If value Is DependencyProperty.UnsetValue Then Return 360

        ' The value is compared late-bound as a number. Above 720 it gives 0 without a parameter
        ' and 360 with one; a negative value gives 0.
        If value > TotalMinutes Then
            Return If(parameter Is Nothing, 0, 360)
        ElseIf value < 0 Then
            Return 0
        End If

        Dim minutesPassed As Double = (Now - date1).TotalMinutes

        ' Once more than half a day has passed, date1 moves forward by 720 minutes, so later calls
        ' measure from the next half-day. This call still uses the minutesPassed computed before
        ' the move.
        If minutesPassed > TotalMinutes Then
            date1 = date1.AddMinutes(TotalMinutes)
        End If

        ' A parameter asks for the end angle, and no parameter asks for the current angle. At
        ' 03:00 (180 minutes) with a value of 60, these give 120 and 90 degrees.
        If parameter IsNot Nothing Then
            Return (minutesPassed + value) * scale
        Else
            Return minutesPassed * scale
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
Public Class MinutesLeftToTimeSpan : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is DependencyProperty.UnsetValue Then Return Nothing

        ' CInt rounds the value to whole minutes before it becomes a TimeSpan.
        Dim ts As New TimeSpan(0, 0, CInt(value), 0)

        Dim additionalsec As Integer
        ' A few seconds are added to the shown time. For a positive value this is 60 seconds in
        ' the first half of the hour and 30 in the second. Otherwise it is 0 or -30.
        If value > 0 Then
            additionalsec = If(Now.Minute < 30, 60, 30)
        Else
            additionalsec = If(Now.Minute < 30, 0, -30)
        End If

        ' When the target time has the same day-of-month as now, only a short time with a "Today "
        ' prefix is shown. Otherwise the full date and time is shown in the current culture's
        ' format.
        If (Now.Add(ts).Day = Now.Day) Then
            Return "Today " & Now.Add(ts).AddSeconds(additionalsec).ToShortTimeString()
        End If

        Return Now.Add(ts).AddSeconds(additionalsec).ToString()
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Public Class CurrencyToFlagSource
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim instr As clsInstr = Nothing
        ' The value may be an instrument or a position, whose CurInstrument is used. Any other
        ' value gives Nothing.
        If TypeOf value Is clsInstr Then
            instr = TryCast(value, clsInstr)
        ElseIf TypeOf value Is clsPosition Then
            Dim pos As clsPosition = TryCast(value, clsPosition)
            If pos IsNot Nothing Then
                instr = pos.CurInstrument
            End If
        End If

        If instr IsNot Nothing Then
            ' For majors and crosses, a parameter of 1 picks the first currency's flag and any
            ' other parameter picks the second. Other kinds show the second currency's flag only
            ' when the parameter is 2.
            If instr.Kind = InstrumentKind.Majors OrElse _
                   instr.Kind = InstrumentKind.Crosses Then
                If parameter = 1 Then
                    ' The image URI is relative and built from the currency code, such as
                    ' images/FlagsCurrency/<code>.png, so a PNG must exist for each code shown.
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("images/FlagsCurrency/" & instr.FirstCurrency & ".png", UriKind.Relative))
                Else
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("images/FlagsCurrency/" & instr.SecondCurrency & ".png", UriKind.Relative))
                End If
            Else
                If parameter = 2 Then
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("images/FlagsCurrency/" & instr.SecondCurrency & ".png", UriKind.Relative))
                End If
            End If
        End If

        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' The selection rules match CurrencyToFlagSource. Only the image path differs: it starts with
''' "../Styles/", for use where the relative base is one folder deeper.
''' </summary>
Public Class CurrencyToFlagSourceCondOrder
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim instr As clsInstr = Nothing
        If TypeOf value Is clsInstr Then
            instr = TryCast(value, clsInstr)
        ElseIf TypeOf value Is clsPosition Then
            Dim pos As clsPosition = TryCast(value, clsPosition)
            If pos IsNot Nothing Then
                instr = pos.CurInstrument
            End If
        End If

        If instr IsNot Nothing Then
            If instr.Kind = InstrumentKind.Majors OrElse _
                   instr.Kind = InstrumentKind.Crosses Then
                ' The parameter is compared late-bound, so a XAML string parameter of "1" matches
                ' 1, while a missing parameter matches neither 1 nor 2.
                If parameter = 1 Then
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("../Styles/images/FlagsCurrency/" & instr.FirstCurrency & ".png", UriKind.Relative))
                Else
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("../Styles/images/FlagsCurrency/" & instr.SecondCurrency & ".png", UriKind.Relative))
                End If
            Else
                If parameter = 2 Then
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("../Styles/images/FlagsCurrency/" & instr.SecondCurrency & ".png", UriKind.Relative))
                End If
            End If
        End If

        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
