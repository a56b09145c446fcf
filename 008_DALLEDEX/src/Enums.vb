' The trading enums shared by every part. Names that mean one thing share one value.

Public Enum BuySell
    ''' <summary>
    ''' Buy and Sell are +1 and -1, so negating the value turns one into the other, and the numbers
    ''' match Bid and Offer in BidOffer.
    ''' </summary>
    Buy = 1
    Sell = -1
    Undefined = 0
    ''' <summary>
    ''' Every name from Na to NULL equals Undefined (0), so they all compare equal; for a value
    ''' shared by several names, Enum.GetName and ToString may return any one of them.
    ''' </summary>
    Na = Undefined
    None = Undefined
    Unknown = Undefined
    noneselected = Undefined
    Neutral = Undefined
    NotSpecified = Undefined
    NULL = Undefined
    ''' <summary>
    ''' BOT is 1, so BuySell.BOT = BuySell.Buy is True.
    ''' </summary>
    BOT = Buy
End Enum

''' <summary>
''' Bid and Offer use the same +1 and -1 as Buy and Sell, so a cast between the two enums maps Buy
''' to Bid and Sell to Offer.
''' </summary>
Public Enum BidOffer
    Bid = 1
    Offer = -1
    None = 0
    ''' <summary>
    ''' Ask is Offer (-1), not a value of its own, and Unknown and Empty both equal None (0).
    ''' </summary>
    Ask = Offer
    Unknown = None
    Empty = None
End Enum

Public Enum MarketMode
    ''' <summary>
    ''' Unknown is 0, so a MarketMode that was never assigned reads as Unknown, which is also None,
    ''' NoMode and Undefined.
    ''' </summary>
    Unknown = 0
    Open = 1
    Closed = 2
    PreOpen = 3
    Expired = 4
    Suspended = 5
    Rejected = 6
    Trading = 7
    Normal = 8
    BeforeOrders = 9
    PreClose = 10
    CallAuction = 11
    CAT_CallAuction = 12
    CAT_Open = 13
    AFTMKT = 14
    CAT_Closed = 15
    SuspendForNews = 16
    TAOP = 17
    Halt_LULD = 18
    Blank = 19
    Crossing = 20
    Guaranteed = 21
    NoOverlay = 22
    Lockable = 23
    Inverted = 24
    Choice = 25
    Implied = 26
    Holding = 27
    Halted = 28
    Auction = 29
    Unmatched = 30
    HonorAfterClose = 31
    DelayedState = 32
    Active = 33
    Delisted = 34
    NoCancel = 35
    Expiry = 36
    OpenOrCrossed = 37
    PreCross = 38
    Crossed = 39
    MOOP1 = 40
    MOOP2 = 41
    FinalSettlement = 42
    [Default] = 43
    Limited = 44
    Unlisted = 45
    Idle = 46
    Quoted = 47
    OpenClearing = 48
    ''' <summary>
    ''' From here the names alias earlier values: None, NoMode and Undefined are 0, NormalOpen is 1,
    ''' and Close and NormalClosed are 2. Parsing any of them gives the same value.
    ''' </summary>
    None = Unknown
    NoMode = Unknown
    Close = Closed
    Undefined = Unknown
    NormalOpen = Open
    NormalClosed = Closed
End Enum

