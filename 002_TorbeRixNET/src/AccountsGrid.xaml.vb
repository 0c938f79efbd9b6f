' Supplies the account summary for the accounts grid as read-only bindable properties, each
' computed on every read from shared Globals state and the calc object rather than stored. Because
' nothing is cached, a bound view only sees new values when RefreshAccGrid raises PropertyChanged
' for them; depositTotal1, withdrawals1 and Curr are not in that list. A help command opens the
' help page for the form this control is named after.
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class AccountsGrid
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Returns 0 when GetTotalResult reports an error through its ByRef argument; otherwise the
    ''' total is formatted to two decimals.
    ''' </summary>
    Public ReadOnly Property accEquity1() As String
        Get
            Dim ret As DTError = DTError.NoError
            Dim dblRes As Double = calc.GetTotalResult(ret)
            If ret = DTError.NoError Then
                Return dblRes.ToString(Globals.FormatDouble(2))
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property depositTotal1() As Double
        Get
            Dim dblRes As Double = 0
            ' Only the first account with intAccType 1 counts, and its debit is the deposit total;
            ' 0 is returned if no such account exists or no account data is loaded.
            If Not Globals.oAccData Is Nothing Then

                For Each acc In Globals.oAccData.Collection
                    If acc.intAccType = 1 Then
                        dblRes = acc.dblDebit
                        Exit For
                    End If
                Next


            End If
            Return dblRes
        End Get
    End Property

    Public ReadOnly Property withdrawals1() As Double
        Get
            Dim dblRes As Double = 0
            If Not Globals.oAccData Is Nothing Then

                ' Same lookup as depositTotal1, but reads the credit side of the account.
                For Each acc In Globals.oAccData.Collection
                    If acc.intAccType = 1 Then
                        dblRes = acc.dblCredit
                        Exit For
                    End If
                Next

            End If
            Return dblRes
        End Get
    End Property
    Public ReadOnly Property re_profitLoss1() As String
        Get
            ' Realized profit is equity minus unrealized profit minus net deposits, and the
            ' formatted strings from accEquity1 and u_profitLoss1 are converted back to numbers
            ' here. Example: equity 1200, unrealized 50, deposits 1000 and withdrawals 100 give
            ' 1200 - 50 - 900 = 250.00.
            Return (accEquity1 - u_profitLoss1 - (depositTotal1 - withdrawals1)).ToString(Globals.FormatDouble(2))

        End Get
    End Property

    Public ReadOnly Property Curr() As String
        Get
            Return Globals.oClnPrms.strClnCurrency
        End Get
    End Property
    Public ReadOnly Property u_profitLoss1() As String

        Get
            Dim ret As DTError = DTError.NoError
            Dim dblRes As Double = Globals.oClnPrms.TotalPL
            If ret = DTError.NoError Then
                Return dblRes.ToString(Globals.FormatDouble(2))
            Else
                Return "0"
            End If
        End Get
    End Property

    Public ReadOnly Property FreeMargin1() As String

        Get
            Dim ret As DTError = DTError.NoError
            Dim dblRes As Double = Globals.oClnPrms.TotalFreeMargin
            If ret = DTError.NoError Then
                Return dblRes.ToString(Globals.FormatDouble(2))
            Else
                Return "0"
            End If
        End Get
    End Property

    Public ReadOnly Property UsedMargin1() As String

        Get
            Dim ret As DTError = DTError.NoError
            Dim dblRes As Double = Globals.oClnPrms.TotalUsedMargin
            If ret = DTError.NoError Then
                Return dblRes.ToString(Globals.FormatDouble(2))
            Else
                Return "0"
            End If
        End Get
    End Property

  
    Public Sub OnPropertyChanged(ByVal name As String)
        ' Exceptions thrown by bound handlers are swallowed, so the remaining notifications in
        ' RefreshAccGrid still run.
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RefreshAccGrid()
        OnPropertyChanged("accEquity1")
        OnPropertyChanged("FreeMargin1")
        OnPropertyChanged("UsedMargin1")
        OnPropertyChanged("u_profitLoss1")
        OnPropertyChanged("re_profitLoss1")
    End Sub

    Private Sub HelpExecuted(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim ECNForm As Help
        ' If this control's Name matches a member of Help, that member is sent as FORMID;
        ' otherwise FORMID falls back to 10.
        If [Enum].TryParse(Me.Name, ECNForm) Then
            Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & ECNForm)
        Else
            Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & 10)
        End If
    End Sub
End Class
