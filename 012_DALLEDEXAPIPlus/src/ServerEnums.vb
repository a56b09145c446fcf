''' <summary>
''' The trading system to log in to. Two vocabularies meet here (Live/Sim/Test/Mirror/Dev/Prod and
''' Simulator/LiveSim/LiveTest/Paper …): names that mean one system share its value. The value is
''' the "sys" query value of the server list and the last two digits of the RTD port.
''' </summary>
Public Enum APIServerType
    Unknown = 0
    Live = 1
    Prod = Live
    Simulator = 2
    Sim = Simulator
    Simulation = Simulator
    Test = 3
    Dev = Test
    LiveTest = Test
    Mirror = 4
    LiveMirror = Mirror
    LiveSim = 5
    Paper = 6
    ApiTest = 7
    ApiSimulation = 8
    APISimulator = ApiSimulation
    Hub = 9
End Enum

''' <summary>What a HostConnection is used for.</summary>
Public Enum DriverMode
    Live = 0
    Streaming = 1
    LastRequest = 2
    Heartbeat = 3
    Replay = 4
    ChartDataConnection = 5
End Enum

<Flags>
Public Enum ChartDataResponseMessageFlags
    None = 0
    NoCache = 1
End Enum

''' <summary>How a Performance counter reports: a level, a rate per second, or a running count.</summary>
Public Enum PerformanceCtrType
    Gauge = 0
    Rate = 1
    Count = 2
End Enum

''' <summary>
''' The order types a market accepts, as bits of its OrderTypes mask (Market.IsOrderTypeSupported).
''' Names that mean one type share its bit. Not Order.OrderType, which tells real orders from
''' synthetic ones.
''' </summary>
<Flags>
Public Enum OrderType
    Normal = 0
    [Default] = Normal
    Limit = 1
    Market = 2
    StopMarket = 4
    StopLimit = 8
    SyntheticStopLimit = 16
    MarketOnOpen = 32
    MarketOnClose = 64
    ImmediateAndCancel = 128
    CompleteVolume = 256
    GoodTillCancelled = 512
    GoodTillCanceled = GoodTillCancelled
    GTC = GoodTillCancelled
    MaxShow = 1024
    MaximumShow = MaxShow
    Implied = 2048
    ImpliedLimit = Implied
    OrderTypeImplied = Implied
    ImpliedLevel2 = 4096
    MatchingImplied = 8192
    MultiLegLimit = 16384
    SimulateFromBookSpreadBuy = 32768
    Day = 65536
    DayOnly = Day
    RFQ = 131072
    Indicative = 262144
    MinExe = 524288
    PriceThreshold = 1048576
    HonorAfterClose = 2097152
    ActivateAtMarketMode = 4194304
    Combination = 8388608
    LimitWithImplied = 16777216
End Enum