Public Enum ContractType
    Undefined = 0
    [Call] = 2
    Put = 3
    [Option] = 4
    ''' <summary>
    ''' Future is 1 even though it is declared after Option, and OOF (11) comes before 5 to 10, so
    ''' Enum.GetValues, which sorts by value, lists the members in a different order than the source
    ''' does.
    ''' </summary>
    Future = 1
    OOF = 11
    Synthetic = 5
    Index = 6
    Spread = 7
    FutureOptions = 8
    WeeklyOptions = 9
    Spreadsheet = 10
    InterCommodityEFP = 12
    VanillaOption = 13
    AmericanOption = 14
    AsianOption = 15
    MidcurveFuture = 16
    OutrightSpot = 17
    OutrightFuture = 18
    OutrightPhysical = 19
    All = 20
    Spreader = 21
    FutureOutright = 22
    Strategy = 23
    Stock = 24
    Native = 25
    MidCurve = 26
    AmericanPut = 27
    EuropeanPut = 28
    AmericanCall = 29
    EuropeanCall = 30
    FlexOptions = 31
    QuantoOption = 32
    ' A market list's wildcard (012 MarketList), under the name the contracts make their lists with.
    Any = Undefined
    ''' <summary>
    ''' No member has the value 33, because QuantoOption is 32, Any is 0 and Standard starts again
    ''' at 34; casting 33 to ContractType gives an unnamed value whose ToString is "33".
    ''' </summary>
    Standard = 34
    Expired = 35
    BlockFutureOption = 36
    MiniOption = 37
    Warrant = 38
    BasisFuture = 39
    UnderlyingFuture = 40
    Combo = 41
    Basket = 42
    Combination = 43
    Custom = 44
    ''' <summary>
    ''' Options is Option (4), FutureOption and OptionOnFuture are OOF (11), CallOption is Call (2),
    ''' Futures is Future (1), PutOption is Put (3) and NotDefined is Undefined (0).
    ''' </summary>
    Options = [Option]
    FutureOption = OOF
    CallOption = [Call]
    Futures = Future
    PutOption = Put
    NotDefined = Undefined
    OptionOnFuture = OOF
End Enum

Public Enum StrategyType
    ''' <summary>
    ''' None is 0 and is shared by Single, Unknown and Undefined, so a StrategyType that was never
    ''' set reads as all four.
    ''' </summary>
    None = 0
    Outright = 1
    CalendarSpread = 2
    IntercommoditySpread = 3
    ''' <summary>
    ''' Single sits where 4 would fall, but its value is 0, so no member has the value 4; Butterfly
    ''' is 5.
    ''' </summary>
    [Single] = None
    Butterfly = 5
    Pack = 6
    Bundle = 7
    CondorSpread = 8
    Crush = 9
    DoubleCalendarSpread = 10
    Spread = 11
    Combo = 12
    Horizontal = 13
    PackBundle = 14
    Independent = 15
    OptionSimulation = 16
    OutrightCombination = 17
    Strip = 18
    Pleiades = 19
    MiniStrip = 20
    MidcurveRecurringStrip = 21
    StripCombination = 22
    Month_vs_Pack = 23
    MidcurveBundle = 24
    PackCombination = 25
    BundleCombination = 26
    PackButterfly = 27
    ''' <summary>
    ''' Any here is 28, a value of its own, unlike ContractType.Any, which is 0.
    ''' </summary>
    Any = 28
    OutrightFuture = 29
    AllStrategy = 30
    Crack = 31
    UDS = 32
    ReverseCalendar = 33
    IntraCommodity = 34
    SyntheticDoubleUpVertical = 35
    MarketVsPack = 36
    BuySellTypeNormal = 37
    UnitedStrip = 38
    IntraCommodityStrip = 39
    NormalSpread = 40
    ReverseSpread = 41
    TradableRatioSpread = 42
    DoubleBox = 43
    MovePack = 44
    Bstrip = 45
    Ustrip = 46
    ICStrip = 47
    Unknown = None
    ''' <summary>
    ''' ButterflySpread and Butterflies are 5, Calendar is 2 and DoubleCalendar is 10.
    ''' </summary>
    ButterflySpread = Butterfly
    Butterflies = Butterfly
    Undefined = None
    Calendar = CalendarSpread
    DoubleCalendar = DoubleCalendarSpread
End Enum

Public Enum DepthBuffer
    ''' <summary>
    ''' Each name has its own value from 0 to 46 and there are no aliases, so every value maps back
    ''' to exactly one name.
    ''' </summary>
    None = 0
    DefaultPricePreferenceChanged = 1
    Cumulative = 2
    Imbalance = 3
    Level2Only = 4
    OneTick = 5
    ChartDepth = 6
    Market = 7
    FiveHundredMilliseconds = 8
    Book_Trades = 9
    Realtime = 10
    OneSecond = 11
    Delayed = 12
    BookImplied_TradesAggregated = 13
    Top_Book_Trades = 14
    TradeHistory = 15
    TradeVolume = 16
    Top3 = 17
    OneLevelTOB = 18
    Buffer0 = 19
    Imbalance2 = 20
    SmartTrade = 21
    base = 22
    Full_BookImplied_TradesAggregated = 23
    All_BookImplied_Trades = 24
    Top_BookImplied_Trades = 25
    Full_BookImplied_TradesTickByTick = 26
    ChangeL1 = 27
    ChangeL2 = 28
    Trades = 29
    Level2 = 30
    Top10 = 31
    Off = 32
    Unsubscribed = 33
    Smart = 34
    B2500 = 35
    SlowSmart = 36
    MarketEvents = 37
    Automatic = 38
    NoSubscription = 39
    Buffer10Ms = 40
    Buffer20Ms = 41
    Buffer5Ms = 42
    Buffer50Ms = 43
    Five = 44
    FastTrade = 45
    SlowTrade = 46
End Enum

Public Enum DepthLevels
    ''' <summary>
    ''' There are only five distinct values: None (0), Level1 (1), Level2 (2), All (3) and B10OL10
    ''' (4).
    ''' </summary>
    None = 0
    Level1 = 1
    Level2 = 2
    All = 3
    B10OL10 = 4
    ''' <summary>
    ''' L1, One, BestOnly, Best, oneentry and Top all equal Level1; Ten, Best10, tenentries and
    ''' Depth10 equal Level2; DLAll equals All.
    ''' </summary>
    L1 = Level1
    One = Level1
    BestOnly = Level1
    Best = Level1
    Ten = Level2
    oneentry = Level1
    Top = Level1
    Best10 = Level2
    tenentries = Level2
    DLAll = All
    Depth10 = Level2
End Enum

Public Enum TimeType
    ''' <summary>
    ''' Day is 0, so an unset TimeType reads as Day; None is 11, so a default value never equals
    ''' TimeType.None.
    ''' </summary>
    Day = 0
    GoodTillCancel = 1
    Normal = 2
    Good = 3
    CompleteVolume = 4
    Immediate = 5
    MarketOnOpen = 6
    ImmediateAndCancel = 7
    NA = 8
    MarketOnClose = 9
    CancelNoAdjust = 10
    None = 11
    ''' <summary>
    ''' Today and Session_DAY are Day (0); GoodTillCancelled, GTC, Session_GTC and TillCancelled are
    ''' GoodTillCancel (1); MarketOpen is MarketOnOpen (6); ImmediateCancel and
    ''' FillImmediately_FillCancel are ImmediateAndCancel (7).
    ''' </summary>
    Today = Day
    GoodTillCancelled = GoodTillCancel
    ImmediateCancel = ImmediateAndCancel
    MarketOpen = MarketOnOpen
    GTC = GoodTillCancel
    Session_DAY = Day
    Session_GTC = GoodTillCancel
    FillImmediately_FillCancel = ImmediateAndCancel
    TillCancelled = GoodTillCancel
