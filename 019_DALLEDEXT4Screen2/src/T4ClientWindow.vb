''' <summary>
''' Identifies client windows and menu entries as 64-bit flags, one bit each, from Contract at bit 0
''' to Tools at bit 44, so they combine with Or and test with And. The Long base type lets
''' ContractMatrix (bit 31) and everything from ForwardCurves (bit 32) up fit.
''' StartPageSheetTradingWindows is not one bit but the Or of nine window flags. None is another
''' name for Undefined, zero. All is -1, which sets every bit of the Long, including the menu bits
''' and bits with no member.
''' </summary>
Public Enum T4ClientWindow As Long
    Undefined = 0
    Contract = 1L << 0
    Chart = 1L << 1
    AccountBoard = 1L << 2
    QuoteBoard = 1L << 3
    OrderBook = 1L << 4
    MarketHistory = 1L << 5
    News = 1L << 6
    AccountContract = 1L << 7
    AccountGroup = 1L << 8
    AccountActivity = 1L << 9
    AccountReport = 1L << 10
    ReleaseNotes = 1L << 11
    WindowManagement = 1L << 12
    Support = 1L << 13
    MarketProfile = 1L << 14
    FirmBoard = 1L << 15
    OptionBoard = 1L << 16
    AdvOptionBoard = 1L << 17
    SpreaderManager = 1L << 18
    OptionHistory = 1L << 19
    SpreadMatrix = 1L << 20
    OptionsSheet = 1L << 21
    OptionStrategySolver = 1L << 22
    SpreadLegContracts = 1L << 23
    OptionSavedStrategy = 1L << 24
    PortfolioAnalyzer = 1L << 25
    ModelManagement = 1L << 26
    SnapshotQuote = 1L << 27
    FastBoard = 1L << 28
    FillBook = 1L << 29
    Help = 1L << 30
    ContractMatrix = 1L << 31
    ForwardCurves = 1L << 32
    AlertManager = 1L << 33
    NewsIndicatorCalendar = 1L << 34
    OptionStrategySolver2 = 1L << 35
    ''' <summary>
    ''' Menu flags of ContractTab.ShowWindowMenus and WindowSplitButton2.ShowWindowMenus, beside
    ''' the window kinds above.
    ''' </summary>
    Minichart = 1L << 36
    keyCompCar = 1L << 37
    keyiTrade = 1L << 38
    keyNews = 1L << 39
    PrintChart = 1L << 40
    CopyChart = 1L << 41
    Properties = 1L << 42
    [Exit] = 1L << 43
    Tools = 1L << 44
    ''' <summary>The trading windows the option sheet's "New" button offers.</summary>
    StartPageSheetTradingWindows = Contract Or Chart Or MarketProfile Or MarketHistory Or QuoteBoard Or OptionBoard Or AdvOptionBoard Or OptionHistory Or OptionStrategySolver
    ''' <summary>No window: a request for it opens nothing.</summary>
    None = Undefined
    All = -1
End Enum
