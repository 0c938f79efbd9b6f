''' <summary>
''' One row of the timed (GAT) orders list.
''' </summary>
Public Class clsTimeOrders
    Inherits NotifyPropertyChangedBase

    Private _lngOrdID As Long
    Public Property lngOrdID As Long
        Get
            Return _lngOrdID
        End Get
        Set(ByVal value As Long)
            _lngOrdID = value
            OnPropertyChanged("lngOrdID")
        End Set
    End Property

    Private _OrdStatus As OrdStatus
    Public Property OrdStatus As OrdStatus
        Get
            Return _OrdStatus
        End Get
        Set(ByVal value As OrdStatus)
            _OrdStatus = value
            OnPropertyChanged("OrdStatus")
        End Set
    End Property

    Private _strInstDispCode As String = ""
    Public Property strInstDispCode As String
        Get
            Return _strInstDispCode
        End Get
        Set(ByVal value As String)
            _strInstDispCode = value
            OnPropertyChanged("strInstDispCode")
        End Set
    End Property
End Class
