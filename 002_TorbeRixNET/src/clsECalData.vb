' Keeps an in-memory economic calendar in sync with the server and exposes it to data-bound views.
' The fetch first starts on the first QuotesReceived event; after it completes, a 20-second timer
' either fetches again when the server date has moved past LastDateUpdate or just recounts the
' minutes left per event. Each fetch runs on a BackgroundWorker, whose DoWork downloads the text
' and hands it to ParsECal to rebuild eCalCollection. Its completion handler marks finished
' events, refreshes instruments and starts the timer. getECalByInstrument then picks the most
' relevant event for a currency pair or country.
Imports System.ComponentModel

Public Class clsECalData
    ''' <summary>
    ''' Started only from the worker's completion handler, so ticks begin after the first fetch
    ''' finishes.
    ''' </summary>
    Dim timerECal As New System.Windows.Forms.Timer With {.Interval = 20000}
    Dim workerUpdateEcal As New System.ComponentModel.BackgroundWorker
    Public eCalCollection As New ObservableCollectionEx(Of clsEcal)
    ''' <summary>
    ''' Set only when a parse succeeds or the response is "*EMPTY*", so after a failed fetch every
    ''' tick sees a date mismatch and fetches again.
    ''' </summary>
    Public LastDateUpdate As Date
    Dim lockObject As New Object

    Sub New()
        Try
            AddHandler timerECal.Tick, AddressOf Timer_Tick
            AddHandler workerUpdateEcal.DoWork, AddressOf workerUpdateEcal_DoWork
            AddHandler workerUpdateEcal.RunWorkerCompleted, AddressOf workerUpdateEcal_AsyncCompleted
            ' Subscribes once here; FirstQuotesReceived detaches itself on the first event.
            AddHandler Globals.DeltaEvents.QuotesReceived, AddressOf FirstQuotesReceived
        Catch ex As Exception
            WriteToErrorLog("Error in clsECalData constructor: " & ex.Message)
        End Try
    End Sub

    Private Sub FirstQuotesReceived(sender As Object, e As EventArgs)
        'load data after quotes processed on start
        RemoveHandler DeltaEvents.QuotesReceived, AddressOf FirstQuotesReceived
        ' The IsBusy check keeps a second RunWorkerAsync from being called while a fetch is still
        ' running.
        If Not workerUpdateEcal.IsBusy Then workerUpdateEcal.RunWorkerAsync()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        ' A new server day triggers a full reload; within the same day only the countdowns are
        ' recomputed.
        If Not LastDateUpdate.Date = oClnPrms.BaseServerDateTime.Date Then
            If Not workerUpdateEcal.IsBusy Then workerUpdateEcal.RunWorkerAsync()
        Else
            SyncLock lockObject
                UpdateTimeLeft(False)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker's thread. Every exception is caught and logged here, so
    ''' RunWorkerCompleted still fires and the timer still starts after a failed download.
    ''' </summary>
    Private Sub workerUpdateEcal_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim httpRequest = CType(System.Net.WebRequest.Create(Globals.strURLServer & Globals.URL_getECal), System.Net.HttpWebRequest)
            httpRequest.CookieContainer = Globals.CookieContainer
            Dim strResponse As String = ""
            ' The cookie container set above carries the session, so the server can answer with
            ' the "*ERR:L*" payload that ParsECal maps to SessionInterrupted.
            Using httpResponse = CType(httpRequest.GetResponse(), System.Net.HttpWebResponse)
                Using reader = New IO.StreamReader(httpResponse.GetResponseStream())
                    strResponse = reader.ReadToEnd()
                End Using
            End Using

            Dim errR As DTError = ParsECal(strResponse)
            If Not errR = DTError.NoError Then WriteToErrorLog("clsECalData workerUpdateEcal_DoWork : " & errR.ToString)
        Catch ex As Exception
            WriteToErrorLog("clsECalData workerUpdateEcal_DoWork: Unexpected error " & ex.Message & ".")
        End Try
    End Sub

    Private Sub workerUpdateEcal_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Passing True forces the instrument refresh even when no event changed to Finished.
        UpdateTimeLeft(True)
        If Not timerECal.Enabled Then timerECal.Start()
    End Sub

    Private Function ParsECal(ByVal strResponse As String) As DTError
        Dim strRecords() As String
        Dim strFields() As String
        Dim I As Integer = 0
        Dim n As Integer = 0
        Dim lngECalID As String = ""
        Dim nRecords As Integer = 0
        Dim eCal As clsEcal
        Dim result As DTError = DTError.NoError

        Try
            'Check for end of transmition
            If Not Left(strResponse, 12) = "*ECCAL(end)*" _
            Or Not Right(strResponse, 6) = "*endp*" _
            Or strResponse = "*ECCAL(end)**ERR:L**endp*" Then Return DTError.SessionInterrupted

            ' Strips the 12-character prefix and then the 6-character suffix, leaving only the
            ' payload.
            strResponse = Right(strResponse, strResponse.Length - 12)
            strResponse = Left(strResponse, strResponse.Length - 6)

            If Left(strResponse, 7) = "*ERROR*" Then Return DTError.SystemError 'Return error if contains ERROR
            If String.IsNullOrEmpty(strResponse) Then Return DTError.BadData
            If strResponse = "*EMPTY*" Then
                'If its empty REmove all Elements 
                eCalCollection.Clear()
                LastDateUpdate = oClnPrms.BaseServerDateTime
                Return DTError.NoError
            End If

            'Clear all in mem records
            eCalCollection.Clear()

            'Split records at "!"
            strRecords = strResponse.Split("!")
            ' Each record ends with "!", so Split yields one trailing piece that the loop skips.
            ' For example, "a#..!b#..!" gives 3 pieces, nRecords = 1, and the loop handles n = 0
            ' and 1.
            nRecords = strRecords.Length - 2

            For n = 0 To nRecords
                ' Fields are in the order ID, IndID, server time, currency, country ID, indicator
                ' name, country name, impact. A record with fewer than 8 fields throws, and the
                ' Catch returns UnexpectedError.
                strFields = strRecords(n).Split("#")
                lngECalID = CStr(strFields(0))

                'Check if we already have it in our collection and if not add it
                eCal = oECalData.getECalByID(lngECalID)
                If eCal Is Nothing Then
                    eCal = New clsEcal
                    eCal.ID = strFields(0)
                    eCal.IndID = strFields(1)
                    ' The server time is converted to local time before it is stored.
                    eCal.newsDate = calc.Srv2LocDT(strFields(2))
                    eCal.Currency = (strFields(3))
                    eCal.CountryID = (strFields(4))
                    eCal.IndName = (strFields(5))
                    eCal.CountryName = (strFields(6))
                    eCal.Impact = (strFields(7))
                    eCal.Status = Enums.StatusECal.Waiting
                    eCalCollection.Add(eCal)
                End If
            Next

            LastDateUpdate = oClnPrms.BaseServerDateTime
            Return DTError.NoError
        Catch ex As Exception
            WriteToErrorLog("clsECalData ParsECal: Unexpected error " & ex.Message & ".")
            Return DTError.UnexpectedError
        End Try
    End Function

    Private Function getECalByID(ByVal lngECalID As String) As clsEcal
        Try
            If eCalCollection.Count > 0 Then
                ' SingleOrDefault throws if two items share an ID. The Catch then returns Nothing,
                ' the same result as not found.
                Return (From ecal In eCalCollection Where ecal.ID = lngECalID).SingleOrDefault()
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub UpdateTimeLeft(Optional ByVal updateInstruments As Boolean = False)
        Try
            For Each eCal As clsEcal In eCalCollection
                ' Gives minutes from server time to the event. With the server at 10:00, an event
                ' at 10:30 gets 30 and one at 09:59 gets -1, which marks it Finished.
                eCal.TimeLeft = DateDiff(DateInterval.Minute, oClnPrms.BaseServerDateTime, eCal.newsDate)
                If eCal.TimeLeft < 0 And eCal.Status <> Enums.StatusECal.Finished Then
                    eCal.Status = StatusECal.Finished
                    updateInstruments = True
                End If
            Next
            ' Instruments are refreshed only when asked for or when at least one event has just
            ' become Finished.
            If updateInstruments Then oInstData.UpdateUpcomingEvents()
        Catch ex As Exception
            WriteToErrorLog("Error in clsECalData UpdateTimeLeft: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Выбирает самое большое Impact для валютной пары и страны
    ''' </summary>
    Public Function getECalByInstrument(ByVal instKind As InstrumentKind, ByVal FirstCurreny As String, Currency As String, Country As String) As clsEcal
        Dim result As clsEcal = Nothing

        If eCalCollection.Count > 0 Then
            ' And binds tighter than Or. For Majors and Crosses, events match when they carry
            ' either currency or have a blank CountryID. For any kind, events also match by a
            ' non-blank matching CountryID, or by "EU" with the second currency. Only Waiting
            ' events count. Impact is a String, so ordering is textual, and ties go to the
            ' earliest event.
            result = (From item In eCalCollection Where ((instKind = InstrumentKind.Majors Or instKind = InstrumentKind.Crosses)) AndAlso (((item.Currency = FirstCurreny) Or (item.Currency = Currency) Or item.CountryID = "") And item.Status = StatusECal.Waiting) Or ((item.CountryID = Country And Not item.CountryID = "" Or (item.CountryID = "EU" And item.Currency = Currency)) And item.Status = StatusECal.Waiting) Select item Order By item.Impact Descending, item.newsDate Ascending).FirstOrDefault
            ' When nothing is waiting, the same filter runs over Finished events, preferring the
            ' most recent one.
            If result Is Nothing Then result = (From item In eCalCollection Where ((instKind = InstrumentKind.Majors Or instKind = InstrumentKind.Crosses)) AndAlso (((item.Currency = FirstCurreny) Or (item.Currency = Currency) Or item.CountryID = "") And item.Status = StatusECal.Finished) Or ((item.CountryID = Country And Not item.CountryID = "" Or (item.CountryID = "EU" And item.Currency = Currency)) And item.Status = StatusECal.Finished) Select item Order By item.Impact Descending, item.newsDate Descending).FirstOrDefault
        End If
        Return result
    End Function
End Class

Public Class clsEcal
    Implements INotifyPropertyChanged ' for DataBindings
    Public ID As String
    Public IndID As String
    Public Currency As String
    Public newsDate As Date ' Время новости
    Public CountryID As String
    Public CountryName As String

    ''' <summary>
    ''' Holds Enums.StatusECal values as an Integer.
    ''' </summary>
    Private _status As Integer
    ''' <summary>
    ''' The status of the event according to the Enums.StatusECal values and schedule.
    ''' </summary>
    ''' <value>The status to set</value>
    ''' <returns>The current Status</returns>
    ''' <remarks>For details look Enums.StatusECal</remarks>
    Public Property Status() As Integer
        Get
            Return _status
        End Get
        Set(ByVal Value As Integer)
            _status = Value
            OnPropertyChanged("Status")
        End Set
    End Property

    Private _impact As String
    Public Property Impact() As String
        Get
            Return _impact
        End Get
        Set(value As String)
            _impact = value
            OnPropertyChanged("Impact")
        End Set
    End Property

    Private _indName As String
    Public Property IndName() As String
        Get
            Return _indName
        End Get
        Set(ByVal Value As String)
            _indName = Value
            OnPropertyChanged("IndName")
        End Set
    End Property

    Private _timeLeft As Long
    Public Property TimeLeft() As Long
        Get
            Return _timeLeft
        End Get
        Set(ByVal Value As Long)
            _timeLeft = Value
            OnPropertyChanged("TimeLeft")
            ' Finished is derived from _timeLeft, so bound views are told it changed as well.
            OnPropertyChanged("Finished")
        End Set
    End Property

    Public ReadOnly Property Finished() As Boolean
        Get
            Return _timeLeft < 0
        End Get
    End Property

    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            ' Exceptions thrown by handlers are swallowed so that a failing binding cannot stop
            ' the setter.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
End Class
