''' <summary>
''' Declares enums for the login source, help topic numbers, the default sentiment choice and
''' message severity. Many Help members share a number, so turning a Help value back into a name
''' with ToString gives just one of the names with that value, and which one is not fixed.
''' </summary>
Public Enum LoginTypesEnum
    DT = 0
    FB = 1
    Twitter = 2
    Google = 3 'this way these values map to loginType values in exported cookie
End Enum

''' <summary>
''' Screens map onto shared topics, e.g. ClosePositionWindow, PositionsGrid and PosStatWindow all
''' equal 370, so comparing Help values tests the topic, not the screen.
''' </summary>
Public Enum Help
    Topics = 6
    ChartsAndGraphs = 6
    GetStarted = 10
    Pages_Application = 10
    Unnamed = 10
    LoginWindow = 40
    MainWindow = 136
    AccOperGrid = 100
    AccountsGrid = 100
    PositionsGrid = 370
    OrdersGrid = 290
    GATOrdersGrid = 153
    L2OrdersGrid = 105
    uc_NewsControl = 119
    NewsReaderWindow = 119
    QuoteDisplay = 260
    QuotesControl = 260
    WatchQuotesWindow = 140
    Chat = 10
    Chart = 102
    ChartDefault = 102

    ChangePasswordWindow = 136
    MyAccountWindow = 100
    ExportGraphic = 107
    AddInstrumentsWindow = 260
    AutoFuturesRolloverWindow = 136
    ClosePositionWindow = 370
    ConditionalOrderWindow = 116
    frmDeleteCache = 136
    PasswordResetWindow = 40
    GATOrderCancellationWindow = 153
    L2OrderCancellationWindow = 105
    Level2Window = 123
    Level2ChangeOrderWindow = 123
    Level2ExecOrdersWindow = 105
    LSPositionWindow = 421
    NewConditionalOrderWindow = 116
    NewOrderWindow = 250
    NewOrderReQuote = 250
    OrderCancellationWindow = 290
    PositionHistoryWindow = 109
    PriceActivityWindow = 260
    PriceDifferenceWindow = 136
    SettingsWindow = 136
    SignalsWindow = 122
    EditSignalWindow = 122
    WithdrawalWindow = 100
    PosStatWindow = 370
End Enum

Public Enum DefaultSentimentEnum
    AllClients = 0
    TopClients = 1
    AllPos = 2
    TopPos = 3
End Enum

Public Enum MessageTypeEnum
    Info = 0
    Question = 1
    Warning = 2
    WarningError = 3
    ''' <summary>
    ''' Error needs brackets because it is a Visual Basic keyword.
    ''' </summary>
    [Error] = 4
End Enum
