' Modal message window that reports which button the user pressed as a DeltaDialogResult. The
' constructor attaches the window to an owner found by name, defaulting to "MainWindow".
' Properties such as customMessage, DeltaDialogType and MessageType raise change notifications for
' the view to bind to. Callers set these properties, then call ShowDialog_Extended, which blocks
' until a button handler stores retVal and closes the window. Pressing Escape closes it and leaves
' Cancel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class frmDialogWindow
    Inherits TorbeRix.NET.Controls.MyWindowClass

#Region "Private Members"
    ''' <summary>
    ''' Starts as Cancel, so closing without a button, by Escape or the title bar, reports Cancel.
    ''' </summary>
    Private retVal As DeltaDialogResult = DeltaDialogResult.Cancel
    Private _dontShowAgain As Boolean
    Private _OwnerName As String
    Private _customMessage As String = String.Empty
    Private _deltaDialogType As DeltaDialogTypeEnum = DeltaDialogTypeEnum.MessageWindow
    Private _messageType As MessageTypeEnum = MessageTypeEnum.Info
#End Region

    Public Sub New(Optional ByVal ownerName_ As String = "")
        DontSaveSettings = True
        InitializeComponent()

        ' An empty or missing owner name falls back to "MainWindow", so the check below always
        ' passes.
        If String.IsNullOrEmpty(ownerName_) Then
            ownerName_ = "MainWindow"
        End If

        If Not String.IsNullOrEmpty(ownerName_) Then
            Me.Owner = DeltaFormsManager.GetOpenWindow(ownerName_)
        End If

        AddHandler Me.KeyDown, Sub(s As Object, e As System.Windows.Input.KeyEventArgs)
                                   If e.Key = System.Windows.Input.Key.Escape Then
                                       Close()
                                   End If
                               End Sub

    End Sub

    Public Property DontShowAgain() As Boolean
        Get
            Return _dontShowAgain
        End Get
        Set(value As Boolean)
            _dontShowAgain = value
            OnPropertyChanged("DontShowAgain")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, OwnerName raises no change notification, and the constructor
    ''' does not read it.
    ''' </summary>
    Public Property OwnerName() As String
        Get
            Return _OwnerName
        End Get
        Set(value As String)
            _OwnerName = value
        End Set
    End Property

    Public Property customMessage() As String
        Get
            Return _customMessage
        End Get
        Set(value As String)
            _customMessage = value
            OnPropertyChanged("customMessage")
        End Set
    End Property

    Public Property DeltaDialogType() As DeltaDialogTypeEnum
        Get
            Return _deltaDialogType
        End Get
        Set(value As DeltaDialogTypeEnum)
            _deltaDialogType = value
            OnPropertyChanged("DeltaDialogType")
        End Set
    End Property

    Public Property MessageType() As MessageTypeEnum
        Get
            Return _messageType
        End Get
        Set(value As MessageTypeEnum)
            _messageType = value
            OnPropertyChanged("MessageType")
        End Set
    End Property



    Public Overloads Function ShowDialog_Extended() As DeltaDialogResult

        ' ShowDialog blocks until the window closes, so retVal already holds the result of the
        ' button pressed.
        ShowDialog()
        Return retVal
    End Function

    ''' <summary>
    ''' This overload also copies the DontShowAgain value, boxed as Object, into the caller's
    ''' variable after the dialog closes.
    ''' </summary>
    Public Overloads Function ShowDialog_Extended(ByRef dontShowAgainProperty As Object) As DeltaDialogResult

        ShowDialog()
        dontShowAgainProperty = DontShowAgain
        Return retVal
    End Function

    Private Sub btnYes_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        retVal = DeltaDialogResult.Yes
        Me.Close()
    End Sub

    Private Sub btnNo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        retVal = DeltaDialogResult.No
        Me.Close()
    End Sub

    Private Sub btnPrint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' The print button reports Yes to the caller, the same as btnYes.
        retVal = DeltaDialogResult.Yes
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a FlowDocument with a single paragraph and 100 units of padding on every side. It
    ''' sends the document's paginator to a PrintDialog with printCaption as the print job
    ''' description, without showing the dialog to the user.
    ''' </summary>
    Private Sub PrintUsingDocumentCondensed(text As String, _
       Optional printCaption As String = "")

        ' Create a document using the specified text.
        Dim doc As FlowDocument = New FlowDocument(New Paragraph(New Run(text)))

        ' Set the document's margins (padding).
        doc.PagePadding = New Thickness(100)

        ' Create a PrintDialog to print the document.
        Dim printer As New PrintDialog()

        ' Print.
        printer.PrintDocument(CType(doc, IDocumentPaginatorSource).DocumentPaginator, printCaption)

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        retVal = DeltaDialogResult.OK
        Me.Close()
    End Sub

End Class
