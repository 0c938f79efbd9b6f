' A window that shows one news item and can step to the next or previous item by date from
' oNewsData.Collection. Every item passes through UpdateForm, which requests the content when it
' is empty, restores a minimised window and assigns News. Setting News raises property change for
' the bindings and the ReadedNewsChanged event for listeners.
Imports TorbeRix.NET.clsNewsDetails
Imports TorbeRix.NET.Controls
Imports TorbeRix.NET.DeltaUserSettings
Imports System.Windows.Threading
Imports System.Windows

Public Class frmNewsReader
	Inherits MyWindowClass

	Public Event ReadedNewsChanged(ByVal NewNews As clsNews)


	Private _news As clsNews
	Public Sub New(news_ As clsNews)
		InitializeComponent()
		Dim _Window As frmNewsReader = Nothing
		For Each w As Window In Application.Current.Windows
			' Each new reader opens 30 px down and right of the last other reader found in the
			' application's window list, and the first reader opens centred.
			If w.GetType.Name = Me.GetType.Name And Not (w Is Me) Then _Window = DirectCast(w, frmNewsReader)
		Next
		If _Window IsNot Nothing Then
			Me.Left = _Window.Left + 30
			Me.Top = _Window.Top + 30
		Else
			Me.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
		End If

		UpdateForm(news_)
	End Sub

	Sub UpdateForm(news_ As clsNews)
		If news_.NewsContent Is String.Empty Then
			oNewsData.GetNewsContent(news_.NewsID)
		End If

		If Me.WindowState = System.Windows.WindowState.Minimized Then Me.WindowState = System.Windows.WindowState.Normal
		Me.News = news_
	End Sub

	Public Property News As clsNews
		Get
			Return _news
		End Get
		Set(value As clsNews)
			_news = value
			OnPropertyChanged("News")
			RaiseEvent ReadedNewsChanged(value)
		End Set
	End Property

	Public ReadOnly Property UserCustomizations() As clsUserSettings
		Get
			Return UserSettings
		End Get
	End Property

	Private Sub btnNextNews_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		Try
			Dim uLC As ObservableCollectionEx(Of clsNews) = New ObservableCollectionEx(Of clsNews)
			Dim NxtNw As clsNews

			For Each nW As clsNews In oNewsData.Collection
				uLC.Add(nW)
			Next

			Sort(uLC, Function(p) p.NewsDate)

			' In the date-sorted copy, the first item strictly later than the current one is
			' taken, so an item with exactly the same timestamp is skipped.
			NxtNw = uLC.FirstOrDefault(Function(p) p.NewsDate.ToOADate > Me.News.NewsDate.ToOADate)

			If NxtNw Is Nothing = False Then Me.UpdateForm(NxtNw)

		Catch ex As Exception
			Util1.WriteToErrorLog("NextNews_click : " & ex.Message)
		End Try
	End Sub

	Private Sub btnPrevNews_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		Try
			Dim uLC As ObservableCollectionEx(Of clsNews) = New ObservableCollectionEx(Of clsNews)
			Dim PrvNw As clsNews

			For Each nW As clsNews In oNewsData.Collection
				uLC.Add(nW)
			Next

			Sort(uLC, Function(p) p.NewsDate)

			' The last item strictly earlier in date order is the one immediately before the
			' current item.
			PrvNw = uLC.LastOrDefault(Function(p) p.NewsDate.ToOADate < Me.News.NewsDate.ToOADate)

			If PrvNw Is Nothing = False Then Me.UpdateForm(PrvNw)

		Catch ex As Exception
			Util1.WriteToErrorLog("PrevNews_click : " & ex.Message)
		End Try
	End Sub

	Private Sub CommandBinding_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
		' The command bound to this handler is always disabled in this window, and marking the
		' event handled stops the query from going further.
		e.CanExecute = False
		e.Handled = True
	End Sub

End Class
