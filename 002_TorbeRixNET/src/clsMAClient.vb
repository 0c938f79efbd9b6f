' Holds a client account's identity and login fields and reports property changes for data
' binding. clsMAClientToAdd extends it with selection, units, priority and enable state used when
' clients are sent to a scheme, plus a text filter. Most setters compare with the current value
' and raise PropertyChanged only on a real change, while a few raise on every assignment, and
' UserName and Password raise none.
Imports System.ComponentModel
Public Class clsMAClient
    Implements INotifyPropertyChanged

    Private _ClnID As Long
    Private _AccsID As Long
    Private _ExtNumber As String
    Private _Name As String
    Private _Currency As String
    Private _TypeTrader As Integer
    Private _UserName As String
    Private _Password As String

    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Property AccsID() As Long
        Get
            Return _AccsID
        End Get
        Set(ByVal value As Long)
            If Not value = AccsID Then
                _AccsID = value
                OnPropertyChanged("AccsID")
            End If
        End Set
    End Property
    Property ClnID() As Long
        Get
            Return _ClnID
        End Get
        Set(ByVal value As Long)
            If Not value = ClnID Then
                _ClnID = value
                OnPropertyChanged("ClnID")
            End If
        End Set
    End Property
    Property ExtNumber() As String
        Get
            Return _ExtNumber
        End Get
        Set(ByVal value As String)
            ' Strings are compared with VB's = operator, which treats Nothing and "" as equal, so
            ' changing ExtNumber from Nothing to "" keeps the old value and raises nothing.
            If Not value = ExtNumber Then
                _ExtNumber = value
                OnPropertyChanged("ExtNumber")
            End If
        End Set
    End Property
    Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            If Not value = Name Then
                _Name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property
    Property Currency() As String
        Get
            Return _Currency
        End Get
        Set(ByVal value As String)
            If Not value = Currency Then
                _Currency = value
                OnPropertyChanged("Currency")
            End If
        End Set
    End Property
    Property TypeTrader() As Integer
        Get
            Return _TypeTrader
        End Get
        Set(ByVal value As Integer)
            ' Unlike the other identity fields, TypeTrader raises PropertyChanged even when the
            ' same value is assigned again.
            _TypeTrader = value
            OnPropertyChanged("TypeTrader")
        End Set
    End Property

    Protected Sub OnPropertyChanged(ByVal name As String)
        ' Any exception thrown by a PropertyChanged subscriber is caught and dropped here, so a
        ' failing handler never stops the setter that called it.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' Row type for adding clients to a scheme; FixClientsPriorityOrder in clsMAScheme builds these
''' from scheme clients and passes them to AddClientsToScheme. Priority is an Integer here, whereas
''' clsMASchemeClient keeps it as Double.
''' </summary>
Public Class clsMAClientToAdd
    Inherits clsMAClient
    Private _isChecked As Boolean
    Private _units As Double
    Private _priority As Integer
    Private _isActive As Boolean
    Private _isEnabled As Boolean
    Public Property IsChecked() As Boolean
        Get
            Return _isChecked
        End Get
        Set(ByVal value As Boolean)
            ' The flags IsChecked, isActive and IsEnabled notify on every assignment, while Units
            ' and Priority only notify when the value differs.
            _isChecked = value
            OnPropertyChanged("IsChecked")
        End Set
    End Property
    Public Property Units() As Double
        Get
            Return _units
        End Get
        Set(ByVal value As Double)
            If Not value = Units Then
                _units = value
                OnPropertyChanged("Units")
            End If
        End Set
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
    Public Property Priority() As Integer
        Get
            Return _priority
        End Get
        Set(ByVal value As Integer)
            If Not value = Priority Then
                _priority = value
                OnPropertyChanged("Priority")
            End If
        End Set
    End Property
    Public Property IsEnabled() As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal value As Boolean)
            _isEnabled = value
            OnPropertyChanged("IsEnabled")
        End Set
    End Property
    ''' <summary>
    ''' A null or empty search matches every client. Otherwise it is a case-insensitive substring
    ''' match on Name or ExtNumber. A Name or ExtNumber that is Nothing does not match, and ExtNumber
    ''' is only checked when Name does not match.
    ''' </summary>
    Public Function SearchedClientContains(ByVal searchStr As String) As Boolean
        If String.IsNullOrEmpty(searchStr) Then Return True
        ' Example: a search of "ab" matches a client named "Crab" or an ExtNumber of "AB12", since
        ' IndexOf with OrdinalIgnoreCase ignores letter case.
        Return (Name IsNot Nothing AndAlso Name.IndexOf(searchStr, StringComparison.OrdinalIgnoreCase) >= 0) OrElse _
        (ExtNumber IsNot Nothing AndAlso ExtNumber.IndexOf(searchStr, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

End Class
