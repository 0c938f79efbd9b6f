Namespace Withdrawal

    ''' <summary>
    ''' One bank account that withdrawals can be paid to, as the withdrawal accounts reply lists it.
    ''' </summary>
    Public Class clsWithdrawalAccounts
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' "" marks an account the server has not stored yet. frmWithdrawal sends "?W=2" to add
        ''' such an account and "?W=3&amp;ID=" plus this value to edit an existing one.
        ''' </summary>
        Private _AccId As String = ""
        Public Property AccId As String
            Get
                Return _AccId
            End Get
            Set(ByVal value As String)
                ' Every set raises PropertyChanged, even when the value does not change, so the
                ' edit fields bound to a copy update at once.
                _AccId = value
                OnPropertyChanged("AccId")
            End Set
        End Property

        ''' <summary>
        ''' The IBAN as typed. When saving, frmWithdrawal removes its spaces and upper-cases it
        ''' before it validates and sends it.
        ''' </summary>
        Private _AccNum As String = ""
        Public Property AccNum As String
            Get
                Return _AccNum
            End Get
            Set(ByVal value As String)
                _AccNum = value
                OnPropertyChanged("AccNum")
            End Set
        End Property

        ''' <summary>
        ''' This field and the bank and SWIFT fields that follow are Uri-escaped when sent, so
        ''' spaces or "&amp;" in them cannot break the query.
        ''' </summary>
        Private _AccCurr As String = ""
        Public Property AccCurr As String
            Get
                Return _AccCurr
            End Get
            Set(ByVal value As String)
                _AccCurr = value
                OnPropertyChanged("AccCurr")
            End Set
        End Property

        Private _AccBankCode As String = ""
        Public Property AccBankCode As String
            Get
                Return _AccBankCode
            End Get
            Set(ByVal value As String)
                _AccBankCode = value
                OnPropertyChanged("AccBankCode")
            End Set
        End Property

        Private _AccBankName As String = ""
        Public Property AccBankName As String
            Get
                Return _AccBankName
            End Get
            Set(ByVal value As String)
                _AccBankName = value
                OnPropertyChanged("AccBankName")
            End Set
        End Property

        ''' <summary>
        ''' Every string field starts as "", so the query concatenation and the bindings meet an
        ''' empty value and not Nothing.
        ''' </summary>
        Private _AccSwift As String = ""
        Public Property AccSwift As String
            Get
                Return _AccSwift
            End Get
            Set(ByVal value As String)
                _AccSwift = value
                OnPropertyChanged("AccSwift")
            End Set
        End Property
    End Class

End Namespace
