' Holds one chat entry (id, timestamp, text, sender name and a boolean flag) and raises
' PropertyChanged from every setter, so anything bound to or listening on the object learns of
' each assignment.
Imports System.ComponentModel

Public Class ChatMessage
    Implements INotifyPropertyChanged

    Private _id As Long
    Private _time As Date
    Private _message As String
    Private _userName As String
    Private _isUserMessage As Boolean

    Public Property ID As Long
        Get
            Return _id
        End Get
        Set(ByVal value As Long)
            _id = value
            ' Notification fires on every assignment, even when the new value equals the old one.
            OnPropertyChanged("ID")
        End Set
    End Property

    Public Property Time As Date
        Get
            Return _time
        End Get
        Set(ByVal value As Date)
            _time = value
            OnPropertyChanged("Time")
        End Set
    End Property

    Public Property Message As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
            OnPropertyChanged("Message")
        End Set
    End Property

    Public Property UserName As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
            OnPropertyChanged("UserName")
        End Set
    End Property

    Public Property IsUserMessage As Boolean
        Get
            Return _isUserMessage
        End Get
        Set(ByVal value As Boolean)
            _isUserMessage = value
            OnPropertyChanged("IsUserMessage")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must match the property's name exactly, or listeners will look up the wrong
    ''' property or none. Exceptions from handlers are swallowed, so a setter never fails because of
    ''' a listener.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            ' RaiseEvent does nothing when no handler is attached.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

End Class