End Enum

Public Enum ActivationType
    ''' <summary>
    ''' Immediate is 0 and None aliases it, while Unknown (19) and Undefined (39) are separate
    ''' non-zero values, so a default ActivationType equals None but not Undefined.
    ''' </summary>
    Immediate = 0
    Queue = 1
    Hold = 2
    AtMarketPriceAbove = 3
    AtTime = 4
    AtMarketPriceBelow = 5
    TradeAtAbove = 6
    TradeAtBelow = 7
    ActiveToday = 8
    LimitOrMarketToday = 9
    OrCancelToday = 10
    PrioritySticky = 11
    AtTimeOrCancel = 12
    Held = 13
    Triggered = 14
    Conditional = 15
    Delayed = 16
    IfTouched = 17
    AtMarketMode = 18
    Unknown = 19
    MarketActivate = 20
    MarketAmend = 21
    OrderActivate = 22
    OrderAmend = 23
    StopEntry = 24
    StopAmend = 25
    StopLoss = 26
    StopLossAmend = 27
    BaseStopEntry = 28
    BaseStopAmend = 29
    BaseStopLoss = 30
    BaseStopLossAmend = 31
    [Stop] = 32
    MarketIfTouched = 33
    Contingent = 34
    StopActivate = 35
    MarketMode = 36
    TimeInterval = 37
    TimeOfDayRange = 38
    Undefined = 39
    Working = 40
    AtMarket = 41
    None = Immediate
    ''' <summary>
    ''' Time is AtTime (4).
    ''' </summary>
    Time = AtTime
End Enum

Public Enum OrderStatus
    ''' <summary>
    ''' None is 0; Completed aliases Finished (10), OrderRejected aliases Rejected (3) and
    ''' OrderCancelled aliases Cancelled (9).
    ''' </summary>
    None = 0
    Working = 1
    Held = 2
    Rejected = 3
    Open = 4
    Submitting = 5
    Inactive = 6
    Released = 7
    Filled = 8
    Cancelled = 9
    Finished = 10
    Closed = 11
    Pending = 12
    AwaitingSubmit = 13
    Deleted = 14
    Initialised = 15
    Active = 16
    PartiallyFilled = 17
    WorkingAtExchange = 18
    OrderSubmitted = 19
    Completed = Finished
    OrderRejected = Rejected
    OrderCancelled = Cancelled
End Enum

Public Enum PriceType
    ''' <summary>
    ''' Limit is 0, so an unset PriceType reads as Limit. Undefined (11), None (15), Unknown (17),
    ''' NA (20) and NotSpecified (23) are all different non-zero values and never compare equal.
    ''' </summary>
    Limit = 0
    Market = 1
    StopLimit = 2
    Hit = 3
    Join = 4
    StopSameLimit = 5
    MarketIfTouched = 6
    RFQ = 7
    StopSyntheticLimit = 8
    Flatten = 9
    StopMarket = 10
    Undefined = 11
    BackOfficePosition = 12
    Iceberg = 13
    UserHit = 14
    None = 15
    PriorDayPosition = 16
    Unknown = 17
    Pegged = 18
    Combination = 19
    NA = 20
    Pit = 21
    CCTS = 22
    NotSpecified = 23
    PitPriceType = 24
    TrailingStop = 25
    GTX = 26
    PitTrade = 27
    UserCross = 28
    PullWorkingOrder = 29
    ATS = 30
    CircuitBreaker = 31
    StopBracket = 32
    OvernightPosition = 33
    ImportedTradeTemp = 34
    BackOfficeCash = 35
    OverNight = 36
    Import = 37
    MarketLimit = 38
    SynSL = 39
    Trailing = 40
    QuoteAtClose = 41
    StopClose = 42
    TrailingLimit = 43
    TrailingStopMarket = 44
    FarTouch = 45
    NearTouch = 46
    Last = 47
    Maximum = 48
    FarPrice = 49
    NearPrice = 50
    Close = 51
    ExerciseReq = 52
    PriceThreshold = 53
    Trail = 54
    MarketOnClose = 55
    MarketOnOpen = 56
    ''' <summary>
    ''' Stop and StopOrder are StopMarket (10), not StopLimit; MIT is MarketIfTouched (6),
    ''' StopLimitOrder is StopLimit (2) and MarketOrder is Market (1).
    ''' </summary>
    [Stop] = StopMarket
    MIT = MarketIfTouched
    StopLimitOrder = StopLimit
    MarketOrder = Market
    StopOrder = StopMarket
End Enum

Public Enum OrderLink
    ''' <summary>
    ''' None is 0 and Undefined aliases it; OCO aliases OrderCancelsOrder (2), while OCO_TICKET (5)
    ''' and LOOCO (21) are values of their own.
    ''' </summary>
    None = 0
    AutoOCO = 1
    OrderCancelsOrder = 2
    ASO = 3
    AutoLiq = 4
    OCO_TICKET = 5
    OcoDependent = 6
    OtoFollow = 7
    OtoParent = 8
    OtoCoc = 9
    NonStandardAutoOCO = 10
    NonStandardAutoOCOm = 11
    PrimeAutoOCO = 12
    Spark = 13
    Market = 14
    Spark2 = 15
    Spark_Other = 16
    Group = 17
    Link = 18
    Cancel = 19
    Close = 20
    LOOCO = 21
    OCO = OrderCancelsOrder
    Undefined = None
End Enum

Public Enum OrderSendResult
    ''' <summary>
    ''' Success is 0, so a zero-initialised OrderSendResult reads as Success; Successfull, OK and
    ''' Successful all equal it.
    ''' </summary>
    Success = 0
    NotSent = 1
    Sent = 2
    ErrorUnknown = 3
    NoChanges = 4
    Failed = 5
    Complete = 6
    NotAllowedByAPI = 7
    Queued = 8
    Disconnected = 9
    Submitted = 10
    SentPendingNotification = 11
    ErrorInvalidValue = 12
    Disabled = 13
    ServerError = 14
    Accepted = 15
    Submit = 16
    FailureHost = 17
    Successfull = Success
    OK = Success
    Successful = Success
End Enum

Public Enum MarketType
    ''' <summary>
    ''' The values run from 0 to 11 with no aliases, and None (0) is the default.
    ''' </summary>
    None = 0
    Real = 1
    Synthetic = 2
    Cash = 3
    Spreadsheet = 4
    Future = 5
    Product = 6
    t4 = 7
    OnServer = 8
    Standard = 9
    Outright = 10
    Spread = 11
