Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Threading
Imports System.Net
Imports System.IO
Imports System.Web

''' <summary>
''' Splash window that runs the updater and the startup-page check on a background worker, then
''' opens the login screen.
''' </summary>
Public Class StartupForm

    Dim UpdateChecker As New BackgroundWorker

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Company IsNot Nothing Then
            txtCopyright.Text = Company.Copyright
        End If

    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        AddHandler UpdateChecker.DoWork, AddressOf UpdateChecker_DoWork
        AddHandler UpdateChecker.RunWorkerCompleted, AddressOf UpdateChecker_RunWorkerCompleted

        UpdateChecker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' The updater runs before the startup-page check. If KeepWalking returns False, the process is
    ''' killed and the login screen is never shown.
    ''' </summary>
    Private Sub CheckForUpdateSub()

        LaunchCommandLineApp()

        If Not KeepWalking() Then

            Process.GetCurrentProcess.Kill()

        End If

    End Sub

    ''' <summary>Launching the update assistant</summary>
    Private Sub LaunchCommandLineApp()

        ' Create the ProcessInfo object
        Dim Psi As ProcessStartInfo = New ProcessStartInfo()
        Dim proc As Process = Nothing

        ' wyUpdate.exe is expected in the StartUpPath folder.
        Psi.FileName = StartUpPath & "\wyUpdate.exe"
        Psi.Arguments = "/quickcheck /justcheck"
        Try
            ' Start the process.
            proc = Process.Start(Psi)

            ' We're going to wait for exit
            Do Until proc.HasExited Or 1 = 2
            Loop

            Select Case proc.ExitCode '0 = nothing to do. 1 = error 2 = there is an update.
                Case 2 ' There is an update, and the user doesn't want to ignore it so restart now
                    Psi.Arguments = "" 'So now we launch the update process (again), with no Arguments.
                    proc = Process.Start(Psi)

                    ' The shutdown is only queued, so the worker thread still goes on to call
                    ' KeepWalking.
                    Application.Current.Dispatcher.BeginInvokeShutdown(DispatcherPriority.Normal)

                Case 1 ' Some error occured that the script couldn't handle.
                    DeltaFormsManager.ShowDialogWindow("Automatic Updater Error", "", DeltaDialogTypeEnum.View, False, "", MessageTypeEnum.Info)

            End Select

            ' In case 2, proc now refers to the second updater process. Closing it releases the
            ' handle and does not stop that process.
            If proc IsNot Nothing Then proc.Close()

        Catch ex As Exception
            If proc IsNot Nothing Then proc.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns False only when the reply has exactly three parts and the first part is not "1". A
    ''' WebException, an empty reply or a reply in another format lets startup continue.
    ''' </summary>
    Private Function KeepWalking() As Boolean

        Dim Url As String = ""
        Dim Response1 As String

        Dim VersionInfo As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase()

        Try
            Url = Company.StartupPage & "LCID=" & CurrentLangLocaleID

            Url = Url & "&VM=" & VersionInfo.Info.Version.MinorRevision.ToString() & "&V=" & VersionInfo.Info.Version.Major.ToString()

            ' Create a request for the URL.
            Dim request As HttpWebRequest = HttpWebRequest.Create(Url)

            ' Set cookies
            request.CookieContainer = Globals.CookieContainer

            ' Get the response.
            Dim response As HttpWebResponse = request.GetResponse()

            Using response
                ' Get the stream containing content returned by the server.
                Dim dataStream As Stream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)

                Response1 = reader.ReadToEnd()
            End Using

        Catch ex As WebException

            WriteToErrorLog("*** KeepWalking: " & ex.Message)
            Return True

        End Try

        Try
            Dim Res As String() 'as Array of 3 string

            ' The reply format is "flag*message*link", for example "0*Please update*" shows the
            ' message and stops startup. A message that contains "*" gives more than three parts
            ' and is ignored.
            If Response1 <> "" Then
                Res = Response1.Split("*"c)

                'We expect three parts
                If Res.Length = 3 Then
                    If Res(0) = "1" Then
                        If Res(1) <> "" Then MsgBox(Res(1))
                        If Res(2) <> "" Then OpenWebLink(Res(2))
                        Return True
                    Else
                        If Res(1) <> "" Then MsgBox(Res(1))
                        If Res(2) <> "" Then OpenWebLink(Res(2))
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception

            WriteToErrorLog("*** KeepWalking: " & ex.Message)
            Return True

        End Try

    End Function

    ''' <summary>
    ''' Only absolute http or https links are opened. Anything else is logged and skipped.
    ''' </summary>
    Private Shared Sub OpenWebLink(ByVal link As String)

        Dim target As Uri = Nothing

        If Uri.TryCreate(link.Trim(), UriKind.Absolute, target) AndAlso
           (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
            Process.Start(target.AbsoluteUri)
        Else
            WriteToErrorLog("*** KeepWalking: link not opened: " & link)
        End If

    End Sub

    Private Sub UpdateChecker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        CheckForUpdateSub()
    End Sub

    ''' <summary>
    ''' The worker was started from the UI thread, so this handler runs there and can create
    ''' windows.
    ''' </summary>
    Private Sub UpdateChecker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

        Dim d As ProgressBarDelegate = DirectCast(AddressOf ContinueLoadingApplication, ProgressBarDelegate)
        d.Invoke()

    End Sub

    Private Sub ContinueLoadingApplication()

        Dim LoginScreen As New FrmLogin
        LoginScreen.Show()

        Me.Close()
    End Sub


End Class
