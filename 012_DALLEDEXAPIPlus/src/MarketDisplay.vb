' Turns one market into the text shown in the UI: expiry, short and full descriptions, call/put
' labels, trading date and a grouping label. The short description and expiry are built together
' by GenerateDescriptions on first read and cached in two fields until RefreshShortNames clears
' them. GenerateDescriptions picks a builder by strategy type, and each builder reads the market's
' legs and assembles text with MarketDescriptionBuilder. Leg-based builders fall back to listing
' legs one by one when the legs do not fit their expected shape.
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' Descriptions will be in the UI language. 
''' </summary>
Public Class MarketDisplay
    Inherits Object

    Friend Sub New(ByVal poHost As APIPlus.Host, ByVal poMarket As APIPlus.Market)
        moHost = poHost
        moMarket = poMarket
    End Sub
    Private moHost As APIPlus.Host
    Private moMarket As APIPlus.Market

    ''' <summary>
    ''' TT and Eurex have both helpfully placed the exchange description in the Symbol field. This is
    ''' useful as most other exchanges that we support return the symbol as just the contract ID. The
    ''' exchange description can therefore help the user to identify the contract.
    ''' </summary>
    Public ReadOnly Property ExchangeDescription As String
        Get
            Return moMarket.Contract.Exchange.Description
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return moMarket.Contract.Exchange.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractDescription As String
        Get
            Return moMarket.Contract.Display.Description(True)
        End Get
    End Property
    ''' <summary>
    ''' If a market can be traded on more than one exchange then its exchange ID is sometimes added to the end
    ''' of a contract ID. This property does not include the added exchange ID.
    ''' </summary>
    Public ReadOnly Property ContractID As String
        Get
            Return moMarket.Contract.ContractID
        End Get
    End Property
    Public ReadOnly Property MarketID As String
        Get
            Return moMarket.MarketID
        End Get
    End Property

    Public ReadOnly Property Contract As APIPlus.Contract
        Get
            Return moMarket.Contract
        End Get
    End Property
    Public ReadOnly Property Exchange As APIPlus.Exchange
        Get
            Return moMarket.Contract.Exchange
        End Get
    End Property
    ''' <summary>
    ''' Get the full description for this Market. This includes the underlying Contract symbol followed by
    ''' the short description.
    ''' </summary>
    Public Overloads Function Description(Optional ByVal pbIncludeDelayedIndicator As Boolean = True) As String
        ' One GenerateDescriptions call fills both cached fields, so whichever of Description,
        ' ShortDescription or ExpiryDate is read first builds all of them.
        If (msShortDescription Is Nothing) Then
            GenerateDescriptions()
        End If
        Return moMarket.Contract.Display.Description(pbIncludeDelayedIndicator) & " " & msShortDescription
    End Function
    ''' <summary>
    ''' Get the short description that identifies a contract within the Future. Long form descriptions will
    ''' be used to make the description clearer.
    ''' </summary>
    Public Overloads Function ShortDescription(Optional ByVal pbIncludeDelayedIndicator As Boolean = False) As String
        If (msShortDescription Is Nothing) Then
            GenerateDescriptions()
        End If
        ' The marker character is added only when requested and when the exchange reports delayed
        ' market data.
        If pbIncludeDelayedIndicator AndAlso Exchange.MarketDataType = MarketDataType.delayed Then
            Return Chr(171) & msShortDescription
        Else
            Return msShortDescription
        End If
    End Function
    Private msShortDescription As String = Nothing
    ''' <summary>
    ''' Get the Expiry date of this contract. For daily strategies a date string will be built using the day strings.
    ''' </summary>
    Public ReadOnly Property ExpiryDate As String
        Get
            If (msExpiryDate Is Nothing) Then
                GenerateDescriptions()
            End If
            Return msExpiryDate
        End Get
    End Property
    Private msExpiryDate As String = Nothing
    ''' <summary>
    ''' Refresh the short names using the current expiry display mode.
    ''' where software is expiry display sensitive.
    ''' </summary>
    Public Sub RefreshShortNames()
        ' Clearing both fields makes the next read rerun GenerateDescriptions, which picks up the
        ' current Settings.ExpiryDisplay mode.
        msShortDescription = Nothing
        msExpiryDate = Nothing
    End Sub

    ''' <summary>
    ''' Get the display name of this market's StrategyType, eg outright, crush etc.
    ''' </summary>
    ''' <returns>The display name</returns>
    Public Function GetStrategyTypeDescription() As String
        Return GetStrategyTypeDescription(moMarket.StrategyType)
    End Function

    ''' <summary>
    ''' Get the display name for a StrategyType, eg Outright, Crush etc.
    ''' </summary>
    ''' <returns>The display name</returns>
    Public Shared Function GetStrategyTypeDescription(ByVal peStrategyType As StrategyType) As String
        ' The localizer looks up resource strings under the StrategyType type, and ConfigUtil uses
        ' it to turn the enum value into display text.
        Dim loConfigContext As New DALLEDEX.T4Grid.Configuration.ConfigContext
        loConfigContext.Localize = Function(ByVal s As String) ResourceManager.GetResourceString(GetType(StrategyType), s)
        Return ConfigUtil.GetEnumValueDescription(peStrategyType, loConfigContext)
    End Function


    ''' <summary>
    ''' Returns "Call" or "Put". Used in option kinks.
    ''' </summary>
    ''' <returns>"Call" or "Put". "" if not an option.</returns>
    Public ReadOnly Property CallPut As String
        Get
            Dim lsCallPut As String = ""
            If (moMarket.ContractType = ContractType.Call) Then
                lsCallPut = ResourceManager.GetResourceString(GetType(ContractType), "Call")
            ElseIf (moMarket.ContractType = ContractType.Put) Then
                lsCallPut = ResourceManager.GetResourceString(GetType(ContractType), "Put")
            End If
            Return lsCallPut
        End Get
    End Property

    ''' <summary>
    ''' Returns "C" or "P". Used in option kinks.
    ''' </summary>
    ''' <returns>"C" or "P". "" if not an option.</returns>
    Public ReadOnly Property CallPutShort As String
        Get
            Dim lsCallPut As String = ""
            If (moMarket.ContractType = ContractType.Call) Then
                lsCallPut = ResourceManager.GetResourceString(GetType(ContractType), "C")
            ElseIf (moMarket.ContractType = ContractType.Put) Then
                lsCallPut = ResourceManager.GetResourceString(GetType(ContractType), "P")
            End If
            Return lsCallPut
        End Get
    End Property
    ''' <summary>
    ''' get the final trading date for this contract. note this may be expire date - 1
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastTradingDate As String
        Get
            Return String.Format("{0:d MMM yyyy h:mm:ss tt}", moMarket.LastTradingDate)
        End Get
    End Property

    ''' <summary>gets the currency that this market is quoted in. note that this is a 3letter code such as GBP, EUR, USD</summary>
    ''' <returns>a 3letter code such as GBP,EUR,USD or the empty string otherwise</returns>
    Public ReadOnly Property Currency As String
        Get
            Return moMarket.Contract.Currency
        End Get
    End Property

    Public ReadOnly Property DisplayGrouping As String
        Get
            ' Only the three listed exchange IDs get a grouping; every other exchange gets an
            ' empty string.
            Select Case moMarket.Exchange.ExchangeID
                Case "NDX_NX", "DVNDX_NX", "LVNDX_NX"
                    Try
                        Dim lsOptiontype As String = ""
                        Dim lsPeriodCode As String = ""
                        ' Details is read as semicolon-separated key=value pairs, and entries
                        ' without "=" or with unknown keys are ignored. A value that CInt cannot
                        ' convert, or a Details of Nothing, throws into the Catch below, which
                        ' logs the error and returns an empty string.
                        Dim loPairs() As String = moMarket.Details.Split(";"c)
                        For Each ls As String In loPairs
                            Dim lsPair() As String = ls.Split("="c)
                            If lsPair.Length > 1 Then
                                Select Case lsPair(0)
                                    Case "OPT"
                                        Select Case CInt(lsPair(1))
                                            Case OptionPayoutType.Binary
                                                lsOptiontype = "Binary"
                                            Case OptionPayoutType.BullSpread
                                                lsOptiontype = "Bull Spread"
                                        End Select
                                    Case "PC"
                                        ' The number is cast to PeriodCode and the enum name is
                                        ' used; a number with no matching name prints as the
                                        ' number itself.
                                        lsPeriodCode = CType(CInt(lsPair(1)), APIPlus.PeriodCode).ToString()
                                End Select
                            End If
                        Next

                        ' The label starts with the last trading time as 24-hour hours and
                        ' minutes, then adds the option type and period code when found, e.g.
                        ' "<HH:mm> Binary <period>".
                        Dim lsRet As String = String.Format("{0:HH:mm}", moMarket.LastTradingDate)
                        If Not String.IsNullOrEmpty(lsOptiontype) Then
                            lsRet = String.Format("{0} {1}", lsRet, lsOptiontype)
                        End If
                        If Not String.IsNullOrEmpty(lsPeriodCode) Then
                            lsRet = String.Format("{0} {1}", lsRet, lsPeriodCode)
                        End If
                        Return lsRet
                    Catch ex As Exception
                        Trace.WriteLine(String.Format("MarketDisplay::DisplayGroup [{0}] Details: [{1}] Error: {2}", moMarket.MarketID, moMarket.Details, ex.ToString), "Error")
                        Return ""
                    End Try
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Helper routine to build descriptions.
    ''' </summary>
    Private Sub GenerateDescriptions()
        ' The expiry text is built for every market type, so ExpiryDate is filled even for
        ' products.
        msExpiryDate = MarketUtil.GetExpiryDate(moMarket.ExpiryDate, Settings.ExpiryDisplay)
        If (moMarket.Type = MarketType.Product) Then
            msShortDescription = moMarket.InternalDescription
        Else
            Select Case moMarket.StrategyType
                Case StrategyType.None, StrategyType.Outright, StrategyType.OutrightCombination
                    msShortDescription = GetOutrightDescription()
                Case StrategyType.Strip, StrategyType.Pleiades, StrategyType.MiniStrip, StrategyType.MidcurveRecurringStrip
                    msShortDescription = GetStripDescription()
                Case StrategyType.StripCombination
                    msShortDescription = GetStripSpreadDescription()
                Case StrategyType.Month_vs_Pack
                    msShortDescription = GetMonthVsPackDescription()
                Case StrategyType.Pack, StrategyType.Bundle, StrategyType.MidcurveBundle
                    msShortDescription = GetPackDescription()
                Case StrategyType.PackCombination, StrategyType.BundleCombination
                    msShortDescription = GetPackSpreadDescription()
                Case StrategyType.PackButterfly
                    msShortDescription = GetPackButterflyDescription()
                Case StrategyType.Crush
                    msShortDescription = GetCrushDescription()
                Case Else
                    ' assume everything a spread whether its calendar spread, covered spread etc.
                    msShortDescription = GetSimpleSpreadDescription()
            End Select
            ' A builder that yields blank text is logged, and the market's internal description is
            ' used instead.
            If String.IsNullOrWhiteSpace(msShortDescription) Then
                Trace.WriteLine(String.Format("MarketDisplay::GenerateDescriptions [{0}] {1} Desc: [{2}] No description generated!", moMarket.MarketID, moMarket.StrategyType.ToString, moMarket.InternalDescription), "Error")
                msShortDescription = moMarket.InternalDescription
            End If
        End If


    End Sub

    Private Function GetOutrightDescription() As String
        Dim lo As New MarketDescriptionBuilder
        lo.AddExpiryDate(moMarket)
        lo.AddContractTypeDetails(moMarket)
        Return lo.Description
    End Function

    ''' <summary>
    ''' Leg 0 is the reference every other leg is compared against, so at least one leg is needed.
    ''' Output is the strategy abbreviation, then each leg in order through AddLeg, then the ratio
    ''' if it is positive.
    ''' </summary>
    Private Function GetSimpleSpreadDescription() As String
        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        Dim loFirstLeg As APIPlus.MarketLeg = moMarket.Legs.Item(0)
        For liLoop As Integer = 0 To moMarket.Legs.Count - 1
            Dim loLeg As APIPlus.MarketLeg = moMarket.Legs.Item(liLoop)
            lo.AddLeg(loLeg, loFirstLeg, moMarket.Contract)
        Next
        lo.AddStrategyRatio(moMarket)
        Return lo.Description
    End Function

  
    ''' <summary>
    ''' Reads legs 0 to 2, so a crush is expected to have at least three legs. When all three share
    ''' the market's expiry date it is shown once; otherwise each leg's expiry is written, separated
    ''' by gaps.
    ''' </summary>
    Private Function GetCrushDescription() As String
        Dim lo As New MarketDescriptionBuilder
        If moMarket.ExpiryDate = moMarket.Legs.Item(0).Market.ExpiryDate AndAlso moMarket.ExpiryDate = moMarket.Legs.Item(1).Market.ExpiryDate AndAlso moMarket.ExpiryDate = moMarket.Legs.Item(2).Market.ExpiryDate Then
            lo.AddExpiryDate(moMarket)
        Else
            lo.AddExpiryDate(moMarket.Legs.Item(0).Market)
            lo.AddExpiryDate(moMarket.Legs.Item(1).Market)
            lo.AddExpiryDate(moMarket.Legs.Item(2).Market)
        End If
        Return lo.Description
    End Function


    Private Function GetStripDescription() As String
        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        lo.Append(GetStripDefinedDescription(0, moMarket.Legs.Count))
        Return lo.Description
    End Function


    Private Function GetStripSpreadDescription() As String
        Dim loFirstLeg As APIPlus.MarketLeg = moMarket.Legs.Item(0)
        ' Finds the first leg whose Group differs from leg 0. For example, groups 1,1,1,2,2,2 give
        ' 3, so legs 0 to 2 and legs 3 to 5 are each compressed as a strip; -1 sends the market to
        ' the plain spread listing.
        Dim liStart As Integer = moMarket.Legs.GetNextGroup(0)
        If (liStart < 0) Then
            Return GetSimpleSpreadDescription()
        End If
        Dim loSecondLeg As MarketLeg = moMarket.Legs.Item(liStart)
        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        lo.Append(GetStripDefinedDescription(0, liStart))
        lo.Append(GetStripDefinedDescription(liStart, moMarket.Legs.Count - liStart))
        Return lo.Description
    End Function
    ''' <summary>
    ''' Five flags start true and are cleared as the legs in the range break the daily, monthly,
    ''' quarterly, half-yearly or yearly spacing. A daily first leg rules out the month-based
    ''' patterns at once, and a non-daily one rules out the daily pattern.
    ''' </summary>
    Private Function GetStripDefinedDescription(ByVal piFirstLeg As Integer, ByVal piLegs As Integer) As String
        Dim loFirstLeg As APIPlus.MarketLeg = moMarket.Legs.Item(piFirstLeg)
        Dim lbIsDailyStrip As Boolean = True
        Dim lbIsMonthlyStrip As Boolean = True
        Dim lbIsQuarterlyStrip As Boolean = True
        Dim lbIsHalfYearly As Boolean = True
        Dim lbIsYearlyStrip As Boolean = True
        If Not loFirstLeg.Market.IsDaily Then
            lbIsDailyStrip = False
        Else
            lbIsMonthlyStrip = False
            lbIsQuarterlyStrip = False
            lbIsHalfYearly = False
            lbIsYearlyStrip = False
        End If

        ' Only single-lot legs can be compressed, so a first leg of +2 lists every leg separately.
        If Math.Abs(loFirstLeg.Volume) <> 1 Then
            lbIsDailyStrip = False
            lbIsMonthlyStrip = False
            lbIsQuarterlyStrip = False
            lbIsHalfYearly = False
            lbIsYearlyStrip = False
        End If
        Dim ldPrev As Date = loFirstLeg.Market.GetExpiryDate
        Dim ldExpiry As Date = Nothing
        For i As Integer = piFirstLeg + 1 To piFirstLeg + piLegs - 1
            Dim loLeg As MarketLeg = moMarket.Legs.Item(i)
            ' Each leg must repeat the first leg's volume, contract object and Details text;
            ' otherwise no strip is possible and the scan stops.
            If (loLeg.Volume <> loFirstLeg.Volume) OrElse (loFirstLeg.Market.Contract IsNot loLeg.Market.Contract) OrElse (loFirstLeg.Market.Details <> loLeg.Market.Details) Then
                lbIsDailyStrip = False
                lbIsMonthlyStrip = False
                lbIsQuarterlyStrip = False
                lbIsHalfYearly = False
                lbIsYearlyStrip = False
                Exit For
            End If
            ldExpiry = loLeg.Market.GetExpiryDate
            If loLeg.Market.IsDaily Then
                lbIsMonthlyStrip = False
                lbIsQuarterlyStrip = False
                lbIsHalfYearly = False
                lbIsYearlyStrip = False
                If ldPrev.AddDays(1) <> ldExpiry Then
                    lbIsDailyStrip = False
                    Exit For
                End If
            Else
                lbIsDailyStrip = False
                ' Each spacing is checked against the previous leg, so three legs each one month
                ' after the last keep only the monthly flag. With a single non-daily single-lot
                ' leg the loop never runs and every calendar flag stays true, which gives ":1m".
                If ldPrev.AddMonths(1) <> ldExpiry Then
                    lbIsMonthlyStrip = False
                End If
                If ldPrev.AddMonths(3) <> ldExpiry Then
                    lbIsQuarterlyStrip = False
                End If
                If ldPrev.AddMonths(6) <> ldExpiry Then
                    lbIsHalfYearly = False
                End If
                If ldPrev.AddMonths(12) <> ldExpiry Then
                    lbIsYearlyStrip = False
                End If
            End If
            ldPrev = ldExpiry
        Next
        ' No pattern held, so each leg is written against the group's first leg without a prefix,
        ' because the caller has already added it.
        If (lbIsDailyStrip = False) AndAlso (lbIsMonthlyStrip = False) AndAlso (lbIsQuarterlyStrip = False) AndAlso (lbIsHalfYearly = False) AndAlso (lbIsYearlyStrip = False) Then
            Dim loLegs As New MarketDescriptionBuilder
            For liLoop As Integer = piFirstLeg To piFirstLeg + piLegs - 1
                loLegs.AddLeg(moMarket.Legs.Item(liLoop), loFirstLeg, moMarket.Contract)
            Next
            Return loLegs.Description
        End If
        Dim lo As New MarketDescriptionBuilder
        ' Daily is tested first, then monthly, quarterly, half-yearly and yearly, so the shortest
        ' matching spacing wins.
        If (lbIsDailyStrip) Then
            lo.Append(GetStripDescriptionImp(loFirstLeg, piLegs, "d"))
        ElseIf (lbIsMonthlyStrip) Then
            lo.Append(GetStripDescriptionImp(loFirstLeg, piLegs, "m"))
        ElseIf (lbIsQuarterlyStrip) Then
            lo.Append(GetStripDescriptionImp(loFirstLeg, piLegs, "q"))
        ElseIf (lbIsHalfYearly) Then
            lo.Append(GetStripDescriptionImp(loFirstLeg, piLegs, "h"))
        ElseIf (lbIsYearlyStrip) Then
            lo.Append(GetStripDescriptionImp(loFirstLeg, piLegs, "y"))
        End If
        Return lo.Description
    End Function
    ''' <summary>
    ''' Writes only the first leg plus a count. For example, a +1 leg starting three monthly legs
    ''' gives "+&lt;expiry&gt; &lt;strike&gt;:3m".
    ''' </summary>
    Private Function GetStripDescriptionImp(ByVal poFirstLeg As APIPlus.MarketLeg, ByVal piLegs As Integer, ByVal psDifferential As String) As String
        Dim lo As New MarketDescriptionBuilder
        lo.AddVolume(poFirstLeg)
        lo.AddExpiryDate(poFirstLeg.Market)
        lo.AddContractTypeDetails(poFirstLeg.Market)
        lo.AddRepeater(piLegs, psDifferential)
        Return lo.Description
    End Function

    Private Function GetPackDescription() As String
        ' Needs a positive multiple of four legs. Convert.ToInt32 rounds half to even, so 6 legs
        ' give 1.5, rounded to 2, and 2 * 4 <> 6 falls back to the spread listing; 8 legs give
        ' ":2y".
        Dim liYears As Integer = Convert.ToInt32(moMarket.Legs.Count / 4)
        If (liYears = 0) OrElse (liYears * 4 <> moMarket.Legs.Count) Then
            Return GetSimpleSpreadDescription()
        End If
        Dim loFirstLeg As APIPlus.MarketLeg = moMarket.Legs.Item(0)
        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        lo.Append(GetPackDescriptionImp(loFirstLeg, liYears))
        Return lo.Description
    End Function
    Private Function GetMonthVsPackDescription() As String
        ' Leg 0 is the single month, and the rest must be a positive multiple of four, so 9 legs
        ' give 2 years.
        Dim liYears As Integer = Convert.ToInt32((moMarket.Legs.Count - 1) / 4)
        If (liYears = 0) OrElse (liYears * 4 <> moMarket.Legs.Count - 1) Then
            Return GetSimpleSpreadDescription()
        End If
        Dim loMonthLeg As APIPlus.MarketLeg = moMarket.Legs.Item(0)
        Dim loPackLeg As APIPlus.MarketLeg = moMarket.Legs.Item(1)

        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        lo.AddLeg(loMonthLeg, loMonthLeg, moMarket.Contract)
        lo.Append(GetPackDescriptionImp(loPackLeg, liYears))
        Return lo.Description
    End Function
    Private Function GetPackSpreadDescription() As String
        ' The count must be a positive multiple of eight, and the second pack begins halfway, so
        ' 16 legs give 2 years with the second pack at leg 8.
        Dim liYears As Integer = Convert.ToInt32(moMarket.Legs.Count / 8)
        If (liYears = 0) OrElse (liYears * 8 <> moMarket.Legs.Count) Then
            Return GetSimpleSpreadDescription()
        End If
        Dim loFirstLeg As APIPlus.MarketLeg = moMarket.Legs.Item(0)
        Dim loSecondLeg As APIPlus.MarketLeg = moMarket.Legs.Item(Convert.ToInt32(moMarket.Legs.Count / 2))
        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        lo.Append(GetPackDescriptionImp(loFirstLeg, liYears))
        lo.Append(GetPackDescriptionImp(loSecondLeg, liYears))
        Return lo.Description
    End Function
    Private Function GetPackButterflyDescription() As String
        ' Three equal packs need a positive multiple of twelve legs. With 24 legs each pack spans
        ' 2 years, and the later packs start at legs 8 and 16.
        Dim liYears As Integer = Convert.ToInt32(moMarket.Legs.Count / 12)
        If (liYears = 0) OrElse (liYears * 12 <> moMarket.Legs.Count) Then
            Return GetSimpleSpreadDescription()
        End If
        Dim loFirstLeg As APIPlus.MarketLeg = moMarket.Legs.Item(0)
        Dim loSecondLeg As APIPlus.MarketLeg = moMarket.Legs.Item(Convert.ToInt32(moMarket.Legs.Count / 3))
        Dim loThirdLeg As APIPlus.MarketLeg = moMarket.Legs.Item(Convert.ToInt32(moMarket.Legs.Count * 2 / 3))
        Dim lo As New MarketDescriptionBuilder
        lo.AddStrategyPrefix(moMarket.StrategyType)
        lo.Append(GetPackDescriptionImp(loFirstLeg, liYears))
        lo.Append(GetPackDescriptionImp(loSecondLeg, liYears))
        lo.Append(GetPackDescriptionImp(loThirdLeg, liYears))
        Return lo.Description
    End Function
    ''' <summary>
    ''' Works like GetStripDescriptionImp but always uses the yearly letter, so a pack is shown as
    ''' its first leg plus ":&lt;years&gt;y".
    ''' </summary>
    Private Function GetPackDescriptionImp(ByVal poFirstLeg As APIPlus.MarketLeg, ByVal piYears As Integer) As String
        Dim lo As New MarketDescriptionBuilder
        lo.AddVolume(poFirstLeg)
        lo.AddExpiryDate(poFirstLeg.Market)
        lo.AddContractTypeDetails(poFirstLeg.Market)
        lo.AddRepeater(piYears, "y")
        Return lo.Description
    End Function
End Class
