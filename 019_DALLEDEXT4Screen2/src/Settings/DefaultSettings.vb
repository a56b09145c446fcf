' Collects the option enums and default values used by the settings classes; as a Module, all its
' members are shared and need no instance. Most enums carry Description attributes that give the
' readable text for each choice. TradeConfirmDisplayOnly is the enum that QuoteBoardSettings
' translates to and from TradeConfirm. Defaults come in three kinds: Const values fixed when
' compiled, ReadOnly fields set once when the module initialises, and plain public fields that any
' code can change while the program runs.
Imports System.ComponentModel

Namespace Settings

    Public Module DefaultSettings


        ''' <summary>
        ''' Display-only counterpart of TradeConfirm, covering just three modes plus Undefined.
        ''' Undefined's description is a single space, not empty text.
        ''' </summary>
        Public Enum TradeConfirmDisplayOnly
            <Description(" ")> Undefined = 0
            <Description("Order Ticket")> OrderTicket = 1
            <Description("Price Prompt")> PricePrompt = 2
            <Description("Price Prompt Outside")> PricePromptOutside = 3
        End Enum

        ''' <summary>
        ''' Bit flags where each value is a distinct power of two, so they combine with Or; for
        ''' example, Display Or NumPicker = 3. All = -1 has every bit set. The next free value is
        ''' 131072. There is no Flags attribute, so ToString of a combination gives the number.
        ''' </summary>
        Public Enum SettingType
            None = 0
            Display = 1
            NumPicker = 2
            SoundAlerts = 4
            Account_Global = 8
            Contract_Global = 16
            Orderbook_Global = 32
            AccountActivity_Global = 64
            Chart_Global = 128
            [Global] = 256
            SavedWindows = 512
            OptionStrategySolver = 1024
            OrderEntry_Global = 2048
            QuoteBoard_Global = 4096
            Fills_Global = 8192
            Chart_Window_Global = 16384
            Alerts_Global = 32768
            ''' <summary>The grid layouts were (re)loaded with the workspace.</summary>
            GridLayout = 65536
            All = -1
        End Enum

        ''' <summary>
        ''' Undefined is -1 and AccountNumber is 0, so a zero-initialised value reads as
        ''' AccountNumber, which is also the DEF_AccountDisplay default.
        ''' </summary>
        Public Enum AccountDisplayType
            <Description("")> Undefined = -1
            <Description("Number")> AccountNumber = 0
            <Description("Name")> AccountName = 1
            <Description("Description")> AccountDescription = 2
        End Enum

        ''' <summary>
        ''' Values line up as bits: Number 1, Name 2, Description 4, and NameAndNumber 3 = 1 Or 2.
        ''' All = -1 has every bit set, so it covers all three, and Undefined 0 has none.
        ''' Declaration order does not change the numbers.
        ''' </summary>
        Public Enum AccountSearchType
            <Description("Name, Number and Description")> All = -1
            <Description("")> Undefined = 0
            <Description("Name and Number")> NameAndNumber = 3
            <Description("Number")> Number = 1
            <Description("Name")> Name = 2
            <Description("Description")> Description = 4
        End Enum

        ''' <summary>
        ''' All is 0, which is both the zero-initialised value and the DEF_DragReviseLastOrder
        ''' default; Last and Disabled use negative numbers.
        ''' </summary>
        Public Enum DragRevise
            <Description("All")> All = 0
            <Description("Last")> Last = -1
            <Description("Disabled")> Disabled = -2
        End Enum

        ''' <summary>
        ''' Numbering is not display order: None is 2, sitting between AvgTotalFill 1 and
        ''' AvgOpenUntilClosed 3.
        ''' </summary>
        Public Enum AveragePriceDisplay
            <Description("Avg Open Fill")> AvgOpenFill = 0
            <Description("Avg Total Fill ")> AvgTotalFill = 1
            <Description("(none)")> None = 2
            <Description("Avg Open Until Closed")> AvgOpenUntilClosed = 3
            <Description("Avg Day Fill ")> AvgDayFill = 4
        End Enum


        ''' <summary>
        ''' DEF_FontSize 10 lies inside the 6 to 20 range set by DEF_MinFontSize and
        ''' DEF_MaxFontSize.
        ''' </summary>
        Public Const DEF_MaxFontSize As Integer = 20
        Public Const DEF_MinFontSize As Integer = 6
        Public Const DEF_FontSize As Integer = 10

        Public Const DEF_PRICECOLORS As Boolean = False
        Public Const DEF_GridFont As Int32 = 10
        ''' <summary>
        ''' The Const default is TradeConfirm.None, while QuoteBoardSettings starts its own
        ''' TradeConfirmations at -1.
        ''' </summary>
        Public Const DEF_TradeConfirmations As TradeConfirm = TradeConfirm.None
        Public Const DEF_DEPTHBUFFER As DepthBuffer = DepthBuffer.Automatic
        Public Const DEF_ShowOrderTemplates As Boolean = False
        Public Const DEF_XMOUSE As Boolean = True

        Public Const DEF_PRICELIMITS As Boolean = True


        Public Const DEF_MARKETMODECOUNTDOWN As Boolean = True
        Public Const DEF_MARKETMODECOUNTDOWNTIME As Int32 = 30

        Public Const DEF_PadType As PadType = PadType.First_Tab_Values
        ''' <summary>
        ''' Each tab string holds ten comma-separated numbers and DEF_PadInstructionType holds
        ''' three. They are kept as text, so callers must split and parse them.
        ''' </summary>
        Public Const DEF_CustomTabValues As String = "0,12,20,40,6,8,10,1,2,4"
        Public Const DEF_FirstTabValues As String = "0,7,8,9,4,5,6,1,2,3"
        Public Const DEF_SecondTabValues As String = "0,75,100,200,20,25,50,1,5,10"
        Public Const DEF_PadInstructionType As String = "0,1,1"
        Public Const DEF_FixedSizeIndex As Int32 = 0

        Public Const DEF_RightClickSubract As Boolean = False
        Public Const DEF_ShowVolumeBar As Boolean = True
        Public Const DEF_AutoSelect As Boolean = True
        Public Const DEF_RightClickChangeAccount As Boolean = False
        Public Const DEF_RiskWarningFade As Boolean = False
        Public Const DEF_AveragePricePrecision As Int32 = 0
        Public Const DEF_AllAccountPull As Boolean = True
        Public Const DEF_AutoDisplay As Boolean = False
        Public Const DEF_HighlightChanges As Boolean = False
        Public Const DEF_ShadeFinished As Boolean = False
        Public Const DEF_ShowFilterBar As Boolean = False
        Public Const DEF_ShowPullAll As Boolean = True
        Public Const DEF_LEFTCLICKPRICECENTERMODE As MarketTrader2.ClickPriceCenterMode = MarketTrader2.ClickPriceCenterMode.Price
        Public Const DEF_RIGHTCLICKPRICECENTERMODE As MarketTrader2.ClickPriceCenterMode = MarketTrader2.ClickPriceCenterMode.Market
        Public Const DEF_LASTTRADETOTALVOLUME As Boolean = True
        Public Const DEF_LASTTRADEINPRICE As Boolean = True
        Public Const DEF_MOUSEDOWNTRADING As Boolean = False
        Public Const DEF_AUTOPULL As Boolean = False
        Public Const DEF_ResetOrderType As Boolean = False
        Public Const DEF_ResetVolume As Boolean = False
        Public Const DEF_DragReviseLastOrder As DragRevise = DragRevise.All
        Public Const DEF_ImpliedPriceDisplay As ImpliedPriceType = DALLEDEX.ImpliedPriceType.Outright
        Public Const DEF_ONECLICKSTOP As Boolean = False
        Public Const DEF_RIGHTCLICKNETCLIP As Int32 = 99999
        Public Const DEF_PULLONFLATTEN As Boolean = False
        Public Const DEF_AveragePriceDisplay As AveragePriceDisplay = AveragePriceDisplay.AvgOpenFill
        Public Const DEF_AutoVolume As Int32 = -1
        Public Const DEF_CONFIRMX As Int32 = 0
        Public Const DEF_CONFIRMY As Int32 = 0

        ''' <summary>
        ''' ReadOnly rather than Const: these are assigned once when the module initialises and
        ''' cannot change afterwards. Callers read the field at run time instead of having the value
        ''' compiled into them.
        ''' </summary>
        Public ReadOnly DEF_ForceRightClickEnabled As Boolean = False
        Public ReadOnly DEF_NonTradingImpliedPrices As Boolean = False
        Public ReadOnly DEF_KeyboardTicket As Boolean = False
        Public ReadOnly DEF_OwnerFormEnabled As Boolean = True
        Public ReadOnly DEF_TopMost As Boolean = False
        Public ReadOnly DEF_AccountDisplay As AccountDisplayType = AccountDisplayType.AccountNumber
        Public ReadOnly DEF_AccountSearch As AccountSearchType = AccountSearchType.All
        Public ReadOnly DEF_UseHeldSettlement As Boolean = False
        Public ReadOnly DEF_UseImpliedSettlement As Boolean = False
        Public ReadOnly DEF_TradeSummary As Boolean = True
        Public ReadOnly DEF_AccountMessaging As Boolean = True
        Public ReadOnly DEF_PickerSearchByDescription As Boolean = False
        Public ReadOnly DEF_DDEOpenOffice As Boolean = False
        Public ReadOnly DEF_ReplaceEmptyString As String = ""
        ''' <summary>
        ''' DEF_PriceDisplay is Clearing, while RTDSettings starts its own PriceDisplay at
        ''' Price_Format.
        ''' </summary>
        Public ReadOnly DEF_PriceDisplay As PriceDisplayMode = PriceDisplayMode.Clearing
        Public ReadOnly DEF_StrikeDisplay As PriceDisplayMode = PriceDisplayMode.Decimal
        Public ReadOnly DEF_ContractDisplay As ContractDisplayMode = ContractDisplayMode.Root
        Public ReadOnly DEF_ExpiryDisplay As ExpiryDisplayMode = ExpiryDisplayMode.Date_Format
        Public ReadOnly DEF_PLDisplay As Boolean = True

        ''' <summary>
        ''' Plain public fields, unlike those above: any code may assign them, and because the
        ''' module is shared, a new value is seen program-wide from then on.
        ''' </summary>
        Public DEF_UseMarketByOrder As Boolean = False
        Public DEF_LastTradeSPD As Boolean = False
        Public DEF_OrderTicketAdvancedMode As Boolean = False
        Public DEF_OrderTicketPriceProtection As Boolean = False
        Public DEF_OrderTicketSubmitValid As Boolean = False
        Public DEF_OrderTicketRevisionTracking As Boolean = False
    End Module
End Namespace
