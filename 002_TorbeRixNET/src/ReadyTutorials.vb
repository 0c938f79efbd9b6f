' Collects the application's guided tutorials as nested Tutorial subclasses. Shared entry points
' create each tutorial on first use, keep it in a shared field and restart that same instance on
' later calls. Each tutorial finds the open main window through the forms manager and brings a
' docked pane forward. It queues steps with AddTutorialStep, and many steps attach handlers to
' StepEnd or to control events that append further steps, so the sequence grows as the user works.
' Handlers usually detach themselves when they run, so a reused instance does not fire them twice.
Option Strict Off

Public Class ReadyTutorials
    ''' <summary>
    ''' Each entry point creates its tutorial lazily and keeps it here. A later call therefore
    ''' restarts the same object, with the steps and settings it already holds.
    ''' </summary>
    Private Shared firstOrderReadyTutorial As FirstOrderTutorial
    Private Shared firstStepReadyTutorial As FirstStepsScenario
    Private Shared newFeaturesReadyTutorial As NewFeaturesTutorial
    Private Shared popupMessageTutorial As New PopupMessage
    Private Shared _newFeaturesVersion As Integer = 18

    ''' <summary>
    ''' Builds the first-order tutorial once, with a step count of 11 and ResetOnStop set, then
    ''' starts it. Later calls only start the cached instance.
    ''' </summary>
    Public Shared Sub FirstOrder()
        If firstOrderReadyTutorial Is Nothing Then
            Dim newTutorial As New FirstOrderTutorial(11)
            newTutorial.ResetOnStop = True
            firstOrderReadyTutorial = newTutorial
        End If

        firstOrderReadyTutorial.StartTutorial()
    End Sub

    ''' <summary>
    ''' The step count is one lower when the intro is skipped because StartTutorial then leaves out
    ''' the opening TutorialStart step, giving 6 instead of 7.
    ''' </summary>
    Public Shared Sub FirstSteps(Optional skipIntro As Boolean = False)
        If firstStepReadyTutorial Is Nothing Then
            Dim newTutorial As New FirstStepsScenario()
            newTutorial.ResetOnStop = True
            firstStepReadyTutorial = newTutorial
        End If

        ' SkipIntro and StepsCount are written on every call, not only at creation, so a reused
        ' instance follows the caller's latest choice.
        firstStepReadyTutorial.SkipIntro = skipIntro
        If skipIntro Then
            firstStepReadyTutorial.StepsCount = 6
        Else
            firstStepReadyTutorial.StepsCount = 7
        End If

        firstStepReadyTutorial.StartTutorial()
    End Sub

    Public Shared ReadOnly Property NewFeaturesVersion As Integer
        Get
            Return _newFeaturesVersion
        End Get
    End Property

    ''' <summary>
    ''' The step count of 2 matches the two steps NewFeaturesTutorial.StartTutorial adds.
    ''' ResetOnStop is set inside that class's constructor rather than here.
    ''' </summary>
    Public Shared Sub NewFeatures()
        If newFeaturesReadyTutorial Is Nothing Then
            newFeaturesReadyTutorial = New NewFeaturesTutorial(2)
        End If
        newFeaturesReadyTutorial.StartTutorial()
    End Sub

    ''' <summary>
    ''' Every message goes through one shared PopupMessage instance, which keeps a single step and
    ''' only rewrites its text and header.
    ''' </summary>
    Public Shared Sub ShowPopupMessage(message As String, Optional title As String = "")
        If popupMessageTutorial Is Nothing Then
            popupMessageTutorial = New PopupMessage
        End If
        popupMessageTutorial.Show(message, title)
    End Sub


    ''' <summary>
    ''' Guides the user through setting limit and stop prices in an frmLSPos window. Without a
    ''' window it first points at the positions pane and waits for one to open; with a window it
    ''' builds the window steps at once.
    ''' </summary>
    Public Class SetLSP
        Inherits Tutorial
        Private LSPWindow As frmLSPos

        Public Sub New(_lsPosWindow As frmLSPos)
            MyBase.New(0)

            If _lsPosWindow Is Nothing Then
                ' With no main window the constructor returns before adding any step or setting
                ' StepsCount.
                If Main Is Nothing Then Exit Sub

                ' An empty position collection only triggers an information dialog; the pane step
                ' is still added after it.
                If oPosData.Collection.Count = 0 Then
                    TorbeRix.NET.DeltaFormsManager.ShowDialogWindow(
                            My.Resources.Tutorial_SetLSP_Step0,
                            "", DeltaDialogTypeEnum.Information)
                End If

                Main.ContentPane_Positions.Visibility = Windows.Visibility.Visible
                Main.ContentPane_Positions.Activate()
                Main.ContentPane_Positions.Focus()
                Dim tutorialControl As Object = Main
                ' A floating or document-hosted pane sits outside the main window's layout, so its
                ' content hosts the step; a docked pane is hosted by the main window itself. The
                ' same choice recurs in the other tutorials.
                If Main.ContentPane_Positions.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                    Or Main.ContentPane_Positions.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_Positions.Content
                AddTutorialStep(tutorialControl, Main.ContentPane_Positions.Content, My.Resources.Tutorial_SetLSP_Step1, , , , True, VideoTutorial:=VideoTutorial.Home)
                ' Waits for the next window the forms manager creates; NewWindowCreated unhooks
                ' this once an frmLSPos appears.
                AddHandler DeltaFormsManager.WindowCreated, AddressOf NewWindowCreated

                ' One pane step plus the seven steps InitializeTutorialSteps always adds gives 8.
                StepsCount = 8
            Else
                ' The window is already open, so only the seven window steps are counted.
                StepsCount = 7
                InitializeTutorialSteps(_lsPosWindow)
            End If
        End Sub

        ''' <summary>
        ''' Windows of other types are ignored and the subscription stays. Once the LSP window is
        ''' found, its steps are appended and NextStep moves past the pane step into them.
        ''' </summary>
        Private Sub NewWindowCreated(newWindow As Window)
            If TypeOf newWindow Is frmLSPos Then
                RemoveHandler DeltaFormsManager.WindowCreated, AddressOf NewWindowCreated
                InitializeTutorialSteps(newWindow)
                NextStep()
            End If
        End Sub

        ''' <summary>
        ''' For a long position the limit-price pair comes before the stop-price pair; for a short
        ''' position it comes after. Either way the count is seven: two limit, two stop, save,
        ''' status bar and the final whole-window step.
        ''' </summary>
        Public Sub InitializeTutorialSteps(_lsPosWindow As frmLSPos)
            LSPWindow = _lsPosWindow
            ' Closing the window resets the tutorial through LSPWindowClosed.
            AddHandler LSPWindow.Closed, AddressOf LSPWindowClosed
            If Not _lsPosWindow.IsShortPosition Then
                ' The button's Click EventInfo is handed to the step, tying that step to the
                ' click.
                AddTutorialStep(LSPWindow, LSPWindow.btn_SetLimitPrice, My.Resources.Tutorial_SetLSP_Step2, LSPWindow.btn_SetLimitPrice.GetType.GetEvent("Click"), VideoTutorial:=VideoTutorial.LSP)
                AddTutorialStep(LSPWindow, LSPWindow.XamNumInput_LimitPrice, My.Resources.Tutorial_SetLSP_Step3, VideoTutorial:=VideoTutorial.LSP)
            End If

            AddTutorialStep(LSPWindow, LSPWindow.btn_SetStopPrice, My.Resources.Tutorial_SetLSP_Step4, LSPWindow.btn_SetStopPrice.GetType.GetEvent("Click"), VideoTutorial:=VideoTutorial.LSP)
            AddTutorialStep(LSPWindow, LSPWindow.XamNumInput_StopPrice, My.Resources.Tutorial_SetLSP_Step5, VideoTutorial:=VideoTutorial.LSP)

            If _lsPosWindow.IsShortPosition Then
                AddTutorialStep(LSPWindow, LSPWindow.btn_SetLimitPrice, My.Resources.Tutorial_SetLSP_Step2, LSPWindow.btn_SetLimitPrice.GetType.GetEvent("Click"), VideoTutorial:=VideoTutorial.LSP)
                AddTutorialStep(LSPWindow, LSPWindow.XamNumInput_LimitPrice, My.Resources.Tutorial_SetLSP_Step3, VideoTutorial:=VideoTutorial.LSP)
            End If

            AddTutorialStep(LSPWindow, LSPWindow.btnSave, My.Resources.Tutorial_SetLSP_Step6, LSPWindow.btnSave.GetType.GetEvent("Click"), VideoTutorial:=VideoTutorial.LSP)
            AddTutorialStep(LSPWindow, LSPWindow.StatusBar, My.Resources.Tutorial_SetLSP_Step7, VideoTutorial:=VideoTutorial.LSP)
            ' When this last step ends, step8_ended closes the window, which raises Closed and so
            ' resets the tutorial through LSPWindowClosed.
            AddHandler AddTutorialStep(LSPWindow, LSPWindow, My.Resources.Tutorial_SetLSP_Step8, VideoTutorial:=VideoTutorial.LSP).StepEnd, AddressOf step8_ended
        End Sub

        ''' <summary>
        ''' Unhooks Closed before Reset so that a later InitializeTutorialSteps on another window
        ''' attaches just one handler.
        ''' </summary>
        Private Sub LSPWindowClosed(sender As Object, ByVal e As EventArgs)
            RemoveHandler LSPWindow.Closed, AddressOf LSPWindowClosed
            Reset()
        End Sub
        ''' <summary>
        ''' Detaches itself first so the close runs once for this step.
        ''' </summary>
        Private Sub step8_ended(sender As TutorialStep, ByVal e As RoutedEventArgs)
            RemoveHandler sender.StepEnd, AddressOf step8_ended

            LSPWindow.Close()
        End Sub


        ''' <summary>
        ''' Fetched from the forms manager on every access rather than cached, so it reflects
        ''' whether the main window is open right now.
        ''' </summary>
        Private ReadOnly Property Main() As MainWindow
            Get
                Return DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Walks a non-live user from the quotes panel through placing a market order in frmNewOrder,
    ''' then on to the positions pane and charts. Most later steps are appended by handlers when the
    ''' user reaches each window or control.
    ''' </summary>
    Private Class FirstOrderTutorial
        Inherits Tutorial

        Public Sub New(Optional stepsCount As Integer = 0)
            MyBase.New(stepsCount)
        End Sub

        Private ReadOnly Property Main() As MainWindow
            Get
                Return DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
            End Get
        End Property

        Public Overrides Sub StartTutorial()
            ' Live accounts never get this tutorial.
            If oClnPrms.accType = AccountType.Live Then Exit Sub
            If Main Is Nothing Or SomeActiveTutorial Then Exit Sub

            Main.ContentPane_QuoteGrid_0.Visibility = Windows.Visibility.Visible
            Main.ContentPane_QuoteGrid_0.Activate()
            Main.ContentPane_QuoteGrid_0.Focus()
            Dim tutorialControl As Object = Main
            If Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                Or Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_QuoteGrid_0.Content

            AddTutorialStep(tutorialControl, Main.ContentPane_QuoteGrid_0.Content, My.Resources.Tutorial_FirstOrder_Step1, VideoTutorial:=VideoTutorial.QuotesPanel)
            ' Quotes control 0 is switched to tile view after its pane step is queued.
            UserSettings.QuotesControlSettingsArray(0).IsInTileView = True

            AddTutorialStep(tutorialControl, CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).InstrumentsButton, My.Resources.Tutorial_FirstOrder_Step1_1, VideoTutorial:=VideoTutorial.Home)

            ' Selects the first menu tab before adding the btnNewOrder step.
            Main.mainMenuTabControl.SelectedIndex = 0
            AddTutorialStep(Main, Main.btnNewOrder, My.Resources.Tutorial_FirstOrder_Step2,
                 Main.btnNewOrder.GetType.GetEvent("Click"), AddressOf btnNewOrderClicked,
                 Me, True, VideoTutorial:=VideoTutorial.NewOrder)

            MyBase.StartTutorial()
        End Sub

        Private Sub btnNewOrderClicked(ByVal sender As Object, e As RoutedEventArgs)
            ' Finds the Click registration made for btnNewOrder, detaches it and drops its entry,
            ' so later clicks add no more order steps. Exit For matters because RemoveAt shifts
            ' the remaining indexes.
            For ind As Integer = 0 To handledEvents.Count - 1
                If handledEvents(ind).item Is Main.btnNewOrder Then
                    RemoveEventHandler(handledEvents(ind).eventInfo, handledEvents(ind).item, handledEvents(ind).handler, handledEvents(ind).target)
                    handledEvents.RemoveAt(ind)
                    Exit For
                End If
            Next

            Dim newOrdWindow As frmNewOrder
            newOrdWindow = DeltaFormsManager.GetOpenWindow(GetType(frmNewOrder))
            ' If no order window is open, no order steps are added and NextStep simply advances.
            If Not newOrdWindow Is Nothing Then
                newOrdWindow.NewOrderControl.XamTabControl1.SelectedIndex = 0
                ' XamCombo_instrumentChanged is attached twice: to the combo's
                ' SelectedItemChanged, where the sender is the combo, and to the step's StepEnd,
                ' where the sender is the TutorialStep. The handler branches on the sender's type.
                AddHandler AddTutorialStep(newOrdWindow, newOrdWindow.NewOrderControl.XamCombo_MarketInstr, My.Resources.Tutorial_FirstOrder_Step3,
                                newOrdWindow.NewOrderControl.XamCombo_MarketInstr.GetType.GetEvent("SelectedItemChanged"),
                                AddressOf XamCombo_instrumentChanged,
                                Me, False, VideoTutorial:=VideoTutorial.NewOrder).StepEnd, AddressOf XamCombo_instrumentChanged

                ' QuantityValueChanged gets the same double registration, on the input's
                ' ValueChanged and on the step's StepEnd.
                AddHandler AddTutorialStep(newOrdWindow, newOrdWindow.NewOrderControl.XamNumInput_MarketQuantity, My.Resources.Tutorial_FirstOrder_Step4,
                                newOrdWindow.NewOrderControl.XamNumInput_MarketQuantity.GetType.GetEvent("ValueChanged"),
                                AddressOf QuantityValueChanged,
                                Me, False, VideoTutorial:=VideoTutorial.NewOrder).StepEnd, AddressOf QuantityValueChanged
            End If

            NextStep()
        End Sub

        ''' <summary>
        ''' For an open market, a combo event advances with NextStep, while a StepEnd call only
        ''' unhooks itself and lets the step end. For a closed market, a StepEnd call cancels the
        ''' step end, and either sender gets the dialog asking for another instrument.
        ''' </summary>
        Private Sub XamCombo_instrumentChanged(ByVal sender As Object, e As EventArgs)
            Dim newMarketOrderWindow As frmNewOrder = DeltaFormsManager.GetOpenWindow(GetType(frmNewOrder))
            If Not newMarketOrderWindow Is Nothing Then
                If newMarketOrderWindow.NewOrderControl.SelectedInstrument.IsMarketOpenBool Then
                    If TypeOf sender Is TutorialStep Then
                        RemoveHandler CType(sender, TutorialStep).StepEnd, AddressOf XamCombo_instrumentChanged
                    Else
                        NextStep()
                    End If
                Else
                    If TypeOf sender Is TutorialStep Then
                        CType(sender, TutorialStep).CancelStepEnd = True
                    End If

                    TorbeRix.NET.DeltaFormsManager.ShowDialogWindow(
                        "Този пазар е затворен, изберете друг инструмент.",
                        "", DeltaDialogTypeEnum.Information)
                End If
            End If
        End Sub

        ''' <summary>
        ''' A call from StepEnd unhooks itself, adds the buy/sell and status steps, and skips
        ''' NextStep because the step is already ending. A ValueChanged from the numeric input exits
        ''' early, so typing never appends steps.
        ''' </summary>
        Private Sub QuantityValueChanged(ByVal sender As Object, e As EventArgs)
            If TypeOf sender Is TutorialStep Then
                RemoveHandler CType(sender, TutorialStep).StepEnd, AddressOf QuantityValueChanged
            End If
            If TypeOf sender Is Infragistics.Controls.Editors.XamNumericInput Then
                Exit Sub
            End If
            Dim newMarketOrderWindow As frmNewOrder = DeltaFormsManager.GetOpenWindow(GetType(frmNewOrder))
            If Not newMarketOrderWindow Is Nothing Then
                AddTutorialStep(newMarketOrderWindow, newMarketOrderWindow.NewOrderControl.grid_BuySell, My.Resources.Tutorial_FirstOrder_Step5, VideoTutorial:=VideoTutorial.NewOrder)
                ' Sell and Buy both route to btnBuySellClicked, so a click on either one advances
                ' past the buy/sell step.
                AddEventHandler(newMarketOrderWindow.NewOrderControl.btnSell.GetType().GetEvent("Click"), newMarketOrderWindow.NewOrderControl.btnSell,
                                AddressOf btnBuySellClicked, Me)
                AddEventHandler(newMarketOrderWindow.NewOrderControl.btnBuy.GetType().GetEvent("Click"), newMarketOrderWindow.NewOrderControl.btnBuy,
                                AddressOf btnBuySellClicked, Me)
                ' Ending the status step moves the tour to the positions pane through
                ' NewOrderStatusStepEnded.
                AddHandler AddTutorialStep(newMarketOrderWindow, newMarketOrderWindow.NewOrderControl.Grid_Status,
                                My.Resources.Tutorial_FirstOrder_Step6, VideoTutorial:=VideoTutorial.NewOrder).StepEnd, AddressOf NewOrderStatusStepEnded
            End If

            If Not TypeOf sender Is TutorialStep Then NextStep()
        End Sub

        Private Sub btnBuySellClicked(ByVal sender As Object, e As EventArgs)
            NextStep()
        End Sub

        ''' <summary>
        ''' Shows and blinks the positions grid and queues the positions, bottom-menu and chart
        ''' steps. It closes the order window last, after every new step is queued.
        ''' </summary>
        Private Sub NewOrderStatusStepEnded(sender As TutorialStep, e As EventArgs)
            Main.ContentPane_Positions.Visibility = Windows.Visibility.Visible
            Main.ContentPane_Positions.Activate()
            Main.ContentPane_Positions.Focus()
            CType(Main.ContentPane_Positions.Content, PositionsGrid).Blink()
            Dim tutorialControl As Object = Main
            If Main.ContentPane_Positions.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                Or Main.ContentPane_Positions.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_Positions.Content
            AddTutorialStep(tutorialControl, Main.ContentPane_Positions.Content, My.Resources.Tutorial_FirstOrder_Step7, VideoTutorial:=VideoTutorial.Positions)
            ' When the bottom-menu step ends, BeforeAddChartStep returns to the first menu tab
            ' before the chart step.
            AddHandler AddTutorialStep(tutorialControl, CType(Main.ContentPane_Positions.Content, PositionsGrid).BottomMenu, My.Resources.Tutorial_FirstOrder_Step8, VideoTutorial:=VideoTutorial.Positions).StepEnd, AddressOf BeforeAddChartStep

            ' Unchecking btnChart calls btnChartUnchecked, which appends the chart-group steps.
            AddTutorialStep(Main, Main.btnChart, My.Resources.Tutorial_FirstOrder_Step9, Main.btnChart.GetType.GetEvent("Unchecked"), AddressOf btnChartUnchecked, Me, VideoTutorial:=VideoTutorial.Charts)
            ' The flag is set on CurrentTutorialStep just before the order window is closed below.
            CurrentTutorialStep.DontSkipOnParentClose = True

            Dim newMarketOrderWindow As frmNewOrder = DeltaFormsManager.GetOpenWindow(GetType(frmNewOrder))
            If Not newMarketOrderWindow Is Nothing Then newMarketOrderWindow.Close()
        End Sub

        Private Sub btnChartUnchecked(ByVal sender As Object, e As RoutedEventArgs)
            AddTutorialStep(Main, Main.TabGroup_Charts, My.Resources.Tutorial_FirstOrder_Step10, VideoTutorial:=VideoTutorial.Charts)
            ' A closing TutorialEnd step is added only while the main window settings are
            ' expanded.
            If UserSettings.MainWindowSettings.Expanded Then
                AddTutorialStep(Main, Main, " ", stepType:=TutorialStep.DisplayTypeEnum.TutorialEnd, VideoTutorial:=VideoTutorial.Home)
            End If
            NextStep()
        End Sub
        Private Sub BeforeAddChartStep(sender As TutorialStep, e As EventArgs)
            Main.mainMenuTabControl.SelectedIndex = 0
            RemoveHandler sender.StepEnd, AddressOf BeforeAddChartStep
        End Sub
    End Class

    ''' <summary>
    ''' Introduces the quote tiles. The steps run in this order: an optional welcome, the quotes
    ''' panel, a tile to trade from, order status when an order is executing, then the positions,
    ''' profit/loss and equity panels. Each step's end handler adds the next part.
    ''' </summary>
    Private Class FirstStepsScenario
        Inherits Tutorial
        Private _SkipIntro As Boolean

        Public Sub New(Optional totalStepsCount As Integer = 0)
            MyBase.New(totalStepsCount)
        End Sub

        Private ReadOnly Property Main() As MainWindow
            Get
                Return DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
            End Get
        End Property

        Public Property SkipIntro As Boolean
            Get
                Return _SkipIntro
            End Get
            Set(ByVal value As Boolean)
                _SkipIntro = value
            End Set
        End Property

        Public Overrides Sub StartTutorial()
            If oClnPrms.accType = AccountType.Live Then Exit Sub
            If Main Is Nothing Or SomeActiveTutorial Then Exit Sub

            UserSettings.QuotesControlSettingsArray(0).IsInTileView = True
            Main.ContentPane_QuoteGrid_0.Visibility = Windows.Visibility.Visible
            Main.ContentPane_QuoteGrid_0.Activate()
            Main.ContentPane_QuoteGrid_0.Focus()

            ' When GetTotalFM reports an error, zero is formatted the same way. A total of
            ' 12345.678 rounds to 12345.68 and prints as 12,345.68 with en-US separators.
            Dim tmpError As DTError = DTError.NoError
            Dim totalFM As String
            Dim tmpTotalFM As Double = calc.GetTotalFM(tmpError)
            If tmpError = DTError.NoError Then
                totalFM = Math.Round(tmpTotalFM, 2).ToString("###,##0.00")
            Else
                totalFM = 0.ToString("###,##0.00")
            End If

            ' When the intro is skipped, Step1_Finished is called directly with Nothing, so the
            ' quotes step is queued before MyBase.StartTutorial runs.
            If Not SkipIntro Then
                AddHandler AddTutorialStep(Main, Main, String.Format(My.Resources.Tutorial_FirstSteps_Step0, Environment.NewLine, Environment.NewLine),
                                stepType:=TutorialStep.DisplayTypeEnum.TutorialStart, VideoTutorial:=VideoTutorial.Home,
                                headerMessage:=String.Format(My.Resources.Tutorial_FirstSteps_Step0_1, Environment.NewLine)).StepEnd, AddressOf Step1_Finished
            Else
                Step1_Finished(Nothing, Nothing)
            End If

            MyBase.StartTutorial()
        End Sub

        Private Sub Step1_Finished(sender As TutorialStep, ByVal e As EventArgs)
            ' A Nothing sender marks the direct call from StartTutorial, where there is no handler
            ' to remove.
            If Not sender Is Nothing Then RemoveHandler sender.StepEnd, AddressOf Step1_Finished
            Dim tutorialControl As Object = Main
            If Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                Or Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_QuoteGrid_0.Content
            AddHandler AddTutorialStep(tutorialControl, Main.ContentPane_QuoteGrid_0.Content, My.Resources.Tutorial_FirstSteps_Step1, VideoTutorial:=VideoTutorial.QuotesPanel).StepEnd, AddressOf Step2_Finished
        End Sub

        Private Sub Step2_Finished(sender As TutorialStep, ByVal e As EventArgs)
            RemoveHandler sender.StepEnd, AddressOf Step2_Finished
            Dim tutorialControl As Object = Main
            If Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                Or Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_QuoteGrid_0.Content

            Dim toTile As Infragistics.Controls.Layouts.XamTile = CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).GetTutorialTile
            ' If the quotes control has no tile to show, a dialog explains why and the tutorial
            ' stops.
            If toTile Is Nothing Then
                TorbeRix.NET.DeltaFormsManager.ShowDialogWindow(
                           My.Resources.Tutorial_FirstSteps_Step2)
                StopTutorial()
            Else
                AddHandler AddTutorialStep(tutorialControl, toTile, My.Resources.Tutorial_FirstSteps_Step3, VideoTutorial:=VideoTutorial.Home).StepEnd, AddressOf Step3_Finished
                ' This step can end through its own StepEnd or through the quotes control's
                ' NewOrderSent; both paths reach Step3_Finished.
                AddHandler CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).NewOrderSent, AddressOf Step3_NewOrderSent
            End If
        End Sub

        Private Sub Step3_NewOrderSent()
            Step3_Finished(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Both paths unhook NewOrderSent and queue the next steps. A NewOrderSent call has a
        ''' Nothing sender and no ending step, so it calls NextStep itself.
        ''' </summary>
        Private Sub Step3_Finished(sender As TutorialStep, ByVal e As EventArgs)
            RemoveHandler CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).NewOrderSent, AddressOf Step3_NewOrderSent
            Add_Step4()

            If Not sender Is Nothing Then
                RemoveHandler sender.StepEnd, AddressOf Step3_Finished
            Else
                NextStep()
            End If
        End Sub

        Private Sub Add_Step4()
            Dim tutorialControl As Object = Main
            If Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                Or Main.ContentPane_QuoteGrid_0.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_QuoteGrid_0.Content

            ' The order-status step appears only when the quotes control holds an executing order;
            ' otherwise the tour jumps to the positions steps.
            If CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).LastExecutingOrder IsNot Nothing Then
                AddHandler AddTutorialStep(tutorialControl, CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).brd_OrderStatus,
                    My.Resources.Tutorial_FirstSteps_Step4, VideoTutorial:=VideoTutorial.NewOrder).StepEnd, AddressOf Step4_End
            Else
                AddStep5()
            End If
        End Sub

        Private Sub Step4_End(sender As TutorialStep, ByVal e As EventArgs)
            Dim lastOrder As clsNewOrd = CType(Main.ContentPane_QuoteGrid_0.Content, QuotesControl).LastExecutingOrder
            ' While the last order is still Requested, a dialog is shown and the step end is
            ' cancelled. The handler stays attached, so the status is checked again on the next
            ' attempt.
            If lastOrder IsNot Nothing AndAlso lastOrder.OrderStatus = OrdStatus.Requested Then
                TorbeRix.NET.DeltaFormsManager.ShowDialogWindow(
                       My.Resources.Tutorial_FirstSteps_Step5)

                sender.CancelStepEnd = True
                Exit Sub
            End If

            RemoveHandler sender.StepEnd, AddressOf Step4_End
            AddStep5()
        End Sub

        Private Sub AddStep5()
            Dim tutorialControl As Object = Main
            ' Same host choice as elsewhere, but applied to the positions pane.
            If Main.ContentPane_Positions.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Floating _
                Or Main.ContentPane_Positions.PaneLocation = Infragistics.Windows.DockManager.PaneLocation.Document Then tutorialControl = Main.ContentPane_Positions.Content

            Main.ContentPane_Positions.Visibility = Windows.Visibility.Visible
            Main.ContentPane_Positions.Activate()
            Main.ContentPane_Positions.Focus()
            AddTutorialStep(tutorialControl, Main.ContentPane_Positions.Content, My.Resources.Tutorial_FirstSteps_Step5_1, VideoTutorial:=VideoTutorial.Positions)

            AddTutorialStep(tutorialControl, CType(Main.ContentPane_Positions.Content, PositionsGrid).ProfitLossPanel, My.Resources.Tutorial_FirstSteps_Step6, VideoTutorial:=VideoTutorial.Positions)

            AddTutorialStep(tutorialControl, CType(Main.ContentPane_Positions.Content, PositionsGrid).AccEquityPanel, My.Resources.Tutorial_FirstSteps_Step7, VideoTutorial:=VideoTutorial.Positions)

            ' As in the first-order tutorial, the TutorialEnd step depends on the expanded main
            ' window setting.
            If UserSettings.MainWindowSettings.Expanded Then
                AddTutorialStep(Main, Main, " ", stepType:=TutorialStep.DisplayTypeEnum.TutorialEnd, VideoTutorial:=VideoTutorial.Home)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Announces new features in two steps: a start banner that names the running application's
    ''' version, then a highlight on btnTutorials.
    ''' </summary>
    Private Class NewFeaturesTutorial
        Inherits Tutorial

        Public Sub New(Optional totalStepsCount As Integer = 0)
            MyBase.New(totalStepsCount)
            Me.ResetOnStop = True
        End Sub

        Private ReadOnly Property Main() As MainWindow
            Get
                Return DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
            End Get
        End Property

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Overrides Sub StartTutorial()
            If Main Is Nothing Or SomeActiveTutorial Then Exit Sub
            ' Menu tab index 4 is selected before the btnTutorials highlight is added.
            Main.mainMenuTabControl.SelectedIndex = 4
            ' ApplicationBase.Info supplies the running application's assembly version for the
            ' banner text.
            Dim appBase As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase()
            AddTutorialStep(Main, Main, "Запознайте се с новостите във версия " & appBase.Info.Version.ToString,
                            stepType:=TutorialStep.DisplayTypeEnum.TutorialStart,
                            headerMessage:="Нова функционалност!", VideoTutorial:=VideoTutorial.Home)
            ' Passes the button's Click EventInfo and the Highlight display type for this step.
            AddTutorialStep(Main, Main.btnTutorials, "Нов прозорец с интерактивни уроци",
                 Main.btnTutorials.GetType.GetEvent("Click"), , , True, TutorialStep.DisplayTypeEnum.Highlight, VideoTutorial:=VideoTutorial.Home)


            MyBase.StartTutorial()
        End Sub


    End Class

    ''' <summary>
    ''' A one-step tutorial used as a message box. The first Show adds a PopupMessage step; later
    ''' calls rewrite that step's message and header and start it again.
    ''' </summary>
    Private Class PopupMessage
        Inherits Tutorial

        Public Sub New()
            MyBase.New(0)
        End Sub

        Public Sub Show(message As String, title As String)
            ' Does nothing when no main window is open or another tutorial is running, so the
            ' message is dropped rather than queued.
            If Main Is Nothing Or SomeActiveTutorial Then Exit Sub
            If Me.TutorialSteps.Count = 0 Then
                Dim newStep As TutorialStep = AddTutorialStep(Main, Main, message, videoTutorial:=VideoTutorial.Home, stepType:=TutorialStep.DisplayTypeEnum.PopupMessage)
                ' The header is set only if AddTutorialStep returned a step.
                If newStep IsNot Nothing Then newStep.HeaderMessage = title
            Else
                TutorialSteps(0).Message = message
                TutorialSteps(0).HeaderMessage = title
            End If
            StartTutorial()
        End Sub

        Private ReadOnly Property Main() As MainWindow
            Get
                Return DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
            End Get
        End Property
    End Class

End Class