End Enum

Public Enum OrderSource
    ''' <summary>
    ''' Unknown is 0 and is the default; the values run to 10 with no aliases.
    ''' </summary>
    Unknown = 0
    OptionBoard = 1
    Order_Board = 2
    OptionSheet = 3
    Screen = 4
    SpreadMatrix = 5
    T4Screen = 6
    OptsAnalyzer = 7
    ScreenRight = 8
    Chart = 9
    Strategy = 10
End Enum

Public Enum OrderSourceMethod
    ''' <summary>
    ''' None aliases Unknown (0), so a default OrderSourceMethod matches both names.
    ''' </summary>
    Unknown = 0
    Keyboard = 1
    MouseClick = 2
    Implicit_Automation = 3
    OrderTicket = 4
    Mouse = 5
    RFQMenu = 6
    RightClick = 7
    Order = 8
    PriceLadder = 9
    Strategy = 10
    None = Unknown
End Enum

Public Enum OpenClose
    ''' <summary>
    ''' There are only two values: 0, named Undefined, None, Unspecified, Unknown and Default, and
    ''' 1, IsNotApplicable.
    ''' </summary>
    Undefined = 0
    IsNotApplicable = 1
    None = Undefined
    Unspecified = Undefined
    Unknown = Undefined
    [Default] = Undefined
