''' <summary>
''' Finds client accounts and adds them to a master account scheme. DontSaveSettings tells the
''' caller that clients were added.
''' </summary>
Public Class SearchAccountsWindow
    Inherits Controls.MyWindowClass

    Private ReadOnly scheme As clsMAScheme

    Public Sub New(ByVal scheme As clsMAScheme)
        Me.scheme = scheme
        InitializeComponent()
        ' SKELETON: issue 7
    End Sub
End Class
