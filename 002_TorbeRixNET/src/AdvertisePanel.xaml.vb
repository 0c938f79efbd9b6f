' Shows a rotating advertisement in a WPF panel for accounts that are not live. On construction, a
' background worker downloads a JSON array of ads for the current UI language. Parser trims the
' reply to that array, and the completion handler deserializes it, shows the first ad and starts a
' 15-second timer. Each tick picks a random ad from a pool that is emptied before it is refilled,
' so every ad appears once per round. A mouse click acts on the current ad according to its
' addtype.
#Region "Imports"
Imports System.ComponentModel
Imports System.Xaml
Imports System.Runtime.Serialization.Json
Imports System.Collections.ObjectModel

Imports System.Net

Imports Infragistics.Windows.DockManager

Imports TorbeRix.NET.Technical_Tools.Charting

Imports Infragistics.Windows.Editors

#End Region

Public Class AdvertisePanel
    Implements INotifyPropertyChanged

#Region "Fields"

    ''' <summary>
    ''' Seconds between ad changes; the constructor multiplies this by 1000 to get the timer's 15000
    ''' ms interval.
    ''' </summary>
    Private Const ADVERTISE_CHANGE_INTERVAL As Integer = 15

    Private tim As New Windows.Forms.Timer()
    Private worker As New BackgroundWorker

    Private currentAddIndex As Integer = 0

    Private randomGenerator As New Random()
    ''' <summary>
    ''' Ads not yet shown in the current round; tim_tick refills it from AdvertiseCollection once it
    ''' is empty.
    ''' </summary>
    Private randomList As New List(Of clsAdvertise)
    Private maxxxx As Integer = 0

#End Region ' fields

#Region "Properties"

    Private _currentAdvertise As clsAdvertise
    Public Property CurrentAdvertise() As clsAdvertise
        Get
            Return _currentAdvertise
        End Get
        Set(ByVal value As clsAdvertise)
            _currentAdvertise = value
            OnPropertyChanged("CurrentAdvertise")
        End Set
    End Property

    Private _AdvertiseCollection As New ObservableCollection(Of clsAdvertise)
    Public Property AdvertiseCollection() As ObservableCollection(Of clsAdvertise)
        Get
            Return _AdvertiseCollection
        End Get
        Set(ByVal value As ObservableCollection(Of clsAdvertise))
            _AdvertiseCollection = value
        End Set
    End Property

    Private _showPanel As Boolean
    Public Property ShowPanel() As Boolean
        Get
            Return _showPanel
        End Get
        Set(ByVal value As Boolean)
            _showPanel = value
            OnPropertyChanged("ShowPanel")
        End Set
    End Property

#End Region ' properties

#Region "Constructor"

    Public Sub New()
        ' In the designer nothing is loaded, not even the XAML.
        If DesignerProperties.GetIsInDesignMode(Me) Then Return
        InitializeComponent()
        ' Live accounts get a collapsed panel with no timer and no download.
        If Globals.oClnPrms.accType = AccountType.Live Then
            Visibility = Windows.Visibility.Collapsed
            Return
        End If
        AddHandler tim.Tick, AddressOf tim_tick
        tim.Interval = ADVERTISE_CHANGE_INTERVAL * 1000

        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
        ' The timer is started only after a download succeeds, in worker_RunWorkerCompleted.
        worker.RunWorkerAsync()
    End Sub

#End Region

#Region "tim_tick"
    Private Sub tim_tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Example with three ads: ticks choose from 3, then 2, then 1 remaining, and then the
            ' pool is refilled, so no ad repeats within a round. With an empty collection the
            ' indexer throws and the error is logged.
            If randomList.Count = 0 Then
                For Each adv As clsAdvertise In AdvertiseCollection
                    randomList.Add(adv)
                Next
            End If
            CurrentAdvertise = randomList(randomGenerator.Next(0, randomList.Count))
            randomList.Remove(CurrentAdvertise)

        Catch ex As Exception
            Util1.WriteToErrorLog("AdvertisePanel tim_tick: " & ex.Message)
        End Try

    End Sub
#End Region ' tim_tick

