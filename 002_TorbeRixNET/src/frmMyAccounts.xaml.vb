' Accounts window with two tabs. It makes sure the shared oAccOperData object exists before its
' controls are built. Switching tabs refreshes the chosen grid. Closing the window saves the
' operations grid's layout.
Imports System.Windows
Imports Infragistics.Windows.Controls

Public Class frmMyAccounts
    Inherits Controls.MyWindowClass

    Private _orderBuySell As BuySell = BuySell.Buy
    Private LastTabSelected As Integer = 0

    Public Sub New()

        ' The shared object is created only when absent, and before InitializeComponent, so an
        ' existing instance is reused.
        If oAccOperData Is Nothing Then
            oAccOperData = New clsAccOperData
        End If

        InitializeComponent()
        For Each w As Window In Application.Current.Windows
            If w.Name = "MainWindow" Then
                Me.Owner = w
            End If
        Next
    End Sub

    Public Property OrderBuySell As BuySell
        Get
            Return _orderBuySell
        End Get
        Set(ByVal Value As BuySell)
            _orderBuySell = Value
            Me.OnPropertyChanged("OrderBuySell")
        End Set
    End Property

    Private Sub XamTabControl1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Tab 0 refreshes on every selection event. Tab 1 updates only when arriving from another
        ' tab: a repeated event while index 1 is selected finds LastTabSelected already 1 and
        ' skips it.
        If XamTabControl1.SelectedIndex = 0 Then
            AccGrid.RefreshAccGrid()
        ElseIf XamTabControl1.SelectedIndex = 1 Then
            If LastTabSelected <> XamTabControl1.SelectedIndex Then
                AccGridOper.UpdateAccOperGrid()
            End If            
        End If
        LastTabSelected = XamTabControl1.SelectedIndex
    End Sub

    Private Sub MyAccountWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)        
            AccGridOper.SaveGridCustomization()
    End Sub
End Class
