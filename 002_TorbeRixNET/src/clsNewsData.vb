Imports System.ComponentModel
Imports System.Net
Imports System.IO

''' <summary>
''' The news stories of the client, Globals.oNewsData. The list is reloaded from URL_News when the
''' quotes bring the "n" signal (DeltaEvents.UpdateNewsCollection); a story's text is fetched when a
''' reader first shows it.
''' List reply: "*NEWS_(end)*" + "id#dd.MM.yyyy HH:mm:ss#title!..." + "*endp*".
''' Story reply (?ID=id): "*NEWSC(end)*" + "id#dd.MM.yyyy HH:mm:ss#title#text" + "*endp*".
''' </summary>
Public Class clsNewsData
    Public ReadOnly Property Collection As New ObservableCollectionEx(Of clsNews)

    Private worker As New BackgroundWorker

    Public Sub New()
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler Globals.DeltaEvents.UpdateNewsCollection, AddressOf UpdateNewsCollection
    End Sub

    ''' <summary>
    ''' A reload asked for while one runs is dropped, as in the other data classes.
    ''' </summary>
    Private Sub UpdateNewsCollection(ByVal sender As Object, ByVal e As EventArgs)
        If Not worker.IsBusy Then worker.RunWorkerAsync()
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            Dim records As List(Of String()) = ParsNews(GetResponse(Globals.strURLServer & Globals.URL_News), "*NEWS_(end)*")
            ' The collection is bound by the news list, so it is changed on the UI thread.
            If records IsNot Nothing Then Application.Current.Dispatcher.BeginInvoke(Sub() ApplyNews(records))
        Catch ex As Exception
            Util1.WriteToErrorLog("*** clsNewsData_worker_DoWork: Unexpected error " & ex.Message & ".")
        End Try
    End Sub

    ''' <summary>
    ''' Stories already held keep their text; stories the server no longer lists are removed. The
    ''' newest story comes first.
    ''' </summary>
    Private Sub ApplyNews(ByVal records As List(Of String()))
        Dim ids As New List(Of Long)
        For Each fields As String() In records
            Dim story As clsNews = GetNewsItem(CLng(fields(0)))
            If story Is Nothing Then
                story = New clsNews With {.NewsID = CLng(fields(0))}
                Collection.Add(story)
            End If
            story.NewsDate = calc.Srv2LocDT(fields(1))
            story.Title = fields(2)
            ids.Add(story.NewsID)
        Next
        For i As Integer = Collection.Count - 1 To 0 Step -1
            If Not ids.Contains(Collection(i).NewsID) Then Collection.RemoveAt(i)
        Next
        Collection.Sort(Function(n) n.NewsDate, ListSortDirection.Descending)
    End Sub

    ''' <summary>
    ''' Fills NewsContent of the story with this ID. The reader shows the story right after this
    ''' call, so the text is fetched before it returns; on failure NewsContent stays empty.
    ''' </summary>
    Public Sub GetNewsContent(ByVal newsID As Long)
        Try
            Dim records As List(Of String()) = ParsNews(GetResponse(Globals.strURLServer & Globals.URL_News & "?ID=" & newsID), "*NEWSC(end)*")
            If records Is Nothing OrElse records.Count = 0 OrElse records(0).Length < 4 Then Exit Sub
            Dim story As clsNews = GetNewsItem(newsID)
            If story IsNot Nothing Then story.NewsContent = records(0)(3)
        Catch ex As Exception
            Util1.WriteToErrorLog("*** clsNewsData.GetNewsContent: Unexpected error " & ex.Message & ".")
        End Try
    End Sub

    Public Function GetNewsItem(ByVal newsID As Long) As clsNews
        Return Collection.FirstOrDefault(Function(n) n.NewsID = newsID)
    End Function

    Private Function GetResponse(ByVal url As String) As String
        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        objRequest.CookieContainer = Globals.CookieContainer
        objRequest.Timeout = 10000
        Using objResponse As HttpWebResponse = CType(objRequest.GetResponse(), HttpWebResponse)
            Using objReader As New StreamReader(objResponse.GetResponseStream())
                Return objReader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the records ("!") split into fields ("#"; the story text, the 4th field, may hold
    ''' "#"), or Nothing for a wrong frame, a lost session or a server error.
    ''' </summary>
    Private Function ParsNews(ByVal strResponse As String, ByVal header As String) As List(Of String())
        If Left(strResponse, 12) <> header Or Right(strResponse, 6) <> "*endp*" Or strResponse = header & "*ERR:L**endp*" Then Return Nothing
        strResponse = Mid(strResponse, 13, strResponse.Length - 18)
        If Left(strResponse, 7) = "*ERROR*" Then Return Nothing

        Dim records As New List(Of String())
        If header = "*NEWSC(end)*" Then
            records.Add(strResponse.Split(New Char() {"#"c}, 4))
        Else
            For Each rec As String In strResponse.Split("!"c)
                If rec <> "" Then records.Add(rec.Split("#"c))
            Next
        End If
        Return records
    End Function
End Class
