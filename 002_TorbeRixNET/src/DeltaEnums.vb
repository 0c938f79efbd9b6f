''' <summary>
''' Quotes0 to Quotes3 take 0 to 3, so any value below Positions (4) is a quotes grid.
''' </summary>
Public Enum GridTypes
    Quotes0 = 0
    Quotes1 = 1
    Quotes2 = 2
    Quotes3 = 3
    Positions = 4
    Orders = 5
    L2Orders = 6
    GATOrders = 7
End Enum

''' <summary>
''' NoError is 0 and every failure is negative. -21 and -29 are unassigned, so a new code needs
''' a value no member already uses, or it cannot be told apart.
''' </summary>
Public Enum DTError
    NoError = 0
    InstrNotFound = -1 'showing an error
    ForexTradingNotAllowed = -2 'showing an error
    SharesTradingNotAllowed = -3 'showing an error
    MetalTradingNotAllowed = -4 'showing an error
    FuturesTradingNotAllowed = -5 'showing an error
    ZeroCount = -6 'showing an error
    FirstPriceNotSelected = -7 'ignoring the error
    SecondPriceNotSelected = -8 'ignoring the error
    WrongLimitPrice = -9 'showing an error
    WrongStopPrice = -10 'showing an error
    WrongPrices = -11 'showing an error
    ClosedMarket = -12 'showing an error
    BackgroundWorkerBusy = -13 'ignoring the error
    NoSufficientFunds = -14 'showing an error
    L2ModuleNotSet = -15 'showing an error
    L2InstrNotTradeable = -16 'showing an error
    L2TradingNotAllowed = -17 'showing an error
    L2MissingLPOffer = -18 'ignoring the error
    L2MissingAnyOffer = -19 'ignoring the error
    L2MissingBasePrice = -20 'ignoring the error
    L2WrongLimitPrice = -22 'showing an error
    L2QttyIsTooSmall = -23 'showing an error
    L2QttyIsInDivisble = -24 'showing an error
    L2OrderNotFound = -25 'showing an error
    L2OrderIsNotConfirmed = -26 'showing an error
    UnexpectedError = -27 'showing an error
    SessionInterrupted = -28 'showing an error
    SystemError = -30 'showing an error
    PositionNotFound = -31 'showing an error
    NoBidAskForInstrument = -32 'showing an error
    BadData = -33 'showing an error
    WrongTrailingStop = -34 'showing an error
    LSPChannelHold = -35 'ignoring the error
    UnknownLSPRequestId = -36 'showing an error
    UnknownBAParam = -37 'showing an error
    EmptyInstrDataObject = -38 'showing an error
    UnknownInstrCode = -39 'showing an error
    FeeParmNotFound = -40 'showing an error
    NoCrossFormula = -41 'showing an error
    ObjectNotSet = -42 'showing an error
    WrongTrailingStop1 = -43 'showing an error
    CloseHPos = - 44 'used to signal to close H-positions in case if one margin operation channel timed out whilst another has resolved.
    ToMoreTrStopsAreActivated = - 45 'More than 10 conditional orders are active.
    NoMoreData = -46 'Not possible to get history graph for the instrument.
    ServerError = -47 'Server failed to respond properly.
    ZeroRequestedPrice = -48
    NoInstrumentsReturned = -49
    ViewAccountPermissions = -50 'A user can't perform a new deposit/withdrawal/internal transfer
    MA_LessThanTotalUnitsQty = -51 'Margin amount < Total units quantity
    ServerCommandSyntaxError = -52
End Enum

''' <summary>
''' No member is 0, so an unassigned InstrumentKind variable holds a value outside the named
''' kinds.
''' </summary>
Public Enum InstrumentKind
    Shares = 1
    Majors = 2
    Indices = 3
    Crosses = 4
    Metals = 5
    Futures = 6
    CFD = 7
    LineCFD = 8
    FX = 9
    FX_MB = 10
    SPB = 11
    LineSPB = 12
    Oils = 13
    Indeces = Indices
End Enum

Public Enum L2Channels
    CHNL_L2AR = 0
    CHNL_L2GOR = 1
    CHNL_L2ISP = 2
    CHNL_L2UOR = 3
    CHNL_L2CNS = 4
End Enum

Public Enum NewOrderViewMode
    Normal = 0
    ConditionalOrder = 1
End Enum

''' <summary>
''' The sign gives direction and the magnitude gives emphasis. MarketClosed (-3) is also
''' negative, so a "&lt; 0" test catches it along with the down states.
''' </summary>
Public Enum QuotesVisualStates
    MarketClosed = -3
    DownHighlightBackground = -2
    DownHighlightText = -1
    Clear = 0
    UpHighlightText = 1
    UpHighlightBackground = 2
End Enum

Public Enum QuotesViews
    Normal = 0
    Extended = 1
    Extended2 = 2
    SpreadBetting = 3
End Enum

Public Enum PositionStatisticPeriod
    Day = 0
    Weekly = 1
    Monthly = 2
    Total = 3
End Enum

''' <summary>
''' Each H variant sits 5 above its plain one: EXEC_LIMIT 0 and EXEC_HLIMIT 5, EXEC_SP 4 and
''' EXEC_HSP 9.
''' </summary>
Public Enum NewOrd
    EXEC_LIMIT = 0
    EXEC_STOP = 1
    EXEC_OCO = 2
    EXEC_LP = 3
    EXEC_SP = 4
    EXEC_HLIMIT = 5
    EXEC_HSTOP = 6
    EXEC_HOCO = 7
    EXEC_HLP = 8
    EXEC_HSP = 9
    CLN_CANC_ORD = 10
    CANC_MRKT = 11
    EXEC_MRKT = 12

    CONF_LSOCO = 13
    CANC_LSOCO = 14
End Enum

''' <summary>
''' OrdStatus and WithdrawalStatus share names but not values (Executed is 3 here and 2 there),
''' so never convert one to the other by number.
''' </summary>
Public Enum OrdStatus
    NotSent = 0
    Requested = 1
    Confirmed = 2
    Executed = 3
    Cancelled = 4
    RequestForCancellation = 5
    RequestForExecution = 6
    NoQuotes = 7
End Enum


''' <summary>
''' Starts at 1, so the default 0 of an OrdType variable matches no member. In OrdValidity 0 is
''' eOdvUndef.
''' </summary>
Public Enum OrdType
    Market = 1
    Limit = 2
    Stop_ = 3
    OCO = 4
    eOrdRegularOrder = Market
End Enum

Public Enum OrdValidity
    eOdvUndef = 0
    Day = 1
    GTC = 2

End Enum

Public Enum WithdrawalStatus
    NotSent = 0
    Requested = 1
    Executed = 2
    Cancelled = 3
    RequestForCancellation = 4

End Enum


''' <summary>
''' The members after NO_ACT are distinct powers of two, so they combine as bit flags: CONF_LP
''' Or CANC_SP gives 33. Test a combined value with And, not equality.
''' </summary>
Public Enum LSP_REQ
    NO_ACT = 0
    CONF_LP = 1
    CONF_SP = 2
    CONF_LHP = 4
    CONF_SHP = 8
    CANC_LP = 16
    CANC_SP = 32
    CANC_LHP = 64
    CANC_SHP = 128
End Enum

Public Enum LSP_REQ_EXEC_STATUS
    NOT_SENT = 0
    SENT = 1
    TURBO_CHECKER_ON = 2
End Enum

Public Enum LSP_REQ_STATUS
    SENT_TO_DS = 0
    REQUESTED = 1
    CONFIRMED = 2
    CANCELLED = 3
    NOT_PROCESSED = 4
    LSP_ERROR = 5
    LSP_EXECUTED_ON_SERVER = 6
    CONF_SLIP = CONFIRMED
    MISSED_MARKET = CANCELLED
End Enum

''' <summary>
''' Powers of two that combine like LSP_REQ: LP Or TR_SP is 5.
''' </summary>
Public Enum ReqWhoLSP
    LP = 1
    SP = 2
    TR_SP = 4