#Region "user control mouse down"
    Private Sub UserControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            If CurrentAdvertise IsNot Nothing Then
                ' addtype values other than these three do nothing on click.
                Select Case CurrentAdvertise.addtype
                    Case "msgbox"
                        If Globals.UserSettings.MainWindowSettings.Expanded Then
                            ReadyTutorials.ShowPopupMessage(CurrentAdvertise.descr, CurrentAdvertise.title)
                        Else
                            DeltaFormsManager.ShowDialogWindow(CurrentAdvertise.descr, "Tip", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                        End If
                    Case "url"
                        Try
                            ' urlnet is appended to the company web site, so here it acts as a
                            ' relative path, unlike the video case.
                            Dim webSiteAdd = Globals.Company.WebSite & CurrentAdvertise.urlnet
                            Process.Start(webSiteAdd)
                        Catch ex As Exception
                            Util1.WriteToErrorLog("AdvertisePanel start add url error: " & ex.Message)
                        End Try
                    Case "video"
                        Dim videoAdd As String = CurrentAdvertise.urlnet
                        Try
                            Dim videoUri As Uri = Nothing
                            ' Only absolute http or https addresses are opened; anything else is
                            ' ignored without logging.
                            If Uri.TryCreate(videoAdd, UriKind.Absolute, videoUri) AndAlso (videoUri.Scheme = Uri.UriSchemeHttp OrElse videoUri.Scheme = Uri.UriSchemeHttps) Then
                                Process.Start(videoAdd)
                            End If
                        Catch ex As Exception
                            Util1.WriteToErrorLog("AdvertisePanel start add url error: " & ex.Message)

                        End Try

                End Select
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("advertisePanel UserControl_MouseDown: " & ex.Message)
        End Try
    End Sub
#End Region ' user control mouse down

#Region "worker"
    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' Globals.CurrentUICultureInfo, when set, overrides the thread culture for the local
            ' parameter.
            Dim currentLocal = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
            If Globals.CurrentUICultureInfo IsNot Nothing Then currentLocal = Globals.CurrentUICultureInfo.TwoLetterISOLanguageName
            If Not String.IsNullOrEmpty(Globals.Company.AdvertiseASP) Then
                ' The locale is appended with "&", so AdvertiseASP is expected to carry a query
                ' string already; the shared cookie container sends the application's session
                ' cookies.
                Dim req = DirectCast(WebRequest.Create(Globals.Company.AdvertiseASP & "&local=" & currentLocal), HttpWebRequest)
                req.CookieContainer = Globals.CookieContainer
                Dim ts As String
                Using resp As HttpWebResponse = req.GetResponse(), sr As New System.IO.StreamReader(resp.GetResponseStream())
                    ts = sr.ReadToEnd()
                End Using
                ' e.Result stays Nothing when no address is configured or the request fails, and
                ' the completion handler then skips everything.
                e.Result = Parser(ts)
            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("clsAdvertising worker_DoWork: " & ex.Message & ".")
        End Try
    End Sub

    ''' <summary>
    ''' Strips text around the JSON array. It keeps from the first "[" to the last "]". Text
    ''' without "[" is left unchanged.
    ''' </summary>
    Private Function Parser(webResult As String) As IO.Stream
        Try
            ' php return a string with errors, so the begin is not a first char..
            For i As Integer = 0 To webResult.Length - 1
                If webResult(i) = "[" Then
                    webResult = webResult.Substring(i)
                    ' If no "]" follows, LastIndexOf returns -1 and the text becomes empty.
                    webResult = webResult.Substring(0, webResult.LastIndexOf("]"c) + 1)
                    Exit For
                End If
            Next

            Dim stream = New IO.MemoryStream
            Dim w As New IO.StreamWriter(stream)

            w.Write(webResult)
            w.Flush()
            ' The stream must be rewound so the deserializer reads from the start; the writer is
            ' not disposed because that would close the stream.
            stream.Position = 0
            Return stream
        Catch ex As Exception
            Util1.WriteToErrorLog("clsAdvertising Parser: " & ex.Message & ".")
        End Try
        Return Nothing
    End Function

    Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            If e.Result IsNot Nothing Then
                ' This handler runs on the thread that started the worker, so AdvertiseCollection
                ' and CurrentAdvertise are replaced on the UI thread.
                Dim JsonFormatter As New DataContractJsonSerializer(GetType(ObservableCollection(Of clsAdvertise)))
                Dim strm As IO.MemoryStream = e.Result
                AdvertiseCollection = JsonFormatter.ReadObject(strm)
                For Each adv As clsAdvertise In AdvertiseCollection
                    ' HTML line breaks become newlines so the message box or popup shows them as
                    ' line breaks.
                    adv.descr = adv.descr.Replace("<br>", Environment.NewLine)
                Next
                strm.Flush()
                ' Showing an ad at once avoids a blank panel during the first 15 seconds.
                tim_tick(Nothing, Nothing)
                tim.Start()
            End If


        Catch ex As Exception
            Util1.WriteToErrorLog("clsAdvertising worker_RunWorkerCompleted: " & ex.Message & ".")
        End Try
    End Sub


#End Region '' worker

#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal name As String)

        ' Exceptions thrown by handlers are swallowed so they do not reach the property setters.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch e1 As Exception
            ' ignore
        End Try

    End Sub
#End Region

End Class
