' Fetches account operations from the server on a BackgroundWorker and parses the delimited text
' reply into clsAccOper objects held in an observable collection. It raises AccOperLoaded when
' each fetch ends. Every clsAccOper setter raises PropertyChanged, so listeners see each field as
' the parser fills it. clsAccOperData starts one fetch from its constructor and later ones through
' UpdateAccOper, and the request URL ends with whatever strASPrequest holds when the worker runs.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System
Imports System.IO
Imports System.Text
Imports System.Net
Imports Microsoft.VisualBasic
Imports System.Web


Public Class clsAccOper
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private operID_loc As String = ""
    Private operValior_loc As Date
    Private operName_loc As String = ""
    Private operDebit_loc As Double
    Private operCredit_loc As Double
    Private operCurr_loc As String = ""
    Private operNote_loc As String = ""
    Private operAccType_loc As Integer


    Public Overloads Property operID() As String
        Get
            Return operID_loc
        End Get
        Set(ByVal value As String)
            Me.operID_loc = value
            Me.OnPropertyChanged("operID")

        End Set
    End Property

    Public Overloads Property operValior() As Date
        Get
            Return operValior_loc
        End Get
        Set(ByVal value As Date)
            Me.operValior_loc = value
            Me.OnPropertyChanged("operValior")

        End Set
    End Property

    Public Overloads Property operName() As String
        Get
            Return operName_loc
        End Get
        Set(ByVal value As String)
            Me.operName_loc = value
            Me.OnPropertyChanged("operName")

        End Set
    End Property

    Public Overloads Property operDebit() As Double
        Get
            Return operDebit_loc
        End Get
        Set(ByVal value As Double)
            operDebit_loc = value
            Me.OnPropertyChanged("operDebit")

        End Set
    End Property

    Public Overloads Property operCredit() As Double
        Get
            Return operCredit_loc
        End Get
        Set(ByVal value As Double)
            operCredit_loc = value
            Me.OnPropertyChanged("operCredit")

        End Set
    End Property

    Public Overloads Property operCurr() As String
        Get
            Return operCurr_loc
        End Get
        Set(ByVal value As String)
            Me.operCurr_loc = value
            Me.OnPropertyChanged("operCurr")

        End Set
    End Property

    Public Overloads Property operNote() As String
        Get
            Return operNote_loc
        End Get
        Set(ByVal value As String)
            Me.operNote_loc = value
            Me.OnPropertyChanged("operNote")

        End Set
    End Property

    Public Overloads Property operAccType() As Integer
        Get
            Return operAccType_loc
        End Get
        Set(ByVal value As Integer)
            Me.operAccType_loc = value
            Me.OnPropertyChanged("operAccType")

        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged on every assignment, even when the value is unchanged. An exception
    ''' from a subscriber is caught and discarded, so the setter still completes.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

End Class

Public Class clsAccOperData
    ''' <summary>
    ''' DoWork empties this collection once a reply has been read, so after a fetch it holds only
    ''' that reply's operations, or none if the reply is rejected.
    ''' </summary>
    Private accOperCollection As New ObservableCollectionEx(Of clsAccOper)
    Private worker As New BackgroundWorker()
    Public Event AccOperLoaded()
    Public strASPrequest As String = ""

    Public Sub New()
        Dim dtDateTime As Date = Now
        strASPrequest = ""
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
        worker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Runs off the calling thread: it sends the request with the shared cookie container, reads
    ''' the whole body and hands ParsAccOper's 0 or 1 back through e.Result. A network failure is
    ''' logged and swallowed, so RunWorkerCompleted still fires and the collection is left as it
    ''' was.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Try
            Dim objStrRead As StreamReader
            Dim strResponse As String

            Dim objRequest As HttpWebRequest = HttpWebRequest.Create(Globals.strURLServer & Globals.URL_ClnAccOper & strASPrequest)

            objRequest.CookieContainer = Globals.CookieContainer

            objRequest.ContentType = "text/html; charset=UTF-8"

            Dim objResponse As HttpWebResponse

            objResponse = objRequest.GetResponse()

            ' Code page 65001 is UTF-8, and the body is decoded with it rather than with a charset
            ' taken from the response headers.
            Dim enc As Encoding = Encoding.GetEncoding(65001) ' take encoding style (e.g., unicode, utf-8, etc.)

            Using objResponse
                objStrRead = New StreamReader(objResponse.GetResponseStream, enc)
                strResponse = objStrRead.ReadToEnd
            End Using

            accOperCollection.Clear()

            e.Result = ParsAccOper(strResponse)

        Catch ex As Exception

            Util1.WriteToErrorLog("*** clsAccOperData_worker_DoWork: Unexpected error " & ex.Message & ".")

        End Try

    End Sub

    ''' <summary>
    ''' Raised after every run, whether or not the fetch succeeded, since e.Result is not inspected.
    ''' </summary>
    Private Sub worker_AsyncCompleted(
        ByVal sender As Object,
        ByVal e As RunWorkerCompletedEventArgs)
        RaiseEvent AccOperLoaded()
    End Sub

    ''' <summary>
    ''' Accepts only a reply framed by the 12-character header "*ACCOP(end)*" and the 6-character
    ''' trailer "*endp*". The body holds records split on "!", each with "#" fields for ID, valior,
    ''' name, debit, credit, currency and note. Returns 0 for success or an empty body, and 1 for a
    ''' bad frame, an error marker or any exception.
    ''' </summary>
    Private Function ParsAccOper(ByVal strResponse As String) As Integer
        Dim arrStr() As String
        Dim arrLZ() As String
        Dim intLines As Integer = 0
        Dim i As Integer = 0
        Dim strOperID As String = ""
        Dim strOperName As String = ""
        Dim strOperCurr As String = ""
        Dim strOperNote As String = ""
        Dim clsAccOpr As clsAccOper
        Dim intCASResult As Integer


        Try
            ' Left and Right clamp to the string length, so a short or empty reply simply fails
            ' these comparisons instead of throwing.
            If ((Left(strResponse, 12) <> "*ACCOP(end)*") Or (Right(strResponse, 6) <> "*endp*") _
                    Or strResponse = "*ACCOP(end)**ERR:L**endp*") Then
                intCASResult = 1
            Else
                accOperCollection.Clear()
                ' For a 30-character reply, Right keeps the last 18 characters and Left then keeps
                ' the first 12 of those, leaving just the body.
                strResponse = Right(strResponse, strResponse.Length - 12)
                strResponse = Left(strResponse, strResponse.Length - 6)
                If strResponse.Length = 0 Then
                    intCASResult = 0

                ElseIf Left(strResponse, 7) = "*ERROR*" Then
                    intCASResult = 1
                Else
                    arrStr = Split(strResponse, "!")
                    intLines = arrStr.Length - 1
                    For i = 0 To intLines
                        ' A record with fewer than seven fields throws on indexing. The catch then
                        ' returns 1, and records already parsed stay in the collection.
                        arrLZ = arrStr(i).Split("#")
                        ' A record that repeats ID text already seen in this reply updates that
                        ' object rather than adding a second one.
                        clsAccOpr = GetAccOperItem(arrLZ(0))
                        If clsAccOpr Is Nothing Then
                            clsAccOpr = New clsAccOper
                            ' CLng throws on a non-numeric ID, which ends the whole parse through
                            ' the catch.
                            clsAccOpr.operID = CStr(CLng(arrLZ(0)))
                            accOperCollection.Add(clsAccOpr)
                        End If

                        clsAccOpr.operValior = Srv2LocDT(arrLZ(1))
                        clsAccOpr.operName = arrLZ(2)
                        clsAccOpr.operDebit = calc.Srv2LocDbl(arrLZ(3))
                        clsAccOpr.operCredit = calc.Srv2LocDbl(arrLZ(4))
                        clsAccOpr.operCurr = arrLZ(5)
                        clsAccOpr.operNote = arrLZ(6)

                    Next
                    intCASResult = 0
                End If


            End If

            Return intCASResult

        Catch ex As Exception

            Util1.WriteToErrorLog("*** ParsAccOper: Unexpected error " & ex.Message & ".")
            Return 1
        End Try
    End Function

    Public Property Collection() As ObservableCollection(Of clsAccOper)
        Get
            Return accOperCollection
        End Get
        Set(ByVal value As ObservableCollection(Of clsAccOper))
            accOperCollection = value
        End Set
    End Property

    ''' <summary>
    ''' A call made while a fetch is running is ignored, not queued.
    ''' </summary>
    Public Sub UpdateAccOper()
        If (Not worker.IsBusy) Then
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Matches operID exactly and copies the matches into a new collection only to take the first
    ''' one. Returns Nothing when none match.
    ''' </summary>
    Public Function GetAccOperItem(ByVal sRequestID As String) As clsAccOper
        Dim query = From accoper In accOperCollection
            Where accoper.operID = sRequestID

        Dim result = New ObservableCollection(Of clsAccOper)(query)

        If result.Count = 0 Then
            Return Nothing
        End If

        Return result(0)
    End Function

End Class
