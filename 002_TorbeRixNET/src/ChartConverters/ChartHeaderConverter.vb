' Two one-way WPF multi-value converters for chart bindings. The first builds a chart header text
' from an interval, a symbol, a bid/ask value and a portfolio flag. The second shows an element
' when any of its bound booleans is true. Both return a neutral result as soon as any input is
' still unset, and both throw on ConvertBack.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace ChartConverters
  Public Class ChartHeaderConverter
    Implements IMultiValueConverter
    Public Function Convert(ByVal values As Object(), ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
      For Each value As Object In values
        ' While a binding source is still unresolved, WPF passes UnsetValue, so this returns an
        ' empty header before the casts below can fail.
        If value Is DependencyProperty.UnsetValue Then
          Return String.Empty
        End If
      Next

      ' The inputs are positional: interval, symbol, bid/ask, portfolio flag, so the MultiBinding
      ' must supply at least four values in that order. For example, ("EURUSD", interval, Bid,
      ' False) gives "EURUSD - <interval description> Bid".
      Dim chartInterval As ChartIntervals = values(0)
      Dim symbol As String = values(1)
      Dim BidAsk As BidAsk = values(2)
      Dim bPortfolio As Boolean = values(3)
      If bPortfolio = False Then '  not portfolio
        Return String.Format("{0} - {1} {2}", symbol, Util1.EnumDescription(chartInterval), CType(BidAsk, BidAsk).ToString)
      Else ' portfolio 
        ' The portfolio header ignores the symbol and bid/ask inputs. It joins the resource
        ' caption, the interval description and the client currency in parentheses.
        Return My.Resources.LastPositionPLChart + " " + Util1.EnumDescription(chartInterval) + " (" + oClnPrms.strClnCurrency + ")"

      End If


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
      Throw New NotSupportedException()
    End Function
  End Class


  Public Class OrBooleanToVisibilityConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values As Object(), ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
      For Each value As Object In values
        If value Is DependencyProperty.UnsetValue Then
          Return Visibility.Collapsed
        End If
      Next

      For Each value As Object In values

        ' This is OR logic: the first true value returns Visible. For example, (False, True) is
        ' Visible at the second element. An empty values array ends up Collapsed, and CBool throws
        ' on a value it cannot convert.
        If CBool(value) = True Then Return Visibility.Visible
      Next


      Return Visibility.Collapsed

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
      Throw New NotSupportedException()
    End Function
  End Class

End Namespace