End Enum

Public Enum ImpliedPriceType
    ''' <summary>
    ''' The values run from 0 to 17 with no aliases, and None (0) is the default.
    ''' </summary>
    None = 0
    All = 1
    Original = 2
    ShowOutOfTriangleImplieds = 3
    NotImplied = 4
    DisplayNone = 5
    DisplayImplied = 6
    Corrected = 7
    Uncorrected = 8
    Unspecified = 9
    FromImpliedAsk = 10
    FromImpliedBid = 11
    RawImplied = 12
    Implied = 13
    German = 14
    OutrightOnly = 15
    ShowAllImplieds = 16
    Outright = 17
End Enum

Public Enum MarketDataType
    ''' <summary>
    ''' None (0) is the default; the values run to 7 with no aliases.
    ''' </summary>
    None = 0
    Delayed = 1
    Permissioned = 2
    Prototype = 3
    RealTime = 4
    NoMarketData = 5
    eSignal = 6
    Simulated = 7
End Enum

Public Enum AccountMode
    ''' <summary>
    ''' Default is 5, not 0, so an unset AccountMode reads as Unknown and not as Default.
    ''' </summary>
    Unknown = 0
    Test = 1
    Clearing = 2
    Provisional = 3
    ClearingOnly = 4
    [Default] = 5
    AutoLiquidation = 6
    Demo = 7
    ByMarket = 8
End Enum

Public Enum AccountStatus
    ''' <summary>
    ''' NoStatus is 0, so an unset status is NoStatus rather than Unrestricted (7).
    ''' </summary>
    NoStatus = 0
    No_trading = 1
    Archived = 2
    Reporting = 3
    WaitingForPrices = 4
    Buy_restr = 5
    Sell_restr = 6
    Unrestricted = 7
