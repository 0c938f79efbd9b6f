' Holds one level-2 order as shown in order lists. Most values sit behind properties that raise
' PropertyChanged, and ExecutedCount and CTPY are also announced when their inputs change. The
' public fields at the top raise nothing when assigned. CTPY ties the order's STP value to a
' provider name looked up through oLevel2OrdersData.
Imports System.ComponentModel

Public Class clsLevel2Order
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' These are plain public fields, so assigning them raises no PropertyChanged.
    ''' </summary>
    Public clnID As Long = 0
    Public clnAccsID As Long = 0
    Public InstCode As String = ""
    Public InstKind As Integer = 0
    Public InstName As String = ""
    ''' <summary>
    ''' Assigning Nothing to an enum field gives it its default zero value.
    ''' </summary>
    Public Validity As OrdValidity = Nothing
    Public intOrdNoteType As Integer = 0
    Public intOrdInterest As Integer = 0
    Public dblFeeAndInterest As Double = 0
    Public intOrdWhoCh As Integer = 0
    Public strOrdTS As String = ""


    Private _ID As Long = 0
    Private _Date As Date = Nothing
    Private _PlaceDate As Date = Nothing
    Private _Type As OrdType = Nothing
    ''' <summary>
    ''' Status is kept as an Integer and converted to and from OrdStatus in the property.
    ''' </summary>
    Private _Status As Integer = 0
    Private _Count As Double = 0
    Private _LeftCount As Double = 0
    Private _RunPrice As Double = 0
    Private _Price As Double = 0
    Private _PriceReq1 As Double = 0
    Private _BuySell As String = ""
    Private _InstID As Long = 0
    Private _InstDispCode As String = ""
    Private _InstRound As Integer = 0
    Private _InstCurrID As String = ""
    Private _Fee As Double = 0.0
    Private _STP As Long = 0

    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            OnPropertyChanged("ID")
        End Set
    End Property

    Public Property ordDate() As Date
        Get
            Return _Date
        End Get
        Set(ByVal value As Date)
            _Date = value
            OnPropertyChanged("ordDate")
        End Set
    End Property

    Public Property ordPlaceDate() As Date
        Get
            Return _PlaceDate
        End Get
        Set(ByVal value As Date)
            _PlaceDate = value
            OnPropertyChanged("ordPlaceDate")
        End Set
    End Property


    Public Property Type() As OrdType
        Get
            Return _Type
        End Get
        Set(ByVal value As OrdType)
            _Type = value
            OnPropertyChanged("Type")
        End Set
    End Property

    Public Property Status() As OrdStatus
        Get
            Return CType(_Status, OrdStatus)
        End Get
        Set(ByVal value As OrdStatus)
            _Status = CInt(value)
            OnPropertyChanged("Status")
        End Set
    End Property

    Public Property Count() As Double
        Get
            Return _Count
        End Get
        Set(ByVal value As Double)
            _Count = value
            OnPropertyChanged("Count")
            ' ExecutedCount is derived from Count and LeftCount, so both setters announce it.
            OnPropertyChanged("ExecutedCount")
        End Set
    End Property

    Public Property LeftCount() As Double
        Get
            Return _LeftCount
        End Get
        Set(ByVal value As Double)
            _LeftCount = value
            OnPropertyChanged("LeftCount")
            OnPropertyChanged("ExecutedCount")
        End Set
    End Property

    Public ReadOnly Property ExecutedCount As Double
        Get
            ' Gives the filled amount: Count 100 with LeftCount 30 gives 70, and a LeftCount above
            ' Count gives a negative result.
            Return Count - LeftCount
        End Get
    End Property

    Public Property RunPrice() As Double
        Get
            Return _RunPrice
        End Get
        Set(ByVal value As Double)
            _RunPrice = value
            OnPropertyChanged("RunPrice")
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return _Price
        End Get
        Set(ByVal value As Double)
            _Price = value
            OnPropertyChanged("Price")
        End Set
    End Property

    Public Property PriceReq1() As Double
        Get
            Return _PriceReq1
        End Get
        Set(ByVal value As Double)
            _PriceReq1 = value
            OnPropertyChanged("PriceReq1")
        End Set
    End Property


    Public Property BuySell() As String
        Get
            Return _BuySell
        End Get
        Set(ByVal value As String)
            _BuySell = value
            OnPropertyChanged("BuySell")
        End Set
    End Property

    Public Property InstID() As Long
        Get
            Return _InstID
        End Get
        Set(ByVal value As Long)
            _InstID = value
            OnPropertyChanged("InstID")
        End Set
    End Property


    Public Property InstDispCode() As String
        Get
            Return _InstDispCode
        End Get
        Set(ByVal value As String)
            _InstDispCode = value
            OnPropertyChanged("InstDispCode")
        End Set
    End Property

    Public Property InstRound() As Integer
        Get
            Return _InstRound
        End Get
        Set(ByVal value As Integer)
            _InstRound = value
            OnPropertyChanged("InstRound")
        End Set
    End Property


    Public Property InstCurrID() As String
        Get
            Return _InstCurrID
        End Get
        Set(ByVal value As String)
            _InstCurrID = value
            OnPropertyChanged("InstCurrID")
        End Set
    End Property

    Public Property Fee() As Double
        Get
            Return _Fee
        End Get
        Set(ByVal value As Double)
            _Fee = value
            OnPropertyChanged("Fee")
        End Set
    End Property

    Public Property STP() As Long
        Get
            Return _STP
        End Get
        Set(ByVal Value As Long)
            _STP = Value
            OnPropertyChanged("STP")
            ' CTPY is resolved from STP, so its text must be re-read whenever STP changes.
            OnPropertyChanged("CTPY")
        End Set
    End Property

    ''' <summary>
    ''' Resolves STP to a provider's ShortName, or to an empty string when no provider is returned.
    ''' For an executed order with STP 1, the getter first sets STP to 0, which raises the STP and
    ''' CTPY notifications, and then looks up provider 0 instead.
    ''' </summary>
    Public ReadOnly Property CTPY() As String
        Get
            If STP > 0 Then
                If STP = 1 And Status = OrdStatus.Executed Then
                    STP = 0
                End If
            End If
            Dim item As clsLevel2Provider = oLevel2OrdersData.GetProviderItem(STP)
            If item IsNot Nothing Then Return item.ShortName
            Return String.Empty
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handler exceptions are swallowed, so a setter always completes.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

End Class
