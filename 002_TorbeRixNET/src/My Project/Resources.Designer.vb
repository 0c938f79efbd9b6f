'------------------------------------------------------------------------------
' The strongly typed access to My Project\Resources.resx, in the form the Visual Basic
' resource designer gives it: My.Resources.X and My.Resources.Resources.X both reach a string.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TorbeRix.NET.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Activated() As String
            Get
                Return ResourceManager.GetString("Activated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AddCFDsInstruments() As String
            Get
                Return ResourceManager.GetString("AddCFDsInstruments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AddInstrOpenWarning() As String
            Get
                Return ResourceManager.GetString("AddInstrOpenWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AddInstruments() As String
            Get
                Return ResourceManager.GetString("AddInstruments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AllInstruments() As String
            Get
                Return ResourceManager.GetString("AllInstruments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Ask() As String
            Get
                Return ResourceManager.GetString("Ask", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Ask1() As String
            Get
                Return ResourceManager.GetString("Ask1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Autoscale() As String
            Get
                Return ResourceManager.GetString("Autoscale", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BetMode() As String
            Get
                Return ResourceManager.GetString("BetMode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Bid() As String
            Get
                Return ResourceManager.GetString("Bid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Bid1() As String
            Get
                Return ResourceManager.GetString("Bid1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BlueRed() As String
            Get
                Return ResourceManager.GetString("BlueRed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property btnActivate() As String
            Get
                Return ResourceManager.GetString("btnActivate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property btnDeActivate() As String
            Get
                Return ResourceManager.GetString("btnDeActivate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Buy() As String
            Get
                Return ResourceManager.GetString("Buy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CacheDeletedSuccessfully() As String
            Get
                Return ResourceManager.GetString("CacheDeletedSuccessfully", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cancelled() As String
            Get
                Return ResourceManager.GetString("Cancelled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CancelledByQuarara() As String
            Get
                Return ResourceManager.GetString("CancelledByQuarara", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CancelOrder() As String
            Get
                Return ResourceManager.GetString("CancelOrder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CantPaste() As String
            Get
                Return ResourceManager.GetString("CantPaste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChangePassword() As String
            Get
                Return ResourceManager.GetString("ChangePassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChartArea() As String
            Get
                Return ResourceManager.GetString("ChartArea", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChartAreas() As String
            Get
                Return ResourceManager.GetString("ChartAreas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChartCache() As String
            Get
                Return ResourceManager.GetString("ChartCache", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Classic() As String
            Get
                Return ResourceManager.GetString("Classic", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ClearCurrentLayoutsMessage() As String
            Get
                Return ResourceManager.GetString("ClearCurrentLayoutsMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Close() As String
            Get
                Return ResourceManager.GetString("Close", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property closed() As String
            Get
                Return ResourceManager.GetString("closed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Colours() As String
            Get
                Return ResourceManager.GetString("Colours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Confirmed() As String
            Get
                Return ResourceManager.GetString("Confirmed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cursor() As String
            Get
                Return ResourceManager.GetString("Cursor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CyanGreen() As String
            Get
                Return ResourceManager.GetString("CyanGreen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DarkBlue() As String
            Get
                Return ResourceManager.GetString("DarkBlue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DarkGreen() As String
            Get
                Return ResourceManager.GetString("DarkGreen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DatagridSettings() As String
            Get
                Return ResourceManager.GetString("DatagridSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day1() As String
            Get
                Return ResourceManager.GetString("Day1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Days1() As String
            Get
                Return ResourceManager.GetString("Days1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Deactivated() As String
            Get
                Return ResourceManager.GetString("Deactivated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Delete() As String
            Get
                Return ResourceManager.GetString("Delete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeleteCache() As String
            Get
                Return ResourceManager.GetString("DeleteCache", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeleteObject() As String
            Get
                Return ResourceManager.GetString("DeleteObject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeleteSchemeQuestion() As String
            Get
                Return ResourceManager.GetString("DeleteSchemeQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property demo() As String
            Get
                Return ResourceManager.GetString("demo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DislikeTradingRoom() As String
            Get
                Return ResourceManager.GetString("DislikeTradingRoom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DockingSettings() As String
            Get
                Return ResourceManager.GetString("DockingSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DonTShowThisMessage() As String
            Get
                Return ResourceManager.GetString("DonTShowThisMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DrawingPanel() As String
            Get
                Return ResourceManager.GetString("DrawingPanel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property entry() As String
            Get
                Return ResourceManager.GetString("entry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Environment2() As String
            Get
                Return ResourceManager.GetString("Environment2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorLoadingAddInstrumentsForm() As String
            Get
                Return ResourceManager.GetString("ErrorLoadingAddInstrumentsForm", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorLoadingPlatform() As String
            Get
                Return ResourceManager.GetString("ErrorLoadingPlatform", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Executed() As String
            Get
                Return ResourceManager.GetString("Executed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExitWarning() As String
            Get
                Return ResourceManager.GetString("ExitWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property File() As String
            Get
                Return ResourceManager.GetString("File", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ForgotPass() As String
            Get
                Return ResourceManager.GetString("ForgotPass", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ForgottenPassword() As String
            Get
                Return ResourceManager.GetString("ForgottenPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FormulaEditor() As String
            Get
                Return ResourceManager.GetString("FormulaEditor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Friday() As String
            Get
                Return ResourceManager.GetString("Friday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GeneralSettings() As String
            Get
                Return ResourceManager.GetString("GeneralSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GoToTheWebsite() As String
            Get
                Return ResourceManager.GetString("GoToTheWebsite", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GreenWhite() As String
            Get
                Return ResourceManager.GetString("GreenWhite", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GridX() As String
            Get
                Return ResourceManager.GetString("GridX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GridY() As String
            Get
                Return ResourceManager.GetString("GridY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Hours1() As String
            Get
                Return ResourceManager.GetString("Hours1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HPosCantClosePos() As String
            Get
                Return ResourceManager.GetString("HPosCantClosePos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncorrectCalculatedData() As String
            Get
                Return ResourceManager.GetString("IncorrectCalculatedData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncorrectData() As String
            Get
                Return ResourceManager.GetString("IncorrectData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IndicatorAreas() As String
            Get
                Return ResourceManager.GetString("IndicatorAreas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info() As String
            Get
                Return ResourceManager.GetString("Info", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InfoPanel() As String
            Get
                Return ResourceManager.GetString("InfoPanel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InstrumentNotFound() As String
            Get
                Return ResourceManager.GetString("InstrumentNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InstrumentNotTraded() As String
            Get
                Return ResourceManager.GetString("InstrumentNotTraded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Instruments() As String
            Get
                Return ResourceManager.GetString("Instruments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Interval() As String
            Get
                Return ResourceManager.GetString("Interval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IntervalDays() As String
            Get
                Return ResourceManager.GetString("IntervalDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IntervalHours() As String
            Get
                Return ResourceManager.GetString("IntervalHours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IntervalMinutes() As String
            Get
                Return ResourceManager.GetString("IntervalMinutes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property L2LimitPriceRestriction() As String
            Get
                Return ResourceManager.GetString("L2LimitPriceRestriction", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property L2MaxAllowedL2Windows() As String
            Get
                Return ResourceManager.GetString("L2MaxAllowedL2Windows", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property L2NotAuthorizedMessage() As String
            Get
                Return ResourceManager.GetString("L2NotAuthorizedMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property L2NotInitialized() As String
            Get
                Return ResourceManager.GetString("L2NotInitialized", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property language() As String
            Get
                Return ResourceManager.GetString("language", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LastDateOnly() As String
            Get
                Return ResourceManager.GetString("LastDateOnly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LastPositionPLChart() As String
            Get
                Return ResourceManager.GetString("LastPositionPLChart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LastScaleOnly() As String
            Get
                Return ResourceManager.GetString("LastScaleOnly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LastValuesOfIndicators() As String
            Get
                Return ResourceManager.GetString("LastValuesOfIndicators", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutEnterName() As String
            Get
                Return ResourceManager.GetString("LayoutEnterName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutOverwriteWarning() As String
            Get
                Return ResourceManager.GetString("LayoutOverwriteWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutRemoveWarning() As String
            Get
                Return ResourceManager.GetString("LayoutRemoveWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LikeTradingRoom() As String
            Get
                Return ResourceManager.GetString("LikeTradingRoom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Limit() As String
            Get
                Return ResourceManager.GetString("Limit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LimitStopPosition() As String
            Get
                Return ResourceManager.GetString("LimitStopPosition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LimitStopPosition1() As String
            Get
                Return ResourceManager.GetString("LimitStopPosition1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Line() As String
            Get
                Return ResourceManager.GetString("Line", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Linear1() As String
            Get
                Return ResourceManager.GetString("Linear1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property live() As String
            Get
                Return ResourceManager.GetString("live", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Log1() As String
            Get
                Return ResourceManager.GetString("Log1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property login() As String
            Get
                Return ResourceManager.GetString("login", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LoginTorbeRix() As String
            Get
                Return ResourceManager.GetString("LoginTorbeRix", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LogPosMergeWarning() As String
            Get
                Return ResourceManager.GetString("LogPosMergeWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LSPBoughtHeader() As String
            Get
                Return ResourceManager.GetString("LSPBoughtHeader", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LSPSoldHeader() As String
            Get
                Return ResourceManager.GetString("LSPSoldHeader", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Manual() As String
            Get
                Return ResourceManager.GetString("Manual", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MarketIsClosed() As String
            Get
                Return ResourceManager.GetString("MarketIsClosed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MarketIsClosedHoliday() As String
            Get
                Return ResourceManager.GetString("MarketIsClosedHoliday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MarketMooved() As String
            Get
                Return ResourceManager.GetString("MarketMooved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MaxCFDNumber() As String
            Get
                Return ResourceManager.GetString("MaxCFDNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MaxCondOrders() As String
            Get
                Return ResourceManager.GetString("MaxCondOrders", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Middle() As String
            Get
                Return ResourceManager.GetString("Middle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Minutes1() As String
            Get
                Return ResourceManager.GetString("Minutes1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Monday() As String
            Get
                Return ResourceManager.GetString("Monday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month1() As String
            Get
                Return ResourceManager.GetString("Month1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MoreOptions() As String
            Get
                Return ResourceManager.GetString("MoreOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property myMasterAccount_Title_Info() As String
            Get
                Return ResourceManager.GetString("myMasterAccount_Title_Info", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property myMasterClient_Title_Info() As String
            Get
                Return ResourceManager.GetString("myMasterClient_Title_Info", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewL2OrderWarning() As String
            Get
                Return ResourceManager.GetString("NewL2OrderWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrder() As String
            Get
                Return ResourceManager.GetString("NewOrder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderStatusMessage_Executed() As String
            Get
                Return ResourceManager.GetString("NewOrderStatusMessage_Executed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderStatusMessage_Limit() As String
            Get
                Return ResourceManager.GetString("NewOrderStatusMessage_Limit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderStatusMessage_NotExecuted() As String
            Get
                Return ResourceManager.GetString("NewOrderStatusMessage_NotExecuted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderStatusMessage_OCO() As String
            Get
                Return ResourceManager.GetString("NewOrderStatusMessage_OCO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderStatusMessage_Stop() As String
            Get
                Return ResourceManager.GetString("NewOrderStatusMessage_Stop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderWarning() As String
            Get
                Return ResourceManager.GetString("NewOrderWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewOrderWarningHashPos() As String
            Get
                Return ResourceManager.GetString("NewOrderWarningHashPos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoLong() As String
            Get
                Return ResourceManager.GetString("NoLong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoShrot() As String
            Get
                Return ResourceManager.GetString("NoShrot", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoSufficientFunds() As String
            Get
                Return ResourceManager.GetString("NoSufficientFunds", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NotEnoughMargin() As String
            Get
                Return ResourceManager.GetString("NotEnoughMargin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NotFound() As String
            Get
                Return ResourceManager.GetString("NotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ObjectProperties() As String
            Get
                Return ResourceManager.GetString("ObjectProperties", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ObjectsTree() As String
            Get
                Return ResourceManager.GetString("ObjectsTree", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OceanBlue() As String
            Get
                Return ResourceManager.GetString("OceanBlue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OCO() As String
            Get
                Return ResourceManager.GetString("OCO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Open() As String
            Get
                Return ResourceManager.GetString("Open", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpenDemoAccount() As String
            Get
                Return ResourceManager.GetString("OpenDemoAccount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpenDrawing() As String
            Get
                Return ResourceManager.GetString("OpenDrawing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpenLiveAccount() As String
            Get
                Return ResourceManager.GetString("OpenLiveAccount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpenSkin() As String
            Get
                Return ResourceManager.GetString("OpenSkin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Options() As String
            Get
                Return ResourceManager.GetString("Options", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OrderAlreadyCanceled() As String
            Get
                Return ResourceManager.GetString("OrderAlreadyCanceled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OrderCancelledByClient() As String
            Get
                Return ResourceManager.GetString("OrderCancelledByClient", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OrderID() As String
            Get
                Return ResourceManager.GetString("OrderID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OverlaidIndicatorsLastValueOnly() As String
            Get
                Return ResourceManager.GetString("OverlaidIndicatorsLastValueOnly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OverlayIndicators() As String
            Get
                Return ResourceManager.GetString("OverlayIndicators", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property password() As String
            Get
                Return ResourceManager.GetString("password", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PasswordNotChanged() As String
            Get
                Return ResourceManager.GetString("PasswordNotChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PasswordSuccessfullyChanged() As String
            Get
                Return ResourceManager.GetString("PasswordSuccessfullyChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Pips() As String
            Get
                Return ResourceManager.GetString("Pips", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PL() As String
            Get
                Return ResourceManager.GetString("PL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PLChart() As String
            Get
                Return ResourceManager.GetString("PLChart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PLInstrCurrTooltip() As String
            Get
                Return ResourceManager.GetString("PLInstrCurrTooltip", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PositionClosed() As String
            Get
                Return ResourceManager.GetString("PositionClosed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Positions() As String
            Get
                Return ResourceManager.GetString("Positions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PriceLineAsk() As String
            Get
                Return ResourceManager.GetString("PriceLineAsk", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PriceLineBid() As String
            Get
                Return ResourceManager.GetString("PriceLineBid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Print() As String
            Get
                Return ResourceManager.GetString("Print", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PrintPreviewCtrlP() As String
            Get
                Return ResourceManager.GetString("PrintPreviewCtrlP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Properties() As String
            Get
                Return ResourceManager.GetString("Properties", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QtyProvider() As String
            Get
                Return ResourceManager.GetString("QtyProvider", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReadySkins1() As String
            Get
                Return ResourceManager.GetString("ReadySkins1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RedBlack() As String
            Get
                Return ResourceManager.GetString("RedBlack", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RememberMe() As String
            Get
                Return ResourceManager.GetString("RememberMe", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RemoveCondOrder() As String
            Get
                Return ResourceManager.GetString("RemoveCondOrder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Requested() As String
            Get
                Return ResourceManager.GetString("Requested", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Saturday() As String
            Get
                Return ResourceManager.GetString("Saturday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveAsImage1() As String
            Get
                Return ResourceManager.GetString("SaveAsImage1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveDrawing() As String
            Get
                Return ResourceManager.GetString("SaveDrawing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveScreenshot() As String
            Get
                Return ResourceManager.GetString("SaveScreenshot", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveSkin() As String
            Get
                Return ResourceManager.GetString("SaveSkin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ScaleYLeft() As String
            Get
                Return ResourceManager.GetString("ScaleYLeft", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Scaling() As String
            Get
                Return ResourceManager.GetString("Scaling", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sell() As String
            Get
                Return ResourceManager.GetString("Sell", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Send() As String
            Get
                Return ResourceManager.GetString("Send", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SetColours() As String
            Get
                Return ResourceManager.GetString("SetColours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowToDate() As String
            Get
                Return ResourceManager.GetString("ShowToDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowToDate1() As String
            Get
                Return ResourceManager.GetString("ShowToDate1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SpeedBar() As String
            Get
                Return ResourceManager.GetString("SpeedBar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SquareRoot() As String
            Get
                Return ResourceManager.GetString("SquareRoot", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StopOrder() As String
            Get
                Return ResourceManager.GetString("StopOrder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Style() As String
            Get
                Return ResourceManager.GetString("Style", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sunday() As String
            Get
                Return ResourceManager.GetString("Sunday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tab1Header() As String
            Get
                Return ResourceManager.GetString("tab1Header", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tab2Header() As String
            Get
                Return ResourceManager.GetString("tab2Header", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tab3Header() As String
            Get
                Return ResourceManager.GetString("tab3Header", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tab4Header() As String
            Get
                Return ResourceManager.GetString("tab4Header", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Thursday() As String
            Get
                Return ResourceManager.GetString("Thursday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tick() As String
            Get
                Return ResourceManager.GetString("Tick", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tree() As String
            Get
                Return ResourceManager.GetString("Tree", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tuesday() As String
            Get
                Return ResourceManager.GetString("Tuesday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step1() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step10() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step10", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step1_1() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step2() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step3() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step4() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step5() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step6() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step7() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step8() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step8", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstOrder_Step9() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstOrder_Step9", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step0() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step0_1() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step0_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step1() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step2() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step3() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step4() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step5() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step5_1() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step5_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step6() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_FirstSteps_Step7() As String
            Get
                Return ResourceManager.GetString("Tutorial_FirstSteps_Step7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step0() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step1() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step2() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step3() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step4() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step5() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step6() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step7() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Tutorial_SetLSP_Step8() As String
            Get
                Return ResourceManager.GetString("Tutorial_SetLSP_Step8", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TutorialTypeAdvanced() As String
            Get
                Return ResourceManager.GetString("TutorialTypeAdvanced", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TutorialTypeAdvanced_1() As String
            Get
                Return ResourceManager.GetString("TutorialTypeAdvanced_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TutorialTypeFirstSteps() As String
            Get
                Return ResourceManager.GetString("TutorialTypeFirstSteps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TutorialTypeFirstSteps_1() As String
            Get
                Return ResourceManager.GetString("TutorialTypeFirstSteps_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TutorialTypeLSP() As String
            Get
                Return ResourceManager.GetString("TutorialTypeLSP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TutorialTypeLSP_1() As String
            Get
                Return ResourceManager.GetString("TutorialTypeLSP_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property txtAFR() As String
            Get
                Return ResourceManager.GetString("txtAFR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property txtAFRSB() As String
            Get
                Return ResourceManager.GetString("txtAFRSB", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property undefined() As String
            Get
                Return ResourceManager.GetString("undefined", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnDockChart() As String
            Get
                Return ResourceManager.GetString("UnDockChart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnexpectedError() As String
            Get
                Return ResourceManager.GetString("UnexpectedError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnknownInstrument() As String
            Get
                Return ResourceManager.GetString("UnknownInstrument", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnsavedCondOrders() As String
            Get
                Return ResourceManager.GetString("UnsavedCondOrders", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnsuccessfulLogin() As String
            Get
                Return ResourceManager.GetString("UnsuccessfulLogin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Username() As String
            Get
                Return ResourceManager.GetString("Username", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Value() As String
            Get
                Return ResourceManager.GetString("Value", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property View1() As String
            Get
                Return ResourceManager.GetString("View1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning() As String
            Get
                Return ResourceManager.GetString("Warning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Wednesday() As String
            Get
                Return ResourceManager.GetString("Wednesday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Week1() As String
            Get
                Return ResourceManager.GetString("Week1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WindowsSizePosSettings() As String
            Get
                Return ResourceManager.GetString("WindowsSizePosSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongCount() As String
            Get
                Return ResourceManager.GetString("WrongCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongIP() As String
            Get
                Return ResourceManager.GetString("WrongIP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongLimitPrice() As String
            Get
                Return ResourceManager.GetString("WrongLimitPrice", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongNoPermition() As String
            Get
                Return ResourceManager.GetString("WrongNoPermition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongNoPermitionToTrade() As String
            Get
                Return ResourceManager.GetString("WrongNoPermitionToTrade", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongPassword() As String
            Get
                Return ResourceManager.GetString("WrongPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongStake() As String
            Get
                Return ResourceManager.GetString("WrongStake", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongStopPrice() As String
            Get
                Return ResourceManager.GetString("WrongStopPrice", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongUser() As String
            Get
                Return ResourceManager.GetString("WrongUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property YScaleLeft() As String
            Get
                Return ResourceManager.GetString("YScaleLeft", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Zoom() As String
            Get
                Return ResourceManager.GetString("Zoom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ZoomControl() As String
            Get
                Return ResourceManager.GetString("ZoomControl", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
