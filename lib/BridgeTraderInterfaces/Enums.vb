''' <summary>
''' Order types. Market, Stop, Limit and exercise (BT_ORDERTYPE_VOLCOND) are the codes
''' modBridgeTraderHelper.ToPositionType accepts (1, 2, 4 and 9); the program's order ticket offers
''' stop for position types 2, 3 and 7 and limit for 4, 5 and 8, which are what those codes give.
''' </summary>
Public Enum BridgeTraderOrderType
    BT_ORDERTYPE_UNDEFINED = -1
    PerOrder = 0
    Market = 1
    BT_ORDERTYPE_MARKET = 1
    [Stop] = 2
    Stop_Close = 3
    Limit = 4
    Cancelled = 5
    exercise = 9
    BT_ORDERTYPE_VOLCOND = 9
End Enum

''' <summary>
''' Time in force. The order ticket's names (market, gtc, eod, gtw) share the values of the codes
''' modBridgeTraderHelper.ToPositionType pairs with its position types (DAY, IOC, OPG, GTC).
''' </summary>
Public Enum BridgeTraderTimeInForce
    Day = 0
    market = 0
    BT_TIMEINFORCE_DAY = 0
    gtc = 1
    BT_TIMEINFORCE_IOC = 1
    eod = 2
    BT_TIMEINFORCE_OPG = 2
    gtw = 3
    BT_TIMEINFORCE_GTC = 3
    BT_TIMEINFORCE_MOC = 4
End Enum

''' <summary>The side of an order. The Buy button trades at the ask, the Sell button at the bid.</summary>
Public Enum BridgeTraderBuyIndicator
    NONE = 0
    Buy = 1
    ask = 1
    Sell = 2
    bid = 2
End Enum

Public Enum BridgeTraderOptionType
    [Call] = 0
    Put = 1
End Enum

''' <summary>Position type codes (1 to 12) of the report rows and of the order request.</summary>
Public Enum BridgeTraderPositionType
    MarketDay = 1
    StopIoc = 2
    StopOpg = 3
    LimitIoc = 4
    LimitOpg = 5
    MarketOnClose = 6
    StopGtc = 7
    LimitGtc = 8
    ExerciseIoc = 9
    ExerciseDay = 10
    ExerciseOpg = 11
    ExerciseGtc = 12
End Enum

''' <summary>
''' Report date coverages. The four *DateCoverageAvailable names are the report list's coverage
''' flags for date, month, year and inception to date, so they share those values.
''' </summary>
Public Enum BridgeTraderReportCoverages
    TODAY = 1
    Daily = 1
    UserDateCoverageAvailable = 1
    MONTH = 2
    OfficeDateCoverageAvailable = 2
    YEAR = 3
    CompanyDateCoverageAvailable = 3
    ITD = 4
    EntireDateCoverageAvailable = 4
    BT_REPORTCOVERAGES_INTENT = 5
    BT_REPORTCOVERAGES_LEG_INTENT = 6
    BT_REPORTCOVERAGES_FULL_CHAIN = 7
    BT_REPORTCOVERAGES_MARKETDATA = 8
    BT_REPORTCOVERAGES_FUNDAMENTALDATA = 9
End Enum

Public Enum BridgeTraderReportFormats
    XML = 0
End Enum

''' <summary>Person types; the administrator is the dealer.</summary>
Public Enum BridgeTraderPersonTypes
    Dealer = 0
    PersonTypeAdministrator = 0
    Customer = 1
    Office = 2
    Clerk = 3
    Trader = 4
    Brokerage = 5
    BrokerCustomer = 6
    Institution = 7
End Enum

Public Enum BridgeTraderTraderTypes
    TraderTypeDealer = 0
    TraderTypeEquity = 1
End Enum

Public Enum BridgeTraderAppVersionType
    ProTrader = 0
End Enum

''' <summary>Transaction types of a position (txn_type): 0 spot, 1 option.</summary>
Public Enum BridgeTraderTxnTypes
    FXSpot = 0
    Spot = 0
    FXOption = 1
    [Option] = 1
End Enum

Public Enum BridgeTraderServerEvents
    ServerReconnected = 0
    CloseApp = 1
    RestartApp = 2
End Enum

''' <summary>ABook positions are covered with a liquidity provider, BBook positions are not.</summary>
Public Enum BridgeTraderBookType
    ABook = 0
    BBook = 1
End Enum

Public Enum BridgeTraderCommissionType
    Spot = 0
    [Option] = 1
End Enum

''' <summary>Processing states an order result reports besides its fill state.</summary>
Public Enum BridgeTraderProcessIndicator
    None = 0
    PriceChange = 7
    UnMatchedCash = 8
End Enum

''' <summary>The strategy of a multi-leg option order.</summary>
Public Enum OptionStrategies
    Custom = 0
End Enum

''' <summary>The state of a liquidity provider's quote.</summary>
Public Enum QuoteStatus
    Unknown = 0
End Enum
