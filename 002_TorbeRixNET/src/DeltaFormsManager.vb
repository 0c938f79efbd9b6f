' Opens or brings forward the application's WPF windows through shared methods. Most methods first
' search Application.Current.Windows for an existing window. They search through GetOpenWindow or
' an inline loop, keyed by type, name or bound object, and reuse a match instead of opening a
' second copy. Only when nothing matches is a new window built and shown. The window is then
' restored if minimized, activated, focused and given the caller's data. Many methods catch
' failures and write them to the error log instead of raising them.
Imports System.Windows

Public Class DeltaFormsManager
       ''' <summary>
       ''' Raised only by OpenLSPWindow, and only when it creates a new window rather than reusing
       ''' one.
       ''' </summary>
       Public Shared Event WindowCreated(ByVal newWindow As Window)

       ''' <summary>
       ''' Passes an empty code, which routes to the form's parameterless OpenNewOrder, so the
       ''' quantity 1 is not used.
       ''' </summary>
       Public Shared Sub OpenNewOrder()
           OpenNewOrder(String.Empty, 1)
       End Sub

       ''' <summary>
       ''' A Nothing instrument falls back to the empty-code path, so the form opens with no
       ''' instrument preselected.
       ''' </summary>
       Public Shared Sub OpenNewOrder(Instrument As clsInstr, quantity As Long)
           If Instrument IsNot Nothing Then
               OpenNewOrder(Instrument.DispCode, quantity)
           Else
               OpenNewOrder(String.Empty, quantity)
           End If
       End Sub

       Public Shared Sub OpenNewOrder(DispCode As String, quantity As Long)
           Try
               ' GetOpenWindow matches the exact runtime type, so this is the single existing
               ' order form or Nothing.
               Dim _frmNewOrder As frmNewOrder = GetOpenWindow(GetType(frmNewOrder))
               If _frmNewOrder Is Nothing Then
                   _frmNewOrder = New frmNewOrder()
                   _frmNewOrder.Show()
               End If
               _frmNewOrder.Show()
               _frmNewOrder.Focus()
               _frmNewOrder.Activate()
               ' The String.Empty passed by the overloads above opens a blank order. Any other
               ' code prefills the instrument and quantity.
               If DispCode Is String.Empty Then
                   _frmNewOrder.OpenNewOrder()
               Else
                   _frmNewOrder.OpenNewOrder(DispCode, quantity)
               End If
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open new order form")
           End Try
       End Sub

       ''' <summary>
       ''' Presets the order form with stop price, limit price, order type and side. Show is only
       ''' called here when the form had to be created.
       ''' </summary>
       Public Shared Sub OpenNewOrder(Instrument As clsInstr, stopPrice As Double, limitPrice As Double, OrderType As OrdType, ordBuySell As BuySell)
           Try
               Dim _frmNewOrder As frmNewOrder = GetOpenWindow(GetType(frmNewOrder))
               If _frmNewOrder Is Nothing Then
                   _frmNewOrder = New frmNewOrder()
                   _frmNewOrder.Show()
               End If
               _frmNewOrder.Focus()
               _frmNewOrder.Activate()
               _frmNewOrder.OpenNewOrder(Instrument, stopPrice, limitPrice, OrderType, ordBuySell)
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open new order form")
           End Try            
       End Sub

       ''' <summary>
       ''' Shared by the four OpenConditionalOrders overloads. It returns the single conditional
       ''' orders window, created if needed and already shown and focused, so each overload only
       ''' loads its own data.
       ''' </summary>
       Private Shared Function InitConditionalOrdersForm()
           Dim frmConditionalOrders As frmConditionalOrders = GetOpenWindow(GetType(frmConditionalOrders))
           If frmConditionalOrders Is Nothing Then
               frmConditionalOrders = New frmConditionalOrders()
           End If
           frmConditionalOrders.Show()
           frmConditionalOrders.Focus()
           frmConditionalOrders.Activate()
           Return frmConditionalOrders
       End Function

       ''' <summary>
       ''' A failure in either creating the window or loading the order is logged with the exception
       ''' message.
       ''' </summary>
       Public Shared Sub OpenConditionalOrders(ByVal order As clsOrder)
           Try
               Dim form As frmConditionalOrders = InitConditionalOrdersForm()
               form.Load(order)
           Catch ex As Exception
               WriteToErrorLog("DeltaFormsManager.OpenConditionalOrders(ByVal order As clsOrder) fails: " & ex.Message)
           End Try
       End Sub

       Public Shared Sub OpenConditionalOrders(ByVal orderId As Long)
           Try
               Dim form As frmConditionalOrders = InitConditionalOrdersForm()
               form.Load(orderId)
           Catch ex As Exception
               WriteToErrorLog("DeltaFormsManager.OpenConditionalOrders(ByVal order As clsOrder) fails: " & ex.Message)
           End Try
       End Sub

       ''' <summary>
       ''' Opens without a specific order and calls AttachToOrders with False.
       ''' </summary>
       Public Shared Sub OpenConditionalOrders()
           Try
               Dim form As frmConditionalOrders = InitConditionalOrdersForm()
               form.AttachToOrders(False)
           Catch ex As Exception
               WriteToErrorLog("DeltaFormsManager.OpenConditionalOrders() fails: " & ex.Message)
           End Try
       End Sub

       ''' <summary>
       ''' Loads the most recent order tree for the instrument.
       ''' </summary>
       Public Shared Sub OpenConditionalOrders(ByVal instrument As clsInstr)
           Try
               Dim form As frmConditionalOrders = InitConditionalOrdersForm()
               form.LoadLastOrderTree(instrument)
           Catch ex As Exception
               WriteToErrorLog("DeltaFormsManager.OpenConditionalOrders() fails: " & ex.Message)
           End Try
       End Sub

	Public Shared Sub OpenPositionHistory()
		' Passing Nothing keeps the current instrument selection and, when tab 0 is showing,
		' refreshes the last orders list.
		OpenPositionHistory(Nothing)
	End Sub
	''' <summary>
	''' Converts the instrument to its base record by instrument ID, and the window works with that
	''' base record. A new window is built with the base preselected. An existing window is updated
	''' according to which tab is selected.
	''' </summary>
	Public Shared Sub OpenPositionHistory(Instrument As clsInstr)
		Try
			Dim _frmPositionHistory As frmPositionHistory = GetOpenWindow(GetType(frmPositionHistory))
			If _frmPositionHistory Is Nothing Then
				If Instrument Is Nothing Then
					_frmPositionHistory = New frmPositionHistory()
				Else
					Dim tmpInstrBase As clsInstrBase = Globals.oInstData.getInstrBaseByInstrID(Instrument.lngInstrID)
                       _frmPositionHistory = New frmPositionHistory(tmpInstrBase)
				End If
				_frmPositionHistory.Show()
			End If
			If _frmPositionHistory.WindowState = WindowState.Minimized Then
				_frmPositionHistory.WindowState = WindowState.Normal
			End If
			_frmPositionHistory.Focus()
			_frmPositionHistory.Activate()
			' This is a reference comparison, so a different object for the same instrument still
			' enters this branch. On tab 0, the display-code check below then filters out that
			' case.
			If Instrument IsNot Nothing And _frmPositionHistory.SelectedInstrument IsNot Instrument Then
				If _frmPositionHistory.XamTabControl1.SelectedIndex = 0 Then
					Dim tmpInstrBase As clsInstrBase = Globals.oInstData.getInstrBaseByInstrID(Instrument.lngInstrID)

					' Example: if the grid already shows the same display code as the requested
					' instrument, no refresh happens. Otherwise the grid switches and reloads its
					' last orders.
					If _frmPositionHistory.LastOrdersGrid.SelectedInstrument.DispCode <> tmpInstrBase.DispCode Then
						_frmPositionHistory.LastOrdersGrid.SelectedInstrument = tmpInstrBase
						_frmPositionHistory.RefreshLastOrders()
					End If
				ElseIf _frmPositionHistory.XamTabControl1.SelectedIndex = 1 Then
					Dim tmpInstrBase As clsInstrBase = Globals.oInstData.getInstrBaseByInstrID(Instrument.lngInstrID)
					_frmPositionHistory.SelectedInstrument = tmpInstrBase
				End If
			Else
				' With no instrument, or the same object already selected, only the last orders
				' list is reloaded, and only when tab 0 is visible.
				If _frmPositionHistory.XamTabControl1.SelectedIndex = 0 Then
					_frmPositionHistory.RefreshLastOrders()
				End If
			End If
		Catch ex As Exception
			Util1.WriteToErrorLog("Error while open position history form")
		End Try
	End Sub
	Public Shared Sub OpenSignals()
		OpenSignals(Nothing)
	End Sub
	Public Shared Sub OpenSignals(Instrument As clsInstr)
		Try
			Dim _frmSignals As frmSignals = GetOpenWindow(GetType(frmSignals))
			If _frmSignals Is Nothing Then
				_frmSignals = New frmSignals()
			End If
			If _frmSignals IsNot Nothing Then
				' The instrument is assigned only when given, so calling with Nothing keeps
				' whatever the signals window already shows.
				If Instrument IsNot Nothing Then
					_frmSignals.SelectedInstrument = Instrument
				End If
				_frmSignals.Show()
				_frmSignals.Activate()
			End If
		Catch ex As Exception
			Util1.WriteToErrorLog("Error while open signals form")
		End Try
	End Sub

       ''' <summary>
       ''' Matches by type name and by reference to the same position object, so each position has
       ''' at most one close window. A reused window takes the new isMACloseAll value. A Nothing
       ''' position opens nothing new.
       ''' </summary>
       Public Shared Sub OpenClosePosition(position As clsPosition, Optional isMACloseAll As Boolean = False)
           For Each win In Application.Current.Windows
               If win.GetType().Name = "frmClosePosition" AndAlso DirectCast(win, frmClosePosition).Position Is position Then
                   DirectCast(win, frmClosePosition).Activate()
                   DirectCast(win, frmClosePosition).Focus()
                   DirectCast(win, frmClosePosition).isMACloseAll = isMACloseAll
                   Exit Sub
               End If
           Next

           If position IsNot Nothing Then
               Dim newCPForm As frmClosePosition = New frmClosePosition(position, isMACloseAll)

               newCPForm.Show()
           End If
       End Sub

	''' <summary>
	''' Same one-window-per-order pattern, matched by reference to the order object. A new window is
	''' centered on its owner.
	''' </summary>
	Public Shared Sub OpenCancelOrder(order As clsOrder)
		For Each win In Application.Current.Windows
			If win.GetType().Name = "frmOrderCancellation" AndAlso DirectCast(win, frmOrderCancellation).Order Is order Then
				DirectCast(win, frmOrderCancellation).Activate()
				DirectCast(win, frmOrderCancellation).Focus()
				Exit Sub
			End If
		Next

		If order IsNot Nothing Then
			Dim canCancelOrder = New frmOrderCancellation(order)
			canCancelOrder.WindowStartupLocation = WindowStartupLocation.CenterOwner
			canCancelOrder.Show()
		End If
	End Sub
	''' <summary>
	''' Same pattern for time orders, with no startup location set.
	''' </summary>
	Public Shared Sub OpenCancelGATOrder(order As clsTimeOrders)
		For Each win In Application.Current.Windows
			If win.GetType().Name = "frmGATOrderCancellation" AndAlso DirectCast(win, frmGATOrderCancellation).Order Is order Then
				DirectCast(win, frmGATOrderCancellation).Activate()
				DirectCast(win, frmGATOrderCancellation).Focus()
				Exit Sub
			End If
		Next

		If order IsNot Nothing Then
			Dim canCancelOrder = New frmGATOrderCancellation(order)
			canCancelOrder.Show()
		End If
	End Sub
	''' <summary>
	''' Matches on order ID rather than object reference, so a different object with the same ID
	''' reuses the open window. The new window is owned and centered only when an owner is supplied.
	''' </summary>
	Public Shared Sub OpenCancelL2Order(order As clsLevel2Order, Optional owner As Window = Nothing)
		For Each win In Application.Current.Windows
			If win.GetType().Name = "frmL2OrderCancellation" AndAlso DirectCast(win, frmL2OrderCancellation).Order.ID = order.ID Then
				DirectCast(win, frmL2OrderCancellation).Activate()
				DirectCast(win, frmL2OrderCancellation).Focus()
				Exit Sub
			End If
		Next

		If order IsNot Nothing Then
			Dim canCancelOrder = New frmL2OrderCancellation(order)
			If owner IsNot Nothing Then
				canCancelOrder.Owner = owner
				canCancelOrder.WindowStartupLocation = WindowStartupLocation.CenterOwner
			End If
			canCancelOrder.Show()
		End If
	End Sub

	''' <summary>
	''' Looks for a change window whose ID equals the offer's ID. A match is activated, focused,
	''' shown and returned. The method returns Nothing when the offer is Nothing or creation throws.
	''' </summary>
	Public Shared Function OpenChangeL2Order(level2Offer As clsLevel2Offer, DisplayCode As String, instrRound As Integer, tempProvider As clsLevel2Provider, Optional Owner As Window = Nothing) As frmLevel2ChangeOrder
		For Each win In Application.Current.Windows
			If TypeOf win Is frmLevel2ChangeOrder AndAlso DirectCast(win, frmLevel2ChangeOrder).ID = level2Offer.ID Then
				DirectCast(win, frmLevel2ChangeOrder).Activate()
				DirectCast(win, frmLevel2ChangeOrder).Focus()
				DirectCast(win, frmLevel2ChangeOrder).Show()
				Return DirectCast(win, frmLevel2ChangeOrder)
			End If
		Next

		Try
			If level2Offer IsNot Nothing Then
				Dim canChangeOrder = New frmLevel2ChangeOrder(level2Offer, DisplayCode, instrRound, tempProvider)
				If Owner IsNot Nothing Then
					canChangeOrder.Owner = Owner
				End If
				canChangeOrder.Show()
				Return canChangeOrder
			End If
		Catch ex As Exception
			Util1.WriteToErrorLog("OpenChangeL2Order-1 error: " & ex.Message)
		End Try

		Return Nothing
	End Function
	''' <summary>
	''' Overload for an existing level 2 order. A reused window is activated and focused but not
	''' shown again.
	''' </summary>
	Public Shared Function OpenChangeL2Order(level2Order As clsLevel2Order, tempProvider As clsLevel2Provider, Optional Owner As Window = Nothing) As frmLevel2ChangeOrder
		For Each win In Application.Current.Windows
			If TypeOf win Is frmLevel2ChangeOrder AndAlso DirectCast(win, frmLevel2ChangeOrder).ID = level2Order.ID Then
				DirectCast(win, frmLevel2ChangeOrder).Activate()
				DirectCast(win, frmLevel2ChangeOrder).Focus()
				Return DirectCast(win, frmLevel2ChangeOrder)
			End If
		Next

		Try
			If level2Order IsNot Nothing Then
				Dim canChangeOrder = New frmLevel2ChangeOrder(level2Order, tempProvider)
				If Owner IsNot Nothing Then
					canChangeOrder.Owner = Owner
				End If
				canChangeOrder.Show()
				Return canChangeOrder
			End If
		Catch ex As Exception
			Util1.WriteToErrorLog("OpenChangeL2Order-2 error: " & ex.Message)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' A Nothing instrument is ignored. SaveTickDataForm is set before the window is opened, so it
	''' stays True even if opening fails. The instrument is assigned last, after the window is
	''' visible.
	''' </summary>
	Public Shared Sub OpenPriceActivity(instrument As clsInstr)
           If instrument Is Nothing Then
               Return
           End If
           instrument.SaveTickDataForm = True
           Try
			Dim _frmPriceActivity As frmPriceActivity = GetOpenWindow(GetType(frmPriceActivity))
               If _frmPriceActivity Is Nothing Then
                   _frmPriceActivity = New frmPriceActivity()
                   _frmPriceActivity.Show()
               End If
               _frmPriceActivity.Show()
               _frmPriceActivity.Focus()
               _frmPriceActivity.Activate()
               _frmPriceActivity.Instrument = instrument
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open price activity form")
           End Try
       End Sub

	Public Shared Function OpenPriceWindow(instrument As clsInstr, Optional ByVal customPlacementString As String = "") As frmWatchQuotesWindow
		If instrument Is Nothing Then
			Return Nothing
		End If

		Dim _frmWatchQuotesWindow As frmWatchQuotesWindow = Nothing
           Try
               ' Looks up by window Name rather than type, so each instrument ID keeps its own
               ' price window. For example, ID 42 is looked up as priceWindow_42.
               _frmWatchQuotesWindow = GetOpenWindow(String.Format("priceWindow_{0}", instrument.lngInstrID))

               If _frmWatchQuotesWindow Is Nothing Then
                   _frmWatchQuotesWindow = New frmWatchQuotesWindow(instrument.FeedCode, customPlacementString, True)
                   _frmWatchQuotesWindow.Show()
               Else
                   ' A new window receives the placement string in its constructor. An existing
                   ' window has it applied only when the string is non-empty, so an empty string
                   ' leaves its placement as is.
                   If Not String.IsNullOrEmpty(customPlacementString) Then
                       _frmWatchQuotesWindow.SetCustomPlacement(customPlacementString)
                   End If

                   _frmWatchQuotesWindow.Activate()
                   _frmWatchQuotesWindow.Focus()
               End If
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open price window form : " & ex.Message)
           End Try

		' Returns the window, or Nothing if the instrument was Nothing or the lookup and creation
		' failed before any window was assigned.
		Return _frmWatchQuotesWindow
	End Function

       ''' <summary>
       ''' Keeps a single add-instruments window. If it is already open on another tab it is not
       ''' switched; instead the user gets an info message naming the requested tab.
       ''' </summary>
       Public Shared Sub OpenAddInstruments(ByVal tabNumber As Integer)
           Try
               Dim _frmAddInstruments As frmAddInstruments = GetOpenWindow(GetType(frmAddInstruments))
               If _frmAddInstruments Is Nothing Then
                   _frmAddInstruments = New frmAddInstruments(tabNumber)
                   _frmAddInstruments.Show()
               Else
                   If _frmAddInstruments.TabNumber <> tabNumber Then
                       Dim tabName As String = String.Empty
                       ' Tab numbers 0 to 3 map to the four header resources. Any other number
                       ' leaves the tab name empty. Example: the window is open on tab 0 and tab 2
                       ' is requested, so the message ends with tab3Header.
                       Select Case tabNumber
                           Case 0
                               tabName = My.Resources.tab1Header
                           Case 1
                               tabName = My.Resources.tab2Header
                           Case 2
                               tabName = My.Resources.tab3Header
                           Case 3
                               tabName = My.Resources.tab4Header
                       End Select
					' The owner name passed is the add-instruments window's Name, so the dialog is
					' tied to that window.
					DeltaFormsManager.ShowDialogWindow(My.Resources.AddInstrOpenWarning & " " & tabName & ".", "", DeltaDialogTypeEnum.MessageWindow, False, _frmAddInstruments.Name, MessageTypeEnum.Info)
                   End If
               End If
               If _frmAddInstruments.WindowState = WindowState.Minimized Then
                   _frmAddInstruments.WindowState = WindowState.Normal
               End If
               _frmAddInstruments.Activate()
               _frmAddInstruments.Focus()
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while add instruments form")
           End Try
       End Sub

       ''' <summary>
       ''' Same single-window pattern as the methods above: create if absent, restore if minimized,
       ''' then activate and focus.
       ''' </summary>
       Public Shared Sub OpenSettings()
           Try
			Dim _frmSettings As frmSettings = GetOpenWindow(GetType(frmSettings))
               If _frmSettings Is Nothing Then
                   _frmSettings = New frmSettings()
                   _frmSettings.Show()
               End If
               If _frmSettings.WindowState = WindowState.Minimized Then
                   _frmSettings.WindowState = WindowState.Normal
               End If
               _frmSettings.Activate()
               _frmSettings.Focus()
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open settings form" & ex.Message)
           End Try
       End Sub

       Public Shared Sub OpenLayoutManager()
           Try
			Dim _frmLayoutManager As frmLayoutManager = GetOpenWindow(GetType(frmLayoutManager))
               If _frmLayoutManager Is Nothing Then
                   _frmLayoutManager = New frmLayoutManager()
                   _frmLayoutManager.Show()
               End If
               If _frmLayoutManager.WindowState = WindowState.Minimized Then
                   _frmLayoutManager.WindowState = WindowState.Normal
               End If
               _frmLayoutManager.Activate()
               _frmLayoutManager.Focus()
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open layout manager: " & ex.Message)
           End Try
       End Sub

       ''' <summary>
       ''' No lookup is done, so each call opens another price difference window.
       ''' </summary>
       Public Shared Sub OpenPriceDifference()
           Try
               Dim _frmPriceDifference As New frmPriceDifference()
               _frmPriceDifference.Show()
               _frmPriceDifference.Activate()
               _frmPriceDifference.Focus()
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open priceDifference form" & ex.Message)
           End Try
       End Sub

       Public Shared Sub OpenTradingStatistic()
           Try
			Dim _frmTS As frmPosStat = GetOpenWindow(GetType(frmPosStat))
               If _frmTS Is Nothing Then
                   _frmTS = New frmPosStat()
                   _frmTS.Show()
               End If
               If _frmTS.WindowState = WindowState.Minimized Then
                   _frmTS.WindowState = WindowState.Normal
               End If
               _frmTS.Activate()
               _frmTS.Show()
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open trading statistic: " & ex.Message)
           End Try
       End Sub

       Public Shared Sub OpenTutorials()
           Try
               Dim _frmTutorials As frmTutorials = GetOpenWindow(GetType(frmTutorials))
               If _frmTutorials Is Nothing Then
                   _frmTutorials = New frmTutorials()
                   _frmTutorials.Show()
               End If
               If _frmTutorials.WindowState = WindowState.Minimized Then
                   _frmTutorials.WindowState = WindowState.Normal
               End If
               _frmTutorials.Activate()
               _frmTutorials.Focus()
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while creating tutorials window: " & ex.Message)
           End Try
       End Sub

       ''' <summary>
       ''' A Nothing position is ignored. An open window is switched to the new position through
       ''' ChangePosition rather than rebuilt.
       ''' </summary>
       Public Shared Sub OpenLSPWindow(position As clsPosition)
           If position IsNot Nothing Then
			Dim open As frmLSPos = GetOpenWindow(GetType(frmLSPos))
               Dim create As Boolean
               If open Is Nothing Then
                   open = New frmLSPos(position)
                   create = True
               Else
                   open.ChangePosition(position)
               End If
               If open IsNot Nothing Then
                   open.Show()
                   open.Activate()
                   ' Subscribers are notified only for a new window, and only after it has been
                   ' shown and activated.
                   If create Then
                       RaiseEvent WindowCreated(open)
                   End If
               End If
           End If
       End Sub

       ''' <summary>
       ''' Shows a modal dialog. Only for the two dont-show-again types is the ByRef flag handed to
       ''' ShowDialog_Extended, so only then can the dialog change the caller's variable. If
       ''' anything throws, the error is logged and OK is returned, so callers cannot tell a failure
       ''' from an OK answer.
       ''' </summary>
       Public Shared Function ShowDialogWindow(ByVal message As String, Optional ByVal title As String = "", Optional ByVal DialogType As DeltaDialogTypeEnum = DeltaDialogTypeEnum.MessageWindow, Optional ByRef dontShowAgainProperty As Boolean = False, Optional ownerName As String = "", Optional messageType As MessageTypeEnum = MessageTypeEnum.Info) As DeltaDialogResult
           Try
               Dim dialog As New frmDialogWindow(ownerName)
               dialog.customMessage = message
               dialog.Title = title
               dialog.DeltaDialogType = DialogType
               dialog.MessageType = messageType
               Dim frm As frmDialogWindow = dialog
               If (DialogType = DeltaDialogTypeEnum.YesNoDontShowAgain Or DialogType = DeltaDialogTypeEnum.MessageDontShowAgainWindow) Then
                   Return frm.ShowDialog_Extended(dontShowAgainProperty)
               Else
                   Return frm.ShowDialog_Extended()
               End If
           Catch ex As Exception
               WriteToErrorLog("DeltaFormManager.ShowDialogWindow error : " + ex.Message)
           End Try

           Return DeltaDialogResult.OK
       End Function

       Public Shared Sub OpenInstrumentStatistic(ByVal c As ChartWindow)
           ' The lookup runs before the Try, so an exception from it reaches the caller. The chart
           ' is attached on every call, whether the window is new or reused.
           Dim InstrumentStatistic As InstrumentStatistic = DeltaFormsManager.GetOpenWindow(GetType(InstrumentStatistic))
           Try
               If (InstrumentStatistic Is Nothing) Then
                   InstrumentStatistic = New InstrumentStatistic()
                   InstrumentStatistic.Show()
               End If
               InstrumentStatistic.Activate()
               InstrumentStatistic.Focus()
               InstrumentStatistic.AttachChart(c)
           Catch ex As Exception
               Util1.WriteToErrorLog("Error while open priceDifference form" + ex.Message)
           End Try
       End Sub


	''' <summary>
	''' Compares exact runtime types with Is, so a derived window type does not match. Returns the
	''' first match in Application.Current.Windows order, or Nothing. Callers pass a Type from
	''' GetType.
	''' </summary>
	Public Shared Function GetOpenWindow(WindowType As Object) As Window
		For Each win As Window In Application.Current.Windows
			If win.GetType() Is WindowType Then
				Return win
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Returns the first window whose Name equals WindowName, or Nothing if none matches.
	''' </summary>
	Public Shared Function GetOpenWindow(WindowName As String) As Window
		For Each win As Window In Application.Current.Windows
			If win.Name = WindowName Then
				Return win
			End If
		Next
		Return Nothing
	End Function
End Class
