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

''' <summary>Which parts of a market a snapshot carries.</summary>
<Flags>
Public Enum SnapshotInclude
    None = 0
    Trades = 1
    Bids = 2
    Asks = 4
    BidOffer = Bids Or Asks
    Implieds = 8
    Implied = Implieds
    Settlement = 16
    OpenInterest = 32
    HighLow = 64
    Volume = 128
    Cleared = 256
    Depth = 512
    DepthMode = 1024
    Mode = DepthMode
    LastTrade = 2048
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
