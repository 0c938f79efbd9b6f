''' <summary>
''' The shell window that the login opens: the quotes lists, positions, orders and charts in a
''' dock manager, and the main menu.
''' </summary>
Public Class MainWindow
    Inherits Controls.MyWindowClass

    ''' <summary>
    ''' Set by ForceClose, so closing asks nothing.
    ''' </summary>
    Public Shared isForceClosing As Boolean
    Public Shared flgDontShowCloseMessage As Boolean

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 4
    End Sub

    Public Sub Expand()
        ' SKELETON: issue 4
    End Sub

    Public Sub Collapse()
        ' SKELETON: issue 4
    End Sub

    ''' <summary>
    ''' Closes the window without the exit question.
    ''' </summary>
    Public Sub ForceClose()
        isForceClosing = True
        Close()
    End Sub
End Class
