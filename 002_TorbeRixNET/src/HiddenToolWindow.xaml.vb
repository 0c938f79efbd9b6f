' Detaches every open frmWatchQuotesWindow from its owner when this window closes, so those
' windows are not closed along with it; any error is only logged.
Imports System.ComponentModel
Imports System.Windows

Public Class HiddenToolWindow

    Private Sub HiddenToolWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            For index = 0 To Application.Current.Windows.Count - 1
                If TypeOf (Application.Current.Windows(index)) Is frmWatchQuotesWindow Then
                    Application.Current.Windows(index).Owner = Nothing
                End If
            Next
        Catch ex As Exception
            WriteToErrorLog("HiddenToolWindow_Closing error: " & ex.Message)
        End Try
    End Sub

End Class
