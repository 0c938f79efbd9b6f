' Base class that raises PropertyChanged for a named property, discarding any exception thrown by
' a subscriber's handler so callers never see it.
Imports System.ComponentModel

Public Class NotifyPropertyChangedBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(name As String)
        Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))

        Catch ex As Exception
        End Try
    End Sub

End Class
