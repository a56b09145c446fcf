' Enums of DALLEDEX.APIPlus.

''' <summary>
''' One value per template kind, under the names the templates, the template builder and its
''' add dialog use (an AutoOCOm template is created as AutoOCOmOrder and reports AutoOCOm); each
''' name of a kind shows as the kind.
''' </summary>
Public Enum OrderTemplateType
    <System.ComponentModel.Description("Batch")> [Batch]
    [ReversePosition]
    [FlattenAccountNode]
    [FlattenPositionNode]
    <System.ComponentModel.Description("Slicer")> [Slicer]
    [ReverseAccount]
    <System.ComponentModel.Description("Spark2")> [Spark2]
    <System.ComponentModel.Description("AutoOCOm")> [AutoOCOm]
    [FlattenPosition]
    <System.ComponentModel.Description("AutoOCOm")> [AutoOCOmOrder] = AutoOCOm
    <System.ComponentModel.Description("Spark2")> [Spark2Order] = Spark2
    <System.ComponentModel.Description("Batch")> [BatchOrder] = Batch
    <System.ComponentModel.Description("Slicer")> [SlicerOrder] = Slicer
    <System.ComponentModel.Description("AutoOCOm")> [AutoOCO] = AutoOCOm
    <System.ComponentModel.Description("Spark2")> [Spark] = Spark2
    <System.ComponentModel.Description("AutoOCOm")> [AutomaticOCO] = AutoOCOm
    [SINGLE] = 9
    <System.ComponentModel.Description("Batch")> [BATCH_MULTI_ITEM] = Batch
    [PRODUCT] = 10
    <System.ComponentModel.Description("Slicer")> [Slice] = Slicer
End Enum

Public Enum ChartRequestStatus
    [NoPermission]
    [Failed]
    [CacheMissLimitExceeded]
    [Success]
    [Complete]
    [RequestFailed]
End Enum

Public Enum MarketDataStorageType
    [None]
    [Firm]
    [User]
    [SQLite]
    [UserDB]
    [FirmDB]
    [Cbs]
End Enum

Public Enum TradeConfirm
    [None]
    [One]
    [ConfirmPanelOnly]
    [Everybody]
    [All]
    [Default]
    [Immediate]
    [Order]
    [OrderTicket]
    [PricePrompt]
    [PricePromptOutside]
    [ConfirmationOrder]
    [ConfirmationOrder_AutoHide]
    [Action_Only]
    [Top]
    [Pull]
    [Roll]
    [Revise]
    [Undefined]
    [Multi]
End Enum

Public Enum TaskType
    [AccountFlatten]
    [AccountReverse]
    [PositionFlatten]
    [ReversePosition]
End Enum

Public Enum ProfileUseType
    [Trade]
    [Analyzer]
    [AnalyzerNextDate]
    [ModelBuilder]
    [Undefined]
    [NotProfile]
    [First]
    [Live]
    [OptionValuation]
End Enum

Public Enum KnotCreateMethodType
    [None]
    [Force12]
    [ForceAbsolute]
    [StandardDeviationDTE]
    [Slope]
    [Anchor]
    [Manual]
    [GioByUnderlyingMonth]
    [Standard]
    [Delta]
    [StdDevDTE]
    [Crux]
    [StandardDev]
    [Strike]
    [Force34]
End Enum

Public Enum KnotInterpolationMethodType
    [None]
    [Smooth_PolyOrder_Config_MaxCurves]
    [Polynomial]
    [Smooth2]
    [Linear]
    [lagrange]
    [polyfit_order_2]
    [polyfit_order_3]
    [polyfit_order_4]
    [FixedStrike]
    [HeightenedStrike]
    [SkewedStrike]
    [UndefinedKnotInterpolationMethod]
    [Cubic]
    [QuarticCubic]
    [OvernightCurveUserBase]
    [CatmullRom]
    [CubicSpline]
    [Monotone]
    [Curves]
End Enum

Public Enum DaysToExpiryCalculationType
    [Default]
    [Business]
    [Calendar]
    [Bus252]
    [CalendarDays]
End Enum

Public Enum FuturesPriceCalculationScopeType
    [Expiry]
    [SimulatedFutPrice]
    [FutureMonth]
    [ContractMonth]
    [UseStrategyUnderlyingPrice]
    [FuturesAndOptions]
    [Auto]
    [RelativeToSelectedDate]
    [Expire]
    [PriceCalculationScope_LeadingAndCurrent]
    [ActualFutPrice]
    [BasedOnSideOfStrategy]
    [Day_EndOfDay]
    [LinkedMonth]
    ' The scope in which a user static price stands for the futures price, as 019 modOptions (the
    ' analyzer) and 012 OptionsCalc name it: the option sheet's (its static price buttons set it).
    [FuturePrice] = [Expiry]
    [StaticPrice] = [Expiry]
End Enum

Public Enum FuturesPriceCalculationType
    ' One value per method: the parts call each method by other names (012 OptionsCalc and Position,
    ' 019 modOptions, the option board, the option sheet, the contract's user data and its save).
    [MidBidAsk]
    [MidPointBid]
    [MidPointAsk]
    [Settle]
    [LastTrade]
    [LastUpBidAsk]
    [AutomaticStraddle]
    [MidPrice] = [MidBidAsk]
    [FuturesBestBidBestOfferMid] = [MidBidAsk]
    [BestChange] = [MidBidAsk]
    ' The contract's default at-the-money price (MatrixCurveChange to its save): the mid of the
    ' underlying's best bid and offer.
    [Strategy] = [MidBidAsk]
    [MatrixCurveChange] = [MidBidAsk]
    [BidPrice] = [MidPointBid]
    [AskPrice] = [MidPointAsk]
    [SettlementPrice] = [Settle]
    [Settlement] = [Settle]
    [FuturesPrevSettlementPrice] = [Settle]
    [LastTradedPrice] = [LastTrade]
    [FuturesLastTradePrice] = [LastTrade]
    [MarketPrice] = [LastUpBidAsk]
    [LastTradevsBestOffer] = [LastUpBidAsk]
End Enum

Public Enum HedgeDeltaType
    ' Two hedge methods under the names the parts use: the model's own (Black-Scholes) delta, the
    ' series' default (1 in its save), and the iterative delta (priced at the underlying moved each way).
    [Iterative_Delta] = 0
    [Hedge_Delta] = 1
    [BlackScholes_Delta] = [Hedge_Delta]
    [Delta] = [Hedge_Delta]
    [IterativeDelta] = [Iterative_Delta]
    [Iterative] = [Iterative_Delta]
    [Float] = [Iterative_Delta]
End Enum

Public Enum SkewExpiryType
    [CurrentTradeDate]
    [PriorTradeDate]
End Enum

''' <summary>
''' How a contract's slide steps are given: a number of ticks, a cash amount or a fraction of the
''' price. The model builder, the contract user data and the analyzers name each kind differently.
''' </summary>
Public Enum SlideIntervalType
    [Percent]
    [Dollar]
    [Ticks]
    [Tick] = Ticks
    [Percentage] = Percent
    [Number] = Ticks
    [Dollars] = Dollar
    [Price] = Dollar
End Enum

Public Enum OptionPayoutType
    [Binary]
    [BullSpread]
End Enum

Public Enum ContractDisplayMode
    [NoPrefix_AllZeros]
    [NoPrefix_NoZeros]
    [Short]
    [Description]
    [DescriptionAndContractID]
    [Root]
End Enum

Public Enum ExpiryDisplayMode
    [Code]
    [Date_Format]
End Enum

Public Enum StopLimitDisplayType
    [StopLimit]
    [Both]
End Enum

Public Enum UseReferencePrice
    [Disabled]
    [Always]
    [DateOrPriorSettlement]
End Enum

Public Enum PriceFormatType
    [PriceFormat0P]
    [Decimal]
    [PriceFormat2]
    [TickSize1]
End Enum

Public Enum WindowLinkInfoShareDirection
    [Both]
    [Recieve]
    [Send]
End Enum

Public Enum OCORole
    [Stop]
    [Normal]
End Enum

Public Enum PeriodCode
    [None]
End Enum

Public Enum SpecialButtonType
    [None]
    [DropDown]
    [Down]
    [Close]
    [Standard]
    [UP_TRIANGLE]
    [DOWN_TRIANGLE]
    [CHECK_UP]
    [CHECK_OVERLAY]
    [CLEAR_FILTER]
    [ArrowDown]
    [FormMinimize]
    [FormMaximize]
    [ButtonGreen]
    [Minimize]
    [Maximize]
    [THIN_UP_TRIANGLE]
    [THIN_DOWN_TRIANGLE]
    [DOWN_CARAT]
    [UP_CARAT]
    [RIGHT_TRIANGLE]
    [LEFT_CARAT]
    [BOX]
    [BOX_OUTLINE]
    [CIRCLE_FILL]
    [CIRCLE_OUTLINE]
    [TRIANGLE_FILL]
    [TRIANGLE_OUTLINE]
    [Arrow]
    [FormUnmaximize]
    [FormClose]
    [ArrowDownYellow]
    [ArrowRightYellow]
    [ButtonRed]
    [ArrowUpGreen]
    [ArrowLeftRed]
    [Restore]
    [Up]
    [IncrementUp]
    [IncrementDown]
    [Increment]
    [Decrement]
    [PulldownArrow]
    [DOWNARROW_GLYPH]
    [ArrowLeft]
    [ArrowRight]
    [ArrowUp]
    [Undefined] = [None]
End Enum

Public Enum ButtonState
    [None]
    [Normal]
    [Over]
    [Pushed]
    [Down]
    [MouseOver]
    [All]
    [Pressed]
    [highlighted]
    [Inactive]
    [Hover]
End Enum

Public Enum SnapshotResult
    [None]
    [ImpliedEmpty]
    [Success]
End Enum

Public Enum TwoFactorAuthTokenDeliveryMethod
    [SMS]
    [Email]
End Enum

Public Enum TwoFactorAuthorizationType
    [Email]
End Enum

Public Enum TwoFactorTokenRequestType
    [SetUp]
    [UserProvidedATokenAndAuthorizationType]
    [TokenIsInvalid]
    [TokenIsExpired]
End Enum

Public Enum DynamicImageMode
    [None]
    [StretchFit]
    [DoubleFrameCheckedImportant]
    [ForecolorCheckBorder]
    [Full]
    [Checked]
    [ForeColorThemeOverrideTargetReplaceColor]
    [ImageViaBackcolor]
    [ImageChecked]
    [Disabled]
    [DoubleFrame]
    [SingleFrameCheckedImportant]
    [IconColor]
    [ForeColorThemeOverride]
    [GreenArrowUnder]
    [FocusAndHover]
    [Brightness]
    [ArrowSign]
    [Colour]
    [Forecolor]
    [SingleFrameChecked]
    [DynamicAll]
    [MouseoverAndCheckected]
    [BlackToFore]
    [Lighten]
    [False]
    [Auto]
    [TintImage]
    [ExpressionPath_FileName]
    [DynamicForeColor]
    [DropDown]
    [Search]
    [Style]
    [ChangeDefault]
    [Enabled]
    [PngDynamicColorMode]
    [HotGray]
End Enum

Public Enum ImageScaleMode
    [None]
    [Fit]
    [Reduce]
    [Default]
    [PrimaryScale]
    [NearestNeighbor]
    [Undefined]
    [CenterImage]
    [PadToFit]
    [AlwaysNoChange]
    [Stretch]
    [FitOnMove]
    [FitInside]
    [FitToItemBounds]
    [FitToHeight]
    [ScaleSmooth]
    [FontScale]
    [Scale]
    [Normal]
End Enum

''' <summary>The sound an alert plays (a grid's trade-volume alert is set to None in its designer).</summary>
Public Enum AlertSoundType
    None = 0
End Enum
