Namespace Withdrawal

    ''' <summary>
    ''' One withdrawal request, as the withdrawal requests reply lists it. intStatus holds a
    ''' WithdrawalStatus value.
    ''' </summary>
    Public Class clsWithdrawalRequests
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' Sent unescaped as the RID of a cancel command ("?W=7&amp;RID=" plus this value).
        ''' </summary>
        Private _wRequestID As String = ""
        Public Property wRequestID As String
            Get
                Return _wRequestID
            End Get
            Set(ByVal value As String)
                _wRequestID = value
                OnPropertyChanged("wRequestID")
            End Set
        End Property

        ''' <summary>
        ''' A new request's amount is sent through calc.Loc2SrvDbl, and this holds the listed value.
        ''' </summary>
        Private _Amount As Double
        Public Property Amount As Double
            Get
                Return _Amount
            End Get
            Set(ByVal value As Double)
                _Amount = value
                OnPropertyChanged("Amount")
            End Set
        End Property

        Private _SpotDate As Date
        Public Property SpotDate As Date
            Get
                Return _SpotDate
            End Get
            Set(ByVal value As Date)
                _SpotDate = value
                OnPropertyChanged("SpotDate")
            End Set
        End Property

        ''' <summary>
        ''' Status has no field of its own; it is read from this value each time.
        ''' </summary>
        Private _intStatus As Integer
        Public Property intStatus As Integer
            Get
                Return _intStatus
            End Get
            Set(ByVal value As Integer)
                _intStatus = value
                OnPropertyChanged("intStatus")
                ' Status is read-only and derived from intStatus, so it is notified here. Without
                ' this, bindings and converters on Status would keep showing the previous state.
                OnPropertyChanged("Status")
            End Set
        End Property

        ''' <summary>
        ''' intStatus as the WithdrawalStatus that the requests grid's status converters take.
        ''' </summary>
        Public ReadOnly Property Status As WithdrawalStatus
            Get
                ' CType does not check that the number is a defined WithdrawalStatus member. An
                ' unknown number passes through as an unnamed enum value, and that value never
                ' equals Requested, so such a request cannot be cancelled.
                Return CType(_intStatus, WithdrawalStatus)
            End Get
        End Property

        ''' <summary>
        ''' Integers default to 0 until a reply sets them. Unlike the string fields, they are never
        ''' Nothing or "".
        ''' </summary>
        Private _AppAccID As Integer
        Public Property AppAccID As Integer
            Get
                Return _AppAccID
            End Get
            Set(ByVal value As Integer)
                _AppAccID = value
                OnPropertyChanged("AppAccID")
            End Set
        End Property

        Private _AppOID As Integer
        Public Property AppOID As Integer
            Get
                Return _AppOID
            End Get
            Set(ByVal value As Integer)
                _AppOID = value
                OnPropertyChanged("AppOID")
            End Set
        End Property

        ''' <summary>
        ''' The string fields default to "" so bindings never show Nothing before a reply fills
        ''' them.
        ''' </summary>
        Private _AppNote As String = ""
        Public Property AppNote As String
            Get
                Return _AppNote
            End Get
            Set(ByVal value As String)
                _AppNote = value
                OnPropertyChanged("AppNote")
            End Set
        End Property

        Private _AccOff As String = ""
        Public Property AccOff As String
            Get
                Return _AccOff
            End Get
            Set(ByVal value As String)
                _AccOff = value
                OnPropertyChanged("AccOff")
            End Set
        End Property

        Private _CurrOrTown As String = ""
        Public Property CurrOrTown As String
            Get
                Return _CurrOrTown
            End Get
            Set(ByVal value As String)
                _CurrOrTown = value
                OnPropertyChanged("CurrOrTown")
            End Set
        End Property

        Private _AppBName As String = ""
        Public Property AppBName As String
            Get
                Return _AppBName
            End Get
            Set(ByVal value As String)
                _AppBName = value
                OnPropertyChanged("AppBName")
            End Set
        End Property
    End Class

End Namespace
