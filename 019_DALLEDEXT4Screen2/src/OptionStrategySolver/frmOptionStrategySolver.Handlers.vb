Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OptionStrategies

Namespace OptionStrategySolver
Partial Public Class frmOptionStrategySolver

#Region " IConfigHost "

    Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
        Get
            Return moCContext
        End Get
    End Property

    ''' <summary>The solver's settings (shared by every solver window) for the properties popup.</summary>
    Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim loBuilder As New ConfigBuilder(Me, moCContext)
        loBuilder.AddComponent(moConfig)
        Return loBuilder
    End Function

    ''' <summary>A setting changed in the popup: layout, shown values and futures scope follow at once.</summary>
    Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
        Try
            UpdateControlFutures()
            DisplayRefresh()
            SetFormSize()
            RaiseConfigChanged()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

#End Region

#Region " Strategy item events "

    ''' <summary>Runs a display update on the window's thread (strategy events come from the calculation timer).</summary>
    Private Sub RunOnGui(ByVal action As Action)
        If mbIsDisposed OrElse IsDisposed Then Exit Sub
        If InvokeRequired Then
            If IsHandleCreated Then BeginInvoke(action)
        Else
            action()
        End If
    End Sub

    Private Sub moStrategyItem_CalculationUpdate(sender As Object, e As StrategyCalculationEventArgs)
        RunOnGui(Sub()
                     Try
                         If sender IsNot moStrategyItem Then Exit Sub
                         UpdateLHS()
                         UpdateStrategyControls()
                         UpdateApplicableTemplateTabColors()
                         UpdateStrategyMarketDepthDisplay(Nothing)
                     Catch ex As Exception
                         modTrace.TraceException(TraceLevel.Error, ex, "", "")
                     End Try
                 End Sub)
    End Sub

    Private Sub moStrategyItem_Loaded(sender As Object, e As System.EventArgs)
        RunOnGui(Sub()
                     Try
                         If sender IsNot moStrategyItem Then Exit Sub
                         DisplayRefresh()
                     Catch ex As Exception
                         modTrace.TraceException(TraceLevel.Error, ex, "", "")
                     End Try
                 End Sub)
    End Sub

    ''' <summary>The strategy's market details arrived (it may now be another exchange strategy): the editors follow it.</summary>
    Private Sub moStrategyItem_NewMarketDetails(sender As Object, e As System.EventArgs)
        RunOnGui(Sub()
                     Try
                         If sender IsNot moStrategyItem Then Exit Sub
                         SyncLegEditorsToStrategyItemMarket()
                         UpdateStrategyControls()
                         UpdateLHS()
                     Catch ex As Exception
                         modTrace.TraceException(TraceLevel.Error, ex, "", "")
                     End Try
                 End Sub)
    End Sub

    Private Sub moStrategyItem_StrategyMarketDepthUpdate(sender As Object, poDepth As MarketDepth)
        RunOnGui(Sub()
                     Try
                         If sender IsNot moStrategyItem Then Exit Sub
                         UpdateStrategyMarketDepthDisplay(poDepth)
                     Catch ex As Exception
                         modTrace.TraceException(TraceLevel.Error, ex, "", "")
                     End Try
                 End Sub)
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' The side templates are applied with: buy side unless the settings ask for sell-side bias;
    ''' the Buy/Sell button turns it the other way.
    ''' </summary>
    Private Function IsBuySideBiased() As Boolean
        Return Not (moConfig.SellSideBiased Xor mbIsOppositeBias)
    End Function

    Private Function GetDisplayVolume(ByVal poPriceVolume As PriceVolume) As String
        If poPriceVolume Is Nothing OrElse poPriceVolume.IsEmpty Then Return "- -"
        Return poPriceVolume.Volume.ToString()
    End Function

    ''' <summary>The strips and leg editors take the display font size of the settings.</summary>
    Private Sub UpdateGlobalFonts()
        Try
            Dim loStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay
            Dim loFont As New Font(Me.Font.FontFamily, loStyle.FontSize, loStyle.FontStyle)
            For Each loStrip As ToolStrip In New ToolStrip() {tsTools, tsSolvedName, tsResults, tsMarket}
                loStrip.Font = loFont
            Next
            For Each loEditor As StrategyLegEditor In moLegEditors
                loEditor.Font = loFont
            Next
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>Tool tips of the buttons (shown by ttTips), on or off with the shared ShowTooltips setting.</summary>
    Private Sub SetAllToolTips()
        Try
            Dim lbShow As Boolean = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            ttTips.Active = lbShow
            For Each loStrip As ToolStrip In New ToolStrip() {tsTools, tsSolvedName, tsResults, tsMarket}
                For Each loItem As ToolStripItem In loStrip.Items
                    loItem.AutoToolTip = lbShow
                Next
            Next
            btnProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties and settings.")
            btnClear.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Clear all legs.")
            btnSave.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save the strategy to the saved strategies.")
            btnBuySell.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Reverse the side of the strategy.")
            btnStrip.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Repeat the strategy over following months.")
            btnControlFutures.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Futures price scope: L linked month, G global.")
            btnRFQ.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Send a request for quote for the strategy.")
            btnSendToQuoteboard.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Show the strategy market in a quote board.")
            btnTheoDelta.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Cover the strategy with a future leg.")
            btnTheoWeightedDelta.ToolTipText = btnTheoDelta.ToolTipText
            btnTheoPrice.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Trade the strategy.")
            btnPitTrade.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Enter a pit trade for the strategy.")
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>The trade card for the strategy, under the clicked button.</summary>
    Private Sub TradeStrategy(ByVal poButton As ToolStripItem)
        Try
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.IsValid() Then
                Dim loLocation As Point = If(poButton.Owner IsNot Nothing, poButton.Owner.PointToScreen(New Point(poButton.Bounds.Left, poButton.Bounds.Bottom)), Me.Location)
                Dialogs.StrategyConfirm(moStrategyItem, False, loLocation)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region " Button handlers "

    ''' <summary>
    ''' A template button checked (a click: the buttons check on click) applies its template, unless
    ''' the strategy has it already (the buttons are checked for the template in force, too).
    ''' </summary>
    Private Sub btnStrategyTemplate_CheckedChanged(sender As Object, e As EventArgs) Handles btnStrategyTemplate1.CheckedChanged, btnStrategyTemplate2.CheckedChanged
        Dim loButton = CType(sender, ToolStripButton)
        If Not loButton.Checked OrElse moStrategyItem Is Nothing OrElse moStrategyItem.Template Is loButton.Tag Then Exit Sub
        If loButton Is btnStrategyTemplate1 Then ApplyTemplateInButton1() Else ApplyTemplateInButton2()
    End Sub

    ''' <summary>Reverses the strategy: the template in force is applied again with the other bias.</summary>
    Private Sub btnBuySell_Click(sender As Object, e As EventArgs) Handles btnBuySell.Click
        Try
            mbIsOppositeBias = Not mbIsOppositeBias
            Dim loLegs As List(Of IStrategyLeg) = GetEditorLegs().ConvertAll(Of IStrategyLeg)(Function(leg) leg)
            Dim loTemplate As Templates.StrategyTemplateBase = If(moStrategyItem IsNot Nothing, moStrategyItem.Template, Nothing)
            If loTemplate IsNot Nothing Then
                loTemplate.ApplyStrategy(loLegs, IsBuySideBiased())
            Else
                For Each loLeg As IStrategyLeg In loLegs
                    If loLeg.BuySell = BuySell.Buy Then
                        loLeg.BuySell = BuySell.Sell
                    ElseIf loLeg.BuySell = BuySell.Sell Then
                        loLeg.BuySell = BuySell.Buy
                    End If
                Next
            End If
            RefreshEditors()
            UpdateStrategyItem()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>Keeps the strategy in the saved strategies (ANTS1 users).</summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.IsValid() Then
                OptionSavedStrategy.SavedStrategies.Instance.AddStrategyItem(moStrategyItem)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>Picks the last month of a strip; the legs are repeated for each month up to it.</summary>
    Private Sub btnStrip_Click(sender As Object, e As EventArgs) Handles btnStrip.Click
        Try
            If moStrategyItem Is Nothing OrElse moStrategyItem.Legs.Count = 0 Then Exit Sub
            Dim loMarket As Market = moStrategyItem.Legs(0).Market
            If loMarket Is Nothing OrElse loMarket.Contract Is Nothing Then Exit Sub
            Dim loEditor As New GridEditors.frmStripEditor(loMarket.ExpiryDate, loMarket.Contract, AddressOf AddStripLegs)
            loEditor.StartPosition = FormStartPosition.Manual
            loEditor.Location = tsSolvedName.PointToScreen(New Point(btnStrip.Bounds.Left, btnStrip.Bounds.Bottom))
            loEditor.Show(Me)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>Switches the futures price scope between linked month (L) and the default scope (G).</summary>
    Private Sub btnControlFutures_Click(sender As Object, e As EventArgs) Handles btnControlFutures.Click
        Try
            If moConfig.FuturesPriceCalculationScope = FuturesPriceCalculationScopeType.LinkedMonth Then
                moConfig.FuturesPriceCalculationScope = If(moConfig.DefaultFuturesPriceScope = FuturesPriceCalculationScopeType.LinkedMonth, FuturesPriceCalculationScopeType.RelativeToSelectedDate, moConfig.DefaultFuturesPriceScope)
            Else
                moConfig.FuturesPriceCalculationScope = FuturesPriceCalculationScopeType.LinkedMonth
            End If
            UpdateControlFutures()
            ' The legs take the scope when they are made: the strategy is rebuilt with it.
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Legs.Count > 0 Then
                Dim loLegs As New List(Of StrategyLegBase)
                For Each loLeg As StrategyLegBase In moStrategyItem.Legs
                    If TypeOf loLeg Is StrategyFutureLeg Then
                        loLegs.Add(New StrategyFutureLeg(loLeg.Market, loLeg.BuySell, loLeg.Ratio, moConfig.FuturesPriceCalculationScope, loLeg.LegPrice, loLeg.LegDelta))
                    Else
                        loLegs.Add(New StrategyOptionLeg(loLeg.Market, loLeg.BuySell, loLeg.Ratio, moConfig.FuturesPriceCalculationScope))
                    End If
                Next
                Dim leScope As FuturesPriceCalculationScopeType = moConfig.FuturesPriceCalculationScope
                Dim loStrategy As New StrategyItem()
                loStrategy.AddLegs(loLegs)
                ' AddStrategyItem clears the window, which puts the default scope back.
                AddStrategyItem(loStrategy)
                moConfig.FuturesPriceCalculationScope = leScope
                UpdateControlFutures()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnRFQ_Click(sender As Object, e As EventArgs) Handles btnRFQ.Click
        Try
            If moStrategyItem Is Nothing Then Exit Sub
            Dim lsError As String = moStrategyItem.CreateRFQUDS()
            If lsError <> "" Then
                Dialogs.Confirm(Me, lsError, ResourceManager.GetResourceString(Me.GetType(), "RFQ"), False, True, True)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnSendToQuoteboard_Click(sender As Object, e As EventArgs) Handles btnSendToQuoteboard.Click
        Try
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Market IsNot Nothing Then
                GlobalCore.NewWindow(T4ClientWindow.QuoteBoard, moStrategyItem.Market.Contract, moStrategyItem.Market.MarketID, Nothing, GlobalCore.Account)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>The strategy's theo, or a price, size or edge of its market: the trade card opens under it.</summary>
    Private Sub PriceButton_Click(sender As Object, e As EventArgs) Handles btnTheoPrice.Click, btnBidSize.MouseUp, btnBidPrice.MouseUp, btnBidEdge.MouseUp, btnOfferPrice.MouseUp, btnOfferSize.MouseUp, btnOfferEdge.MouseUp
        TradeStrategy(TryCast(sender, ToolStripItem))
    End Sub

    ''' <summary>The strategy's delta: a future leg covering it is added.</summary>
    Private Sub DeltaButton_MouseUp(sender As Object, e As EventArgs) Handles btnTheoDelta.MouseUp, btnTheoWeightedDelta.MouseUp
        Try
            CoverStrategy()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>The tool strip's height changes with its font: the top panel keeps room for the strips.</summary>
    Private Sub tsTools_SizeChanged(sender As Object, e As EventArgs) Handles tsTools.SizeChanged
        SetPanelOneMinSize()
    End Sub

    ''' <summary>A closing solver leaves its size and splitter in the solver settings, where the next solver window opens with them.</summary>
    Private Sub frmOptionStrategySolver_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.Cancel Then Exit Sub
        moConfig.OrginalHeight = Height
        moConfig.OrginalWidth = Width
        moConfig.OrginalSplitterDistance = scSplitter.SplitterDistance
    End Sub

#End Region

End Class
End Namespace