End Enum

Public Enum AccountEnabled
    ''' <summary>
    ''' Disabled is 0, so an unset AccountEnabled reads as Disabled, which is also Off; On equals
    ''' Enabled (1).
    ''' </summary>
    Disabled = 0
    Enabled = 1
    [On] = Enabled
    Off = Disabled
End Enum

Public Enum AccountMarginType
    None = 0
    XL = 1
End Enum

Public Enum PrimaryUserType
    ''' <summary>
    ''' False is 0 and True is 1, while Primary is a third value, 2; Yes and No alias True and
    ''' False.
    ''' </summary>
    [False] = 0
    [True] = 1
    Primary = 2
    Yes = [True]
    No = [False]
End Enum

Public Enum ApplicationType
    ''' <summary>
    ''' Unassigned (0) is the default; the values run to 7 with no aliases.
    ''' </summary>
    Unassigned = 0
    Spreader = 1
    T4Spreader = 2
    SpreaderPlugin = 3
    OrderManager = 4
    STS = 5
    Human = 6
    API = 7
End Enum

''' <summary>
''' This enum and the other one-member enums below hold only a single 0 name, so any other number
''' cast to them has no name.
''' </summary>
Public Enum BillingFee
    None = 0
End Enum

Public Enum MasterType
    None = 0
End Enum

Public Enum ContractRiskStatus
    Unknown = 0
End Enum

Public Enum ExpirationDateType
    ''' <summary>
    ''' Default is 0, so an unset ExpirationDateType reads as Default.
    ''' </summary>
    [Default] = 0
    LastTradingDate = 1
    Overnight = 2
    SettlementDate = 3
End Enum

Public Enum MarketFlags2
    None = 0
End Enum

''' <summary>
''' None (0) is the default; the values run to 5 with no aliases.
''' </summary>
Public Enum ATSRegulatoryIDType
    None = 0
    SA078 = 1
    NonAtsExchange = 2
    ATSRegulatoryIDTypeCME = 3
    FAK = 4
    CLPSubmodel10 = 5
End Enum

Public Enum AutoPullType
    ''' <summary>
    ''' None (0) is the default, and Master and User are 1 and 2.
    ''' </summary>
    None = 0
    Master = 1
    User = 2
End Enum

Public Enum CategoryType
    Undefined = 0
End Enum

Public Enum TradeDateType
    Current = 0
End Enum

Public Enum ExchangeMarketDataType
    None = 0
End Enum

Public Enum ChartDataType
    ''' <summary>
    ''' Each name has its own value from 0 to 17, with no aliases.
    ''' </summary>
    None = 0
    Intraday = 1
    Trade = 2
    Intraday1 = 3
    Daily = 4
    OneDayBar = 5
    Intraday15 = 6
    IntradayHourly = 7
    All = 8
    OneSecondBar = 9
    OneMinuteBar = 10
    Profile = 11
    Price = 12
    HighResDaily = 13
    Trades = 14
    HistoricalData = 15
    ProfileData = 16
    OneHourBar = 17
End Enum

Public Enum ChartDataRequestApplication
    ''' <summary>
    ''' Konstructor is 0, so an unset ChartDataRequestApplication reads as Konstructor.
    ''' </summary>
    Konstructor = 0
    Trade = 1
    TheoreticalPricing = 2
    Chart = 3
    Profile = 4
    OptionHistory = 5
End Enum

