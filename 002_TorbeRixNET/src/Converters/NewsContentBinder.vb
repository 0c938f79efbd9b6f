' Turns a news item's text into the inlines of a WPF Paragraph and makes each web-address match a
' clickable hyperlink. It works as a multi-value converter: the first bound value is the target
' paragraph and the second is the news item. Convert fills the paragraph as a side effect and
' hands the binding an empty string. When a link is clicked, GetWebUri resolves it to an absolute
' http, https or ftp address, and the shell then opens that address.
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Documents
Imports System.Diagnostics

Namespace Converters
	Public Class NewsContentBinder
		Implements IMultiValueConverter

		Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
			Dim p As Paragraph = DirectCast(values(0), Paragraph)
			' A missing news item leaves the paragraph untouched, but the cast of values(0) throws
			' first if that value is not a Paragraph.
			If values(1) Is Nothing Then Return Nothing
			Dim Content = TryCast(values(1), clsNews)

			Me.RenderNewsContent(Content, p)
			' The real output is the paragraph's inlines, so the bound property itself only ever
			' receives an empty string.
			Return String.Empty
		End Function


		Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
			Throw New NotSupportedException()

		End Function

		Private Sub RenderNewsContent(ByVal story As clsNews, ByVal paragraph As Paragraph)

			If story Is Nothing Or paragraph Is Nothing Then Return

			Try
				' Extract the text from the story content
				Dim content As String = story.NewsContent
				Dim runs As MatchCollection = Regex.Matches(content, "\b((https?|ftp|file)://|(www|ftp)\.)[-A-Z0-9+&@#/%?=~_|$!:,.;]*[A-Z0-9+&@#/%=~_|$]", _
				RegexOptions.IgnoreCase)

				' Clear the paragraph
				ClearNewsContent(paragraph)

				If runs.Count = 0 Then
					' The text does not contain a hyperlink
					' Add the text to the paragraph
					Dim ru As New Run(content)
					paragraph.Inlines.Add(ru)
				Else

					' The text contains at least one hyperlink
					' Match the hyperlink to the rest of the text
					Dim urls(runs.Count - 1) As String
					Dim arr(runs.Count) As String
					Dim pos As Integer = 0
					For i As Integer = 0 To runs.Count - 1
						urls(i) = runs(i).Value
						arr(i) = content.Substring(pos, runs(i).Index - pos)
						' pos moves to the end of the current match, so the next slice starts
						' right after this link.
						pos = runs(i).Index + runs(i).Length
					Next
					arr(runs.Count) = content.Substring(pos)

					For i As Integer = 0 To arr.Length - 1

						' Add the text prior to the hyperlink
						Dim ru As New Run(arr(i))
						paragraph.Inlines.Add(ru)

						' Only the final text piece has no link after it.
						If i < urls.Length Then
							Dim url As String = urls(i)
							Dim ru2 As New Run(url)
							Dim link As New Hyperlink(ru2)
							link.NavigateUri = New Uri(url, UriKind.RelativeOrAbsolute)
							AddHandler link.Click, AddressOf Link_Click
							paragraph.Inlines.Add(link)
						End If

					Next

				End If

			Catch ex As Exception
				' Any failure is logged, and the paragraph may be left cleared or only partly
				' filled.
				Util1.WriteToErrorLog("frmNewsReader.RenderNewsContent failed: " & ex.Message)
			End Try

		End Sub


		Private Sub Link_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Try
				Dim link As Hyperlink = TryCast(sender, Hyperlink)
				If link IsNot Nothing AndAlso link.NavigateUri IsNot Nothing Then
					Dim target As Uri = GetWebUri(link.NavigateUri)
					If target IsNot Nothing Then
						Process.Start(target.AbsoluteUri)
					End If
				End If
			Catch ex As Exception
				Util1.WriteToErrorLog("frmNewsReader.Link_Click: " & ex.Message)
			End Try
		End Sub

		Private Function GetWebUri(ByVal source As Uri) As Uri
			Dim target As Uri = source
			If Not target.IsAbsoluteUri Then
				Dim text As String = target.OriginalString
				Dim prefix As String = If(text.StartsWith("ftp.", StringComparison.OrdinalIgnoreCase), "ftp://", "http://")
				If Not Uri.TryCreate(prefix & text, UriKind.Absolute, target) Then Return Nothing
			End If
			If target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeFtp Then
				Return target
			End If
			Return Nothing
		End Function

		Private Sub ClearNewsContent(ByVal p As Paragraph)
			p.Inlines.Clear()
		End Sub

	End Class

End Namespace
