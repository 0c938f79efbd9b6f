' Keeps the client's account balances in an observable collection, refreshed by a BackgroundWorker
' that sends the last accepted record time stamp and merges only newer records. ParsAcc keys each
' account by currency, account type and type IK. It updates the account in place, drops it when
' its total is zero and advances the shared stamp. The constructor starts the first fetch and
' clears the collection on logout, and UpdateAccounts starts later fetches.
Imports System.Collections.ObjectModel
Imports System
Imports System.Net
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms

Imports System.Data.OleDb

Imports System.Collections.Generic

Imports System.Web
Imports TorbeRixFinObjects.NET


Public Class clsAccData
    Private accountCollection As New ObservableCollectionEx(Of clsAcc)
    Private worker As New BackgroundWorker()

    ''' <summary>
    ''' SingleOrDefault throws when two accounts share a key, and the catch then returns Nothing,
    ''' the same answer as no match.
    ''' </summary>
    Private Function GetAccItem(ByVal strAccKey As String) As clsAcc
        Try

            If accountCollection.Count > 0 Then
                Return accountCollection.SingleOrDefault(Function(acc) acc.strAccKey = strAccKey)
            Else
                Return Nothing
            End If
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim objStrRead As StreamReader
            Dim strResponse As String
            ' DefaultCachePolicy is a process-wide static, so every HttpWebRequest created
            ' afterwards without its own policy also bypasses the cache.
            HttpWebRequest.DefaultCachePolicy = New System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.NoCacheNoStore)


            ' The TS query parameter carries the newest stamp that ParsAcc has accepted so far.
            Dim objRequest As HttpWebRequest = WebRequest.Create(Globals.strURLServer & Globals.URL_clnAcc & "?TS=" & Globals.oClnPrms.strAccTS)
            objRequest.CookieContainer = Globals.CookieContainer
            Dim objResponse As HttpWebResponse

            objResponse = objRequest.GetResponse()


            ' Finally closes the response even if reading fails. The reader is closed only after a
            ' successful read.
            Try
                objStrRead = New StreamReader(objResponse.GetResponseStream)
                strResponse = objStrRead.ReadToEnd
            Finally
                objResponse.Close()
            End Try
            objStrRead.Close()

            e.Result = ParsAcc(strResponse)

        Catch ex As Exception

            Util1.WriteToErrorLog("*** clsAccData_worker_DoWork: Unexpected error " & ex.Message & ".")
            ' On failure e.Result is the message string instead of an Integer, and the completion
            ' handler reads neither.
            e.Result = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing, so callers learn of new data only through the collection's change
    ''' notifications.
    ''' </summary>
    Private Sub worker_AsyncCompleted(
        ByVal sender As Object,
        ByVal e As RunWorkerCompletedEventArgs)
        Return
    End Sub

    ''' <summary>
    ''' Returns 0 for success or an empty body. Returns -28 when the "*ACC__(end)*" header or
    ''' "*endp*" trailer is missing, or when the reply is exactly an ERR:L or ERROR marker. Records
    ''' split on "!" and hold "#" fields for currency, total, name, account type, type IK, time
    ''' stamp, debit and credit. A short record or a non-numeric type throws, and nothing here
    ''' catches it, so worker_DoWork logs it and records merged so far stay.
    ''' </summary>
    Private Function ParsAcc(ByVal strResponse As String) As Integer
        Dim arrStr() As String
        Dim arrLZ() As String
        Dim intLines As Integer = 0
        Dim i As Integer = 0
        Dim R As Integer = 0

        Dim dblTotal As Double = 0
        Dim dblCredit As Double = 0
        Dim dblDebit As Double = 0
        Dim intAccType As Integer
        Dim intTypeIK As Integer

        Dim strRecTime As String
        Dim strInCur As String = ""

        Dim objAcc As clsAcc = Nothing

        Dim strAccKey As String = ""
        Dim strName As String = ""

        Dim dtErr As DTError = DTError.NoError

        If Not ((Left(strResponse, 12) <> "*ACC__(end)*") Or (Right(strResponse, 6) <> "*endp*") _
                Or strResponse = "*ACC__(end)**ERR:L**endp*" Or strResponse = "*ACC__(end)**ERROR**endp*") Then

            strResponse = Right(strResponse, strResponse.Length - 12)
            strResponse = Left(strResponse, strResponse.Length - 6)
            If strResponse.Length = 0 Then
                Return 0
            End If

            arrStr = strResponse.Split("!")
            intLines = arrStr.Length - 1

            For i = 0 To intLines
                arrLZ = arrStr(i).Split("#")
                strInCur = arrLZ(0)
                dblTotal = calc.Srv2LocDbl(arrLZ(1))
                strName = arrLZ(2)
                intAccType = CInt(arrLZ(3))
                intTypeIK = CInt(arrLZ(4))
                strRecTime = arrLZ(5)
                dblDebit = calc.Srv2LocDbl(arrLZ(6))
                dblCredit = calc.Srv2LocDbl(arrLZ(7))

                ' Stamps compare as strings, and strAccTS is raised inside this loop. A later
                ' record in the same reply whose stamp is not greater than an earlier accepted one
                ' is therefore skipped.
                If oClnPrms.strAccTS < strRecTime Then

                    ' For example, currency "USD", type 1 and type IK 0 give the key "USD*1*0".
                    strAccKey = strInCur & "*" & intAccType & "*" & intTypeIK
                    objAcc = GetAccItem(strAccKey)

                    If objAcc Is Nothing Then
                        objAcc = New clsAcc
                        objAcc.strAccKey = strAccKey

                        ' Only when a fresh account's intMultiply is -2 is the cross formula into
                        ' the client currency looked up and the account added to the collection.
                        If objAcc.oFM.intMultiply = -2 Then
                            GetFullMatch(strInCur, oClnPrms.strClnCurrency, objAcc.oFM, dtErr)
                            If dtErr <> DTError.NoError Then
                                Dim sStr As String = "*** ParsAcc: Misiing cross formula for " + strInCur + "/" + oClnPrms.strClnCurrency + " while parsing data. Attention, incorrect calcualted data!!!"
                                DeltaFormsManager.ShowDialogWindow(sStr, "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                            End If
                            accountCollection.Add(objAcc)
                        End If
                    End If


                    objAcc.strCurrID = strInCur
                    objAcc.strName = strName
                    objAcc.intAccType = intAccType
                    objAcc.intTypeIK = intTypeIK
                    objAcc.strAccTS = strRecTime

                    If oClnPrms.strAccTS < objAcc.strAccTS Then
                        oClnPrms.strAccTS = objAcc.strAccTS
                    End If


                    ' The flag is reset for each accepted record and set to 1 only when its total
                    ' differs, so it marks just the accounts whose total changed in the record
                    ' just merged.
                    objAcc.intHasChnged = 0
                    If objAcc.dblTotal <> dblTotal Then
                        objAcc.intHasChnged = 1
                        objAcc.dblTotal = dblTotal
                        R = 1
                    End If
                    objAcc.dblCredit = dblCredit
                    objAcc.dblDebit = dblDebit

                    ' A zero total removes the account, so a later non-zero record for the same
                    ' key builds a new object.
                    If dblTotal = 0 Then
                        accountCollection.Remove(objAcc)
                    End If
                Else
                    'record will not be accepted because of old time stamp
                End If
            Next

        Else
            Return -28
        End If

        Return 0
    End Function

    Public Sub New()
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
        worker.RunWorkerAsync()

        AddHandler DeltaEvents.LogOutEvent, Sub()
                                                StopWork()
                                            End Sub

    End Sub

    ''' <summary>
    ''' Clears the collection only; the worker is not cancelled.
    ''' </summary>
    Public Sub StopWork()
        accountCollection.Clear()
    End Sub

    Public Property Collection() As ObservableCollection(Of clsAcc)
        Get
            Return accountCollection
        End Get
        Set(ByVal value As ObservableCollection(Of clsAcc))
            accountCollection = value
        End Set
    End Property

    Public Sub UpdateAccounts()
        If (Not worker.IsBusy) Then
            worker.RunWorkerAsync()
        End If
    End Sub


End Class