Public Enum ChartDataRequestStatus
    ''' <summary>
    ''' Pending is 0, so an unset status reads as Pending. ErrorFinished and Error alias Failed (1),
    ''' Success and Completed alias Complete (2), and InProgress aliases Processing (3).
    ''' </summary>
    Pending = 0
    Failed = 1
    Complete = 2
    Processing = 3
    NotComplete = 4
    ErrorFinished = Failed
    Success = Complete
    [Error] = Failed
    Completed = Complete
    InProgress = Processing
End Enum

Public Enum ChartDataChange
    ''' <summary>
    ''' The values run from 0 to 24 in order; after that TimeAndSales aliases Trade (1) and RFQ is
    ''' 26, so no member has the value 25.
    ''' </summary>
    Unknown = 0
    Trade = 1
    OpenInterest = 2
    Settlement = 3
    TPO = 4
    Mode = 5
    MarketID = 6
    MarketMode = 7
    Bar = 8
    BidOffer = 9
    ClosingPrice = 10
    SettlementHeldPrice = 11
    ClearedVolume = 12
    VWAPrice = 13
    TimePriceOpportunity = 14
    TradeVolume = 15
    TradeBar = 16
    FinishTradeDate = 17
    LastTradeBar = 18
    OpenMoreInfo = 19
    MarketDefinition = 20
    [Lib] = 21
    CompleteDay = 22
    TradeDate = 23
    TimeSlice = 24
    TimeAndSales = Trade
    RFQ = 26
End Enum

Public Enum ChartDataFormat
    ''' <summary>
    ''' Text is 0 and is the default; Binary aliases Bin (2).
    ''' </summary>
    Text = 0
    DB3 = 1
    Bin = 2
    T4ConsolidatedChartData = 3
    CSV = 4
    Binary = Bin
End Enum

Public Enum ContractMonths
    ''' <summary>
    ''' May is declared first, but the values follow the calendar, 1 for January to 12 for December,
    ''' so a DateTime.Month value casts straight to its member; Any is 0, and the three-letter names
    ''' alias the full ones.
    ''' </summary>
    May = 5
    January = 1
    February = 2
    March = 3
    April = 4
    June = 6
    July = 7
    August = 8
    September = 9
    October = 10
    November = 11
    December = 12
    Any = 0
    Jan = January
    Feb = February
    Mar = March
    Apr = April
    Jun = June
    Jul = July
    Aug = August
    Sep = September
    Oct = October
    Nov = November
    Dec = December
End Enum

Public Enum PriceDisplayOption
    ''' <summary>
    ''' StandardFormat (0) is the default.
    ''' </summary>
    StandardFormat = 0
    ShowSign = 1
    WithPlusMinus = 2
    Adaptive = 3
End Enum

Public Enum PriceDisplayMode
    ''' <summary>
    ''' Price_Format (0) is the default.
    ''' </summary>
    Price_Format = 0
    Raw = 1
    Clearing = 2
    RealDecimal = 3
    ClearingDecimal = 4
    [Decimal] = 5
End Enum

Public Enum ISOCountryCode
    ''' <summary>
    ''' NotSet is the only member, 0.
    ''' </summary>
    NotSet = 0
End Enum

Public Enum PropFirmDrawdownVariant
    ''' <summary>
    ''' Intraday (0) is the default.
    ''' </summary>
    Intraday = 0
    EndOfDay = 1
End Enum

Public Enum PropFirmCommissionExclusionScope
    ''' <summary>
    ''' None (0) is the default.
    ''' </summary>
    None = 0
    LiquidationFeeOnly = 1
End Enum

Namespace Api

  ''' <summary>
  ''' Each enum in this namespace has a single member with the value 0.
  ''' </summary>
  Public Enum CTI
      NotSet = 0
  End Enum

  Public Enum Origin
      None = 0
  End Enum

  Public Enum AccountCode
      NotDefined = 0
  End Enum

  Public Enum CustOrderHandlingInstType
      None = 0
  End Enum

  Public Enum AvgPriceIndicatorType
      None = 0
  End Enum

  Public Enum ClearingTradePriceType
      NotDefined = 0
  End Enum

  Public Enum UDSStatus
      Unknown = 0
  End Enum

End Namespace
