''' <summary>
''' Holds one account's figures as they stood at a single moment: balance, realised and unrealised
''' profit and loss, several margin measures, imported net liquidation values with their dates, loss
''' limits, warning settings, status and mode. Every value enters through the constructor and is
''' then exposed only through read-only properties. No member of the class can alter a value after
''' construction, so different figures need a new snapshot. NotInheritable stops subclasses from
''' adding settable state.
''' </summary>
Public NotInheritable Class AccountSnapshot

    ''' <summary>
    ''' Arguments are positional, and many neighbours share the Decimal, Integer or Boolean type.
    ''' Swapping two of them at a call site still compiles and silently stores the wrong figure, so
    ''' call sites must follow this exact order. Nothing is checked: null strings, negative amounts
    ''' and out-of-range percentages are kept as given.
    ''' </summary>
    Public Sub New(accountId As String, balance As Decimal, rpl As Decimal, upl As Decimal, uplTrade As Decimal, dayRPL As Decimal, dayUPL As Decimal, dayUPLTrade As Decimal, overnightUPL As Decimal, margin As Decimal, alertingMargin As Decimal, dayMargin As Decimal, fullMargin As Decimal, baseMargin As Decimal, preTradeMargin As Decimal, prevMargin As Decimal, mp As Decimal, premium As Decimal, feesAndCommissions As Decimal, importedNetLiq As Decimal, importedNetLiqDate As Date, prevImportedNetLiq As Decimal, prevImportedNetLiqDate As Date, status As AccountStatus, firm As String, lossLimit As Decimal, lossLimitPC As Integer, dayLossLimit As Decimal, dayLossLimitPC As Integer, marginPC As Integer, minBalance As Decimal, overnightMarginPC As Integer, plRollover As Boolean, positionRollover As Boolean, preTradeDisabled As Boolean, usePremiumForMargin As Boolean, warningLossLimit As Integer, warningMargin As Integer, warningPL As Integer, warningThresholdLossLimit As Integer, warningThresholdMargin As Integer, warningThresholdPL As Integer, warningThresholdMinNetEquity As Double, mode As AccountMode)
        ' Read-only auto-properties can be assigned only inside the constructor, through their
        ' underscore-prefixed backing fields as done in each line here.
        _AccountId = accountId
        _Balance = balance
        _RPL = rpl
        _UPL = upl
        _UPLTrade = uplTrade
        _DayRPL = dayRPL
        _DayUPL = dayUPL
        _DayUPLTrade = dayUPLTrade
        _OvernightUPL = overnightUPL
        _Margin = margin
        _AlertingMargin = alertingMargin
        _DayMargin = dayMargin
        _FullMargin = fullMargin
        _BaseMargin = baseMargin
        _PreTradeMargin = preTradeMargin
        _PrevMargin = prevMargin
        _MP = mp
        _Premium = premium
        _FeesAndCommissions = feesAndCommissions
        _ImportedNetLiq = importedNetLiq
        ' Date is a value type and cannot hold Nothing, so both import dates always carry some
        ' value. The class has no flag saying whether an import actually took place.
        _ImportedNetLiqDate = importedNetLiqDate
        _PrevImportedNetLiq = prevImportedNetLiq
        _PrevImportedNetLiqDate = prevImportedNetLiqDate
        _Status = status
        _Firm = firm
        _LossLimit = lossLimit
        ' The percentage settings are Integer while the matching limits are Decimal. They are
        ' stored independently, and the class does not check that they agree.
        _LossLimitPC = lossLimitPC
        _DayLossLimit = dayLossLimit
        _DayLossLimitPC = dayLossLimitPC
        _MarginPC = marginPC
        _MinBalance = minBalance
        _OvernightMarginPC = overnightMarginPC
        _PLRollover = plRollover
        _PositionRollover = positionRollover
        _PreTradeDisabled = preTradeDisabled
        _UsePremiumForMargin = usePremiumForMargin
        _WarningLossLimit = warningLossLimit
        _WarningMargin = warningMargin
        _WarningPL = warningPL
        _WarningThresholdLossLimit = warningThresholdLossLimit
        _WarningThresholdMargin = warningThresholdMargin
        _WarningThresholdPL = warningThresholdPL
        ' This is the only Double among the settings; comparing it with the Decimal amounts needs
        ' an explicit conversion.
        _WarningThresholdMinNetEquity = warningThresholdMinNetEquity
        _Mode = mode
    End Sub


    ''' <summary>
    ''' None of the properties has a setter; adding one would let a snapshot drift from the single
    ''' state it was built from.
    ''' </summary>
    Public ReadOnly Property AccountId As String
    Public ReadOnly Property Balance As Decimal
    Public ReadOnly Property RPL As Decimal
    Public ReadOnly Property UPL As Decimal
    Public ReadOnly Property UPLTrade As Decimal
    Public ReadOnly Property DayRPL As Decimal
    Public ReadOnly Property DayUPL As Decimal
    Public ReadOnly Property DayUPLTrade As Decimal
    Public ReadOnly Property OvernightUPL As Decimal
    Public ReadOnly Property Margin As Decimal
    Public ReadOnly Property AlertingMargin As Decimal
    Public ReadOnly Property DayMargin As Decimal
    Public ReadOnly Property FullMargin As Decimal
    Public ReadOnly Property BaseMargin As Decimal
    Public ReadOnly Property PreTradeMargin As Decimal
    Public ReadOnly Property PrevMargin As Decimal
    Public ReadOnly Property MP As Decimal
    Public ReadOnly Property Premium As Decimal
    Public ReadOnly Property FeesAndCommissions As Decimal
    Public ReadOnly Property ImportedNetLiq As Decimal
    Public ReadOnly Property ImportedNetLiqDate As Date
    Public ReadOnly Property PrevImportedNetLiq As Decimal
    Public ReadOnly Property PrevImportedNetLiqDate As Date
    Public ReadOnly Property Status As AccountStatus
    Public ReadOnly Property Firm As String
    Public ReadOnly Property LossLimit As Decimal
    Public ReadOnly Property LossLimitPC As Integer
    Public ReadOnly Property DayLossLimit As Decimal
    Public ReadOnly Property DayLossLimitPC As Integer
    Public ReadOnly Property MarginPC As Integer
    Public ReadOnly Property MinBalance As Decimal
    Public ReadOnly Property OvernightMarginPC As Integer
    Public ReadOnly Property PLRollover As Boolean
    Public ReadOnly Property PositionRollover As Boolean
    Public ReadOnly Property PreTradeDisabled As Boolean
    Public ReadOnly Property UsePremiumForMargin As Boolean
    Public ReadOnly Property WarningLossLimit As Integer
    Public ReadOnly Property WarningMargin As Integer
    Public ReadOnly Property WarningPL As Integer
    Public ReadOnly Property WarningThresholdLossLimit As Integer
    Public ReadOnly Property WarningThresholdMargin As Integer
    Public ReadOnly Property WarningThresholdPL As Integer
    Public ReadOnly Property WarningThresholdMinNetEquity As Double
    Public ReadOnly Property Mode As AccountMode

End Class
