' A WPF user control that lists account operations in a XamDataGrid, filtered by a date range and
' an account, and shows their net debit in the client currency. The constructor subscribes to the
' shared operations data's loaded event and to the global layout events. It then snapshots the
' designer layout as the default, applies any saved user layout, and fills the account combo with
' a leading "All Accounts" entry. A refresh builds a query string, hides the grid and asks the
' shared data object to reload. When that object raises its loaded event, the grid is shown again
' and TotalDebit is announced so its bindings recompute.
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Drawing.Printing
Imports System.Windows.Markup
Imports Infragistics.Windows.Reporting
Imports System.Windows
Imports System.Windows.Input

Partial Public Class AccOperGrid
    Implements INotifyPropertyChanged

    Public Sub New()
        InitializeComponent()
        AddHandler Globals.oAccOperData.AccOperLoaded, AddressOf OnAccOperLoaded

        AddHandler Globals.DeltaEvents.SaveGridCustomization, AddressOf OnSaveGridCustomization
        AddHandler Globals.DeltaEvents.LoadDefaultGridsLayout, AddressOf OnLoadDefaultGridsLayout

        ' The snapshot must be taken before the saved user layout is loaded below, or restoring
        ' the default would bring back the user's layout instead.
        gridDefaultCustomization = XamDataGrid_AccOper.SaveCustomizations()

        ' This pseudo-account with an empty key sits at index 0, which the selection at the end of
        ' the constructor picks.
        Dim allAccounts As New clsAcc
        allAccounts.strName = "All Accounts"
        allAccounts.strAccKey = ""
        accountsExtendedCollection.Add(allAccounts)

        If Globals.oAccData IsNot Nothing Then
            For Each acc In Globals.oAccData.Collection
                accountsExtendedCollection.Add(acc)
            Next
        End If

        If System.IO.File.Exists(Globals.UserSettingsPath + "\AccountsOperationGrid.xml") Then
            Try
                Using reader As System.IO.StreamReader = New System.IO.StreamReader(Globals.UserSettingsPath + "\AccountsOperationGrid.xml")
                    ' The file text is passed through clsLayoutsHolder.SetGridLayoutVersionFormat
                    ' before loading. Any failure is only logged, so the designer layout stays in
                    ' effect.
                    XamDataGrid_AccOper.LoadCustomizations(clsLayoutsHolder.SetGridLayoutVersionFormat(reader.ReadToEnd()))
                    reader.Close()
                End Using
            Catch ex As Exception
                Util1.WriteToErrorLog("Error while loading AccountsOperationGrid Layout : " & ex.Message)
            End Try
        End If

        xamDTInput_From.Value = Date.Today
        xamDTInput_To.Value = Date.Today

        xamCombo_Accounts.ItemsSource = accountsExtendedColl
        ' The string "0" is converted implicitly to the integer index 0, selecting "All Accounts".
        xamCombo_Accounts.SelectedIndex = "0"

    End Sub

    Public ReadOnly Property accOperCollection As ObservableCollection(Of clsAccOper)
        Get
            If Globals.oAccOperData IsNot Nothing Then Return Globals.oAccOperData.Collection
            Return Nothing
        End Get
    End Property

    ' show ALL accounts combo to the user
    Private accountsExtendedCollection As New ObservableCollection(Of clsAcc)
    Public ReadOnly Property accountsExtendedColl As ObservableCollection(Of clsAcc)
        Get
            Return accountsExtendedCollection
        End Get
    End Property

    Public ReadOnly Property ClientCurrency As String
        Get
            Return Globals.oClnPrms.strClnCurrency
        End Get
    End Property

    ''' <summary>
    ''' Converts every operation's debit and credit to the client currency, subtracts total credit
    ''' from total debit and rounds to two decimals. For example, a debit of 100 and a credit of
    ''' 30.456 give 69.544, shown as 69.54.
    ''' </summary>
    Public ReadOnly Property TotalDebit As Double
        Get
            Dim err As DTError
            Dim sum As Double = 0
            Dim sumCredit As Double = 0
            For Each oAccOp As clsAccOper In accOperCollection
                sum += CurrConvert(oAccOp.operCurr, oAccOp.operDebit, Globals.oClnPrms.strClnCurrency, "BS", err)
                sumCredit += CurrConvert(oAccOp.operCurr, oAccOp.operCredit, Globals.oClnPrms.strClnCurrency, "BS", err)
            Next
            Dim total As Double = sum - sumCredit
            Return Math.Round(total, 2)
        End Get
    End Property

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRefresh.Click
        UpdateAccOperGrid()
    End Sub

    Public Sub UpdateAccOperGrid()
        Try
            Dim dtTo As Date = xamDTInput_To.Value
            Dim dtFrom As Date = xamDTInput_From.Value
            Dim acc As clsAcc = TryCast(xamCombo_Accounts.SelectedItem, clsAcc)

            ' The query carries the end date (DT), start date (DF), and the selected account's
            ' type, currency and IK values. Both dates are converted with Loc2SrvDateOnly.
            Dim request As String = "?DT=" & Loc2SrvDateOnly(dtTo)
            request &= "&DF=" & Loc2SrvDateOnly(dtFrom)
            request &= "&AT=" & acc.intAccType.ToString
            request &= "&AC=" & acc.strCurrID
            request &= "&IK=" & acc.intTypeIK.ToString

            ' The grid stays hidden until OnAccOperLoaded makes it visible after the reload.
            Me.XamDataGrid_AccOper.Visibility = Windows.Visibility.Hidden
            Globals.oAccOperData.strASPrequest = request
            Globals.oAccOperData.UpdateAccOper()
        Catch exp As System.Exception
            WriteToErrorLog("*** UpdateAccOperGrid: Unexpected error " & exp.Message & ".")
        End Try
    End Sub

#Region "Help"

    Private Sub HelpExecuted(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim AppHelp As Help
        ' The help page is chosen by matching this control's Name to a member of the Help enum. If
        ' no member matches, the general application page is opened.
        If System.Enum.TryParse(Of Help)(Me.Name, AppHelp) Then
            System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & Help.Topics & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & AppHelp)
        Else
            System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & Help.Topics & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & Help.Pages_Application)
        End If
    End Sub

#End Region

    Private Sub XamDataGrid_AccOper_FieldChooserOpening(ByVal sender As Object, ByVal e As FieldChooserOpeningEventArgs)
        Try
            ' Opens the field chooser at the mouse position, then pulls it back inside the screen
            ' bounds with margins of 50 vertically and 30 horizontally.
            Dim p As Point = CType(e.Source, XamDataGrid).PointToScreen(Mouse.GetPosition(Me))
            e.ToolWindow.Top = p.Y
            e.ToolWindow.Left = p.X
            If e.ToolWindow.Top + e.ToolWindow.Height > Screen.Height Then
                e.ToolWindow.Top = Screen.Height - e.ToolWindow.Height - 50
            End If
            If e.ToolWindow.Left + e.ToolWindow.Width > Screen.Width Then
                e.ToolWindow.Left = Screen.Width - e.ToolWindow.Width - 30
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "Grid layout save/load"

    Public Sub SaveGridCustomization()
        Try
            ' FileMode.Create overwrites any earlier layout file. This is the same path the
            ' constructor reads from.
            Using fs As New System.IO.FileStream(Globals.UserSettingsPath + "\AccountsOperationGrid.xml", IO.FileMode.Create)
                XamDataGrid_AccOper.SaveCustomizations(fs)
                fs.Close()
            End Using
        Catch ex As Exception
            WriteToErrorLog("Error occurred while saving AccountsOperationGrid " & ex.Message)
        End Try
    End Sub

    Private gridDefaultCustomization As String = String.Empty

    Private Sub OnLoadDefaultGridsLayout()
        ' The Action is invoked synchronously on the calling thread, so this is equivalent to
        ' calling loadDefaultLayout directly.
        Dim action As New Action(AddressOf loadDefaultLayout)
        action.Invoke()
    End Sub

    Private Sub loadDefaultLayout()
        ' The layout is skipped only when the constructor's snapshot came back empty.
        If gridDefaultCustomization <> String.Empty Then XamDataGrid_AccOper.LoadCustomizations(gridDefaultCustomization)
    End Sub

    Private Sub OnSaveGridCustomization(ByVal sender As Object, ByVal e As EventArgs)
        SaveGridCustomization()
    End Sub

#End Region

    Private Sub OnAccOperLoaded()
        OnPropertyChanged("TotalDebit")
        Me.XamDataGrid_AccOper.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub XamDataGrid_AccOper_InitializeRecord(ByVal sender As Object, ByVal e As Events.InitializeRecordEventArgs)
        ' Re-sorts each record as it is initialized so reloaded operations take their place under
        ' the current sort.
        e.Record.RefreshSortPosition()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by subscribers of PropertyChanged are swallowed here.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub
 
End Class