End Enum

''' <summary>
''' No explicit values are set, so NewOrder is 0 and MarketMove is 1, and reordering the members
''' renumbers them.
''' </summary>
Public Enum NotifyMessageType
    NewOrder
    MarketMove
End Enum

''' <summary>
''' These are not bit flags despite 1, 2 and 4: NewL2Ordr (3) equals LSP Or NewOrdersData, so
''' compare members by equality.
''' </summary>
Public Enum TurboCheckType
    LSP = 1
    NewOrdersData = 2
    NewOrder = 4
    NewL2Ordr = 3
    NewGATOrdersData = 5
    L2CancelOrderCheck = 6
End Enum

Public Enum TutorialType
    FirstSteps = 0
    Advanced = 1
    LSP = 2
End Enum

Public Enum VideoTutorial
    Home = 0
    LSP = 1
    QuotesPanel = 2
    NewOrder = 3
    Charts = 4
    Positions = 5
End Enum

Public Enum ResourceHolderType
    Other = -1
    Background = 0
    BorderBrush = 1
    Foreground = 2
End Enum

Public Enum ResourceHolderCategory
    MainMenu = 1
    InfoPanel = 2
    LabelPresenter = 3
    MyAccounts = 4
    NewOrder = 5
    Docking = 6
    Quote = 7
    Window = 8
    Menu = 9
    Input = 10
    Button = 11
    CheckBox = 12
    ComboBox = 13
    Grid = 14
    PriceBox = 15
    ScrollBar = 16
    Tutorial = 17
    UpcomingEvent = 18
    ConditionalOrders = 19
    Z = 20
End Enum
