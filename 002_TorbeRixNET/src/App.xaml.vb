' Application-level setup: on startup, the app exits after an info dialog when Globals.Company is
' unset; otherwise it copies company and environment values into Globals. The constructor hooks
' the dispatcher so unhandled UI-thread exceptions are logged and swallowed.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Deployment.Application
Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        If Globals.Company Is Nothing Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.ErrorLoadingPlatform, "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            Application.Current.Shutdown()
            ' Shutdown does not end this handler, so Exit Sub is needed; without it the lines
            ' below would dereference the missing Globals.Company.
            Exit Sub
        End If

        Globals.redirectASP = Globals.Company.RedirectASP

        ' Stored as the decimal string form of the UI culture's LCID, not as a culture name.
        Globals.CurrentLangLocaleID = Thread.CurrentThread.CurrentUICulture.LCID.ToString()

        Globals.StartUpPath = System.Windows.Forms.Application.StartupPath
        Globals.AlertsSoundsPath = Globals.StartUpPath + "\Sounds"
        Dim appBase As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase
        ' Builds the per-user folder as ApplicationData\<Company.Name>\<ProductName>, so different
        ' companies or products never share settings.
        Globals.UserApplicationDataFolderPath = String.Format("{0}\{1}\{2}", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Globals.Company.Name, appBase.Info.ProductName)
    End Sub

    ' Global exception handling
    Public Sub New()
        ' Registered in the constructor, before Startup runs, so exceptions raised in the startup
        ' code are also caught here.
        AddHandler Dispatcher.UnhandledException, AddressOf OnDispatcherUnhandledException
    End Sub

    Private Sub OnDispatcherUnhandledException(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionEventArgs)
        Dim errorMessage As String = String.Format("An unhandled exception occurred: {0}", e.Exception.Message)
        Util1.WriteToErrorLog(errorMessage)
        ' Marking the exception handled keeps the application running; only the message, not the
        ' stack trace, reaches the log.
        e.Handled = True
    End Sub

End Class
