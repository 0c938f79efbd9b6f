''' <summary>
''' The news list (oNewsData.Collection, newest first). Double click or Enter shows the story in the
''' open news reader, or in a new one.
''' </summary>
Public Class NewsControl
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        If Globals.oNewsData IsNot Nothing Then ListView_News.ItemsSource = Globals.oNewsData.Collection
    End Sub

    Private Sub OpenSelectedNews()
        Dim story As clsNews = TryCast(ListView_News.SelectedItem, clsNews)
        If story Is Nothing Then Exit Sub
        Try
            Dim reader As frmNewsReader = DeltaFormsManager.GetOpenWindow(GetType(frmNewsReader))
            If reader Is Nothing Then
                reader = New frmNewsReader(story)
                reader.Show()
            Else
                reader.UpdateForm(story)
            End If
            reader.Activate()
        Catch ex As Exception
            Util1.WriteToErrorLog("NewsControl.OpenSelectedNews: " & ex.Message)
        End Try
    End Sub

    Private Sub ListView_News_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        OpenSelectedNews()
    End Sub

    Private Sub ListView_News_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then OpenSelectedNews()
    End Sub
End Class
