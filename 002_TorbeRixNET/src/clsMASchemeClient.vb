' Describes one client's membership in a scheme, covering its units, priority, order quantity to
' distribute and balance, on top of the clsMAClient fields. The copy constructor makes a detached
' copy, which the edit client window changes and sends instead of altering the original in the
' scheme's list.
Imports TorbeRix.NET.Controls
Public Class clsMASchemeClient
    Inherits clsMAClient

#Region "VARIABLES"

    Private _SchemeID As Long
    Private _Units As Double
    Private _Priority As Double
    Private _OrderQtyToDistrib As Double
    Private _Saldo As Double
    Private _SaldoDate As Date
    Private _isActive As Boolean
    Public RemoveMe As Boolean
    Public strSchemeClientTS As String = "" 'Used to cancel any order for this clientaccount directly in Collector (KEEP EMPTY "" ALWAYS TO ENABLE PROGRAM'S PARENT LOOP TO CANCEL THIS CLIENT ORDER SAME AS ANY OTHER)

#End Region

#Region "CONSTRUCTORS"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Own fields are written to the backing fields, so the copy raises no change notices for them,
    ''' while the inherited fields go through their setters. RemoveMe and strSchemeClientTS are not
    ''' copied, so the copy starts with False and "".
    ''' </summary>
    Public Sub New(ByVal schemeClientToCopy As clsMASchemeClient)
        _SchemeID = schemeClientToCopy.SchemeID
        _Units = schemeClientToCopy.Units
        _Priority = schemeClientToCopy.Priority
        _OrderQtyToDistrib = schemeClientToCopy.OrderQtyToDistrib
        _Saldo = schemeClientToCopy.Saldo
        _SaldoDate = schemeClientToCopy.SaldoDate
        _isActive = schemeClientToCopy.isActive

        UserName = schemeClientToCopy.UserName
        Password = schemeClientToCopy.Password
        AccsID = schemeClientToCopy.AccsID
        ClnID = schemeClientToCopy.ClnID
        ExtNumber = schemeClientToCopy.ExtNumber
        Name = schemeClientToCopy.Name
        Currency = schemeClientToCopy.Currency
        TypeTrader = schemeClientToCopy.TypeTrader
    End Sub

#End Region

#Region "PROPERTIES"

    Public Property SchemeID() As Long
        Get
            Return _SchemeID
        End Get
        Set(ByVal value As Long)
            If Not value = SchemeID Then
                _SchemeID = value
                OnPropertyChanged("SchemeID")
            End If
        End Set
    End Property
    Public Property Units() As Double
        Get
            Return _Units
        End Get
        Set(ByVal value As Double)
            If Not value = Units Then
                _Units = value
                OnPropertyChanged("Units")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored as Double, and clsMAScheme expects the sorted priorities of a scheme to be exactly 1,
    ''' 2, ..., n. FixClientsPriorityOrder converts the value to Integer with CType, which rounds
    ''' rather than truncates.
    ''' </summary>
    Public Property Priority() As Double
        Get
            Return _Priority
        End Get
        Set(ByVal newPriority As Double)
            If Not newPriority = Priority Then
                _Priority = newPriority
                OnPropertyChanged("Priority")
            End If
        End Set
    End Property
    Public Property OrderQtyToDistrib() As Double
        Get
            Return _OrderQtyToDistrib
        End Get
        Set(ByVal value As Double)
            _OrderQtyToDistrib = value
            OnPropertyChanged("OrderQtyToDistrib")
        End Set
    End Property
    Public Property Saldo() As Double
        Get
            Return _Saldo
        End Get
        Set(ByVal value As Double)
            _Saldo = value
            OnPropertyChanged("Saldo")
        End Set
    End Property
    Public Property SaldoDate() As Date
        Get
            Return _SaldoDate
        End Get
        Set(ByVal value As Date)
            _SaldoDate = value
            OnPropertyChanged("SaldoDate")
        End Set
    End Property
    Public ReadOnly Property SaldoDateTooltip() As String
        Get
            ' Uses ToLongDateString, so the text follows the current culture; an unset SaldoDate
            ' is the default Date value and formats as the first day of year 1 rather than
            ' failing.
            Return SaldoDate.ToLongDateString()
        End Get
    End Property
    Public Property isActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
            OnPropertyChanged("isActive")
        End Set
    End Property

#End Region

End Class
