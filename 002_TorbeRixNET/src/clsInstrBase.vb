' Holds an instrument's codes, name and numeric settings, and notifies bound listeners when the
' display code or name changes. DispCode and strName each raise their own name plus
' DispCodeAndName, because that combined text is formatted from both.
Imports System.ComponentModel

Public Class clsInstrBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' These public fields are written without raising PropertyChanged, so listeners do not see
    ''' changes made through them, including to strDispCode.
    ''' </summary>
    Public strFeedCode As String = ""
    Public lngInstrID As Int64 = 0
    Public strDispCode As String = ""
    Public intRound As Integer = 0
    Public intRound_Pips As Integer = 0
    Public strCurrency As String = ""
    Public intKind As Integer = 0

    Public ReadOnly Property FeedCode() As String
        Get
            Return strFeedCode
        End Get
    End Property

    Public Property DispCode() As String
        Get
            Return strDispCode
        End Get
        Set(ByVal value As String)
            ' Raising only on a real change avoids a redundant refresh when the same value is
            ' assigned again.
            If (value = strDispCode) = False Then
                strDispCode = value
                OnPropertyChanged("DispCode")
                OnPropertyChanged("DispCodeAndName")
            End If
        End Set
    End Property

    Public ReadOnly Property DispCodeAndName() As String
        Get
            ' For DispCode "AB" and name "Gold" this gives "AB - Gold".
            Return String.Format("{0} - {1}", DispCode, strName)
        End Get
    End Property

    Dim _strName As String = ""
    Public Property strName() As String
        Get
            Return _strName
        End Get
        Set(ByVal value As String)
            If (value = _strName) = False Then
                _strName = value
                OnPropertyChanged("strName")
                OnPropertyChanged("DispCodeAndName")
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            ' Any exception thrown by a subscribed handler is caught and discarded, so a failing
            ' listener never reaches the setter's caller.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub
End Class
