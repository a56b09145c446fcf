Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.MarketData
Imports DALLEDEX.T4Chart.Scripting
Imports DALLEDEX.T4Chart.Studies.Definitions
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Controls.Chart.Markets

Namespace ChartControls

    ''' <summary>
    ''' The chart window's control: T4Chart's TradeChart (ChartControl) showing a contract (as a
    ''' continuation of its expiries) or one market, plus a second market, with the order volume
    ''' the chart's orders use. The chart's events are passed on to the window. Its menu puts
    ''' studies, drawing tools and custom (scripted) studies on the chart.
    ''' </summary>
    Public Class Chart
        Inherits UserControl

        ''' <summary>
        ''' The chart's events are re-raised under this control. The three order events pass the
        ''' chart's args on with this control as sender. PullAll passes only the sender.
        ''' </summary>
        Public Event OrderSubmit As EventHandler(Of OrderSubmitEventArgs)
        Public Event OrderRevise As EventHandler(Of OrderReviseEventArgs)
        Public Event OrderPull As EventHandler(Of OrderPullEventArgs)
        Public Event PullAll(sender As Object)
        Public Event ConfigurationRequest(e As ConfigurationRequestEventArgs)
        Public Event ChartConfigChanged()
        Public Event ReloadRequest()
        Public Event SetDefaultWindow()
        Public Event SaveCopy()
        Public Event SecondaryMarketRequest()
        Public Event ActiveMarketChanged As EventHandler

        ''' <summary>
        ''' Created in the constructor and docked to fill the control. WithEvents lets the handlers
        ''' in the Chart events region pass its events on to the window.
        ''' </summary>
        Private WithEvents moChart As TradeChart
        ''' <summary>
        ''' Shared by every ContractExpiryMarket this control creates, for the primary and the
        ''' secondary market. GetAdditionalConfigurationParameters adds it to the chart's
        ''' properties. A change to it raises ContinuationPropertiesChanged, which rebuilds a
        ''' contract chart.
        ''' </summary>
        Private WithEvents moContinuation As New ContinuationChartProperties
        ''' <summary>
        ''' The primary and secondary markets this control created and owns. Each is disposed when
        ''' SetPrimary or SetSecondary replaces it, or in Dispose.
        ''' </summary>
        Private moPrimary As IMarket
        Private moSecondary As IMarket
        ''' <summary>
        ''' Set only by LoadChart(Contract). It is Nothing for a single-market chart, so a
        ''' continuation change rebuilds only a chart of a whole contract.
        ''' </summary>
        Private moPrimaryContract As Contract
        ''' <summary>
        ''' Stays at 1 or more, because the OrderVolume setter ignores values of 0 or below.
        ''' </summary>
        Private mintOrderVolume As Integer = 1
        ''' <summary>
        ''' Flipped only by ToggleAlertSubmit. SaveSettings does not store it, so it starts False in
        ''' each new control.
        ''' </summary>
        Private mblnAlertSubmit As Boolean
        ''' <summary>
        ''' The chart's context menu. Its three top items are fixed; moMenu_Opening rebuilds their
        ''' drop-downs each time the menu opens.
        ''' </summary>
        Private WithEvents moMenu As New ContextMenuStrip
        Private ReadOnly mnuStudies As New ToolStripMenuItem(GetResourceString(GetType(Chart), "Add Study"))
        Private ReadOnly mnuTools As New ToolStripMenuItem(GetResourceString(GetType(Chart), "Drawing Tools"))
        Private ReadOnly mnuCustom As New ToolStripMenuItem(GetResourceString(GetType(Chart), "Custom Studies"))

        ''' <summary>
        ''' Builds the chart, docks it to fill, gives it the three-item menu and hosts it. No market
        ''' is loaded until LoadChart is called.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            moChart = New TradeChart
            moChart.Dock = DockStyle.Fill
            moMenu.Items.AddRange(New ToolStripItem() {mnuStudies, mnuTools, mnuCustom})
            moChart.ContextMenuStrip = moMenu
            Me.Controls.Add(moChart)
        End Sub

#Region " Properties "

        Public ReadOnly Property ChartControl As TradeChart
            Get
                Return moChart
            End Get
        End Property

        ''' <summary>
        ''' The quantity of the orders placed from the chart (1 until set or loaded).
        ''' </summary>
        Public Property OrderVolume As Integer
            Get
                Return mintOrderVolume
            End Get
            Set(value As Integer)
                ' A zero or negative value leaves the old volume in place. For example, with the
                ' volume at 3, setting 0 keeps 3. LoadSettings relies on this check.
                If value > 0 Then mintOrderVolume = value
            End Set
        End Property

        ''' <summary>
        ''' True while clicks on the chart's price scale are meant to submit alerts (toggled by
        ''' the window's T key).
        ''' </summary>
        Public ReadOnly Property AlertSubmit As Boolean
            Get
                Return mblnAlertSubmit
            End Get
        End Property

        ''' <summary>
        ''' ActiveMarket, SecondaryMarket, Markets and ChartIntervalDescription are read straight
        ''' from the TradeChart, not from moPrimary or moSecondary.
        ''' </summary>
        Public ReadOnly Property ActiveMarket As IMarket
            Get
                Return moChart.ActiveMarket
            End Get
        End Property

        Public ReadOnly Property SecondaryMarket As IMarket
            Get
                Return moChart.SecondaryMarket
            End Get
        End Property

        Public ReadOnly Property Markets As IList(Of IMarket)
            Get
                Return moChart.Markets
            End Get
        End Property

        Public ReadOnly Property ChartIntervalDescription As String
            Get
                Return moChart.ChartIntervalDescription
            End Get
        End Property

#End Region

#Region " Markets "

        ''' <summary>
        ''' Charts a whole contract: the market shown follows its continuation settings.
        ''' </summary>
        Public Sub LoadChart(ByVal poContract As Contract)
            ' The contract is recorded before the market is built, so a later continuation change
            ' can rebuild the chart from it.
            moPrimaryContract = poContract
            SetPrimary(New ContractExpiryMarket(poContract, moContinuation))
        End Sub

        Public Sub LoadChart(ByVal poMarket As Market)
            ' Cleared so that a continuation change no longer reloads the contract charted before.
            moPrimaryContract = Nothing
            SetPrimary(New SingleMarket(poMarket))
        End Sub

        ''' <summary>
        ''' The secondary contract is not remembered. The continuation handler reloads only the
        ''' primary chart.
        ''' </summary>
        Public Sub LoadSecondary(ByVal poContract As Contract)
            SetSecondary(New ContractExpiryMarket(poContract, moContinuation))
        End Sub

        Public Sub LoadSecondary(ByVal poMarket As Market)
            SetSecondary(New SingleMarket(poMarket))
        End Sub

        ''' <summary>
        ''' The new market is stored, given to the continuation settings and loaded into the chart
        ''' before the old one is disposed. The chart therefore switches away from the old market
        ''' before it is released. The continuation's Market is set even for a SingleMarket.
        ''' </summary>
        Private Sub SetPrimary(ByVal poMarket As IMarket)
            Dim loOld As IMarket = moPrimary
            moPrimary = poMarket
            moContinuation.Market = poMarket
            moChart.LoadChart(poMarket)
            If loOld IsNot Nothing Then loOld.Dispose()
        End Sub

        ''' <summary>
        ''' Same order as SetPrimary: load the new secondary market into the chart, then dispose the
        ''' one it replaces.
        ''' </summary>
        Private Sub SetSecondary(ByVal poMarket As IMarket)
            Dim loOld As IMarket = moSecondary
            moSecondary = poMarket
            moChart.LoadSecondary(poMarket)
            If loOld IsNot Nothing Then loOld.Dispose()
        End Sub

        ''' <summary>
        ''' LoadChart(Contract) builds a new ContractExpiryMarket on the changed settings, and
        ''' SetPrimary disposes the previous one.
        ''' </summary>
        Private Sub moContinuation_ContinuationPropertiesChanged(sender As Object, e As EventArgs) Handles moContinuation.ContinuationPropertiesChanged
            ' A contract chart is rebuilt on its new continuation.
            If moPrimaryContract IsNot Nothing Then LoadChart(moPrimaryContract)
        End Sub

#End Region

#Region " Toolbar commands "

        Public Sub ReloadChart()
            moChart.ReloadChart()
        End Sub

        Public Sub ToggleCrosshairs()
            moChart.ToggleCrosshairs()
        End Sub

        Public Sub ToggleGlobalCrosshairs()
            moChart.ToggleGlobalCrosshairs()
        End Sub

        Public Sub ToggleTrading()
            moChart.ToggleTrading()
        End Sub

        ''' <summary>
        ''' Only flips the local flag; the TradeChart is not told. The window reads AlertSubmit to
        ''' decide what a price-scale click does.
        ''' </summary>
        Public Sub ToggleAlertSubmit()
            mblnAlertSubmit = Not mblnAlertSubmit
        End Sub

        Public Sub ToggleOrderDisplay()
            moChart.ToggleOrderDisplay()
        End Sub

        Public Sub ToggleSummaries()
            moChart.ToggleSummaries()
        End Sub

        Public Sub ToggleAllScales()
            moChart.ToggleAllScales()
        End Sub

        Public Sub TogglePriceValueScales()
            moChart.TogglePriceValueScales()
        End Sub

        Public Sub ToggleTimeScale()
            moChart.ToggleTimeScale()
        End Sub

        Public Sub ClearDrawingTools()
            moChart.ClearDrawingTools()
        End Sub

        Public Sub ClearStudies()
            moChart.ClearStudies()
        End Sub

#End Region

#Region " Studies, drawing tools and custom studies "

        ''' <summary>
        ''' Fills the menu as it opens: the built-in studies by category (their StudyAttribute
        ''' metadata), the drawing tools (the next click in a panel draws one), the custom studies
        ''' kept in the ScriptRegistry and a new one, each opened in the script editor.
        ''' </summary>
        Private Sub moMenu_Opening(sender As Object, e As ComponentModel.CancelEventArgs) Handles moMenu.Opening
            ' Cleared and refilled on every opening. Studies, tools and scripts added since the
            ' last opening therefore appear, such as a script saved in a ScriptEditor.
            mnuStudies.DropDownItems.Clear()
            ' Groups are sorted by GroupName, and the studies inside a group by StudyName.
            For Each loGroup In TradeChart.AvailableStudies.GroupBy(Function(d) d.GroupName).OrderBy(Function(g) g.Key)
                Dim loGroupItem As New ToolStripMenuItem(loGroup.Key)
                For Each loDefinition As IStudyDefinition In loGroup.OrderBy(Function(d) d.StudyName)
                    ' The ID is copied to a local, so each menu item's click lambda adds its own
                    ' study.
                    Dim lsStudyID As String = loDefinition.StudyID
                    loGroupItem.DropDownItems.Add(loDefinition.StudyName, Nothing, Sub() moChart.AddStudy(lsStudyID))
                Next
                mnuStudies.DropDownItems.Add(loGroupItem)
            Next

            mnuTools.DropDownItems.Clear()
            For Each leTool As ChartTool In [Enum].GetValues(GetType(ChartTool))
                ' Clicking an item makes that tool the chart's current tool; per the summary, the
                ' next click in a panel draws it.
                Dim loItem As New ToolStripMenuItem(GetEnumValueDescription(leTool), Nothing, Sub() moChart.ChartTool = leTool)
                ' Compares the chart's current tool with this item's tool. Only the current tool's
                ' item is checked.
                loItem.Checked = moChart.ChartTool = leTool
                mnuTools.DropDownItems.Add(loItem)
            Next

            mnuCustom.DropDownItems.Clear()
            ' Each saved script gets an item that opens its editor. The item added after the loop
            ' passes Nothing, which opens a blank editor for a new study.
            For Each loScript As ScriptedStudyDefinition In ScriptRegistry.Instance.AllScripts.OrderBy(Function(d) d.StudyName)
                mnuCustom.DropDownItems.Add(loScript.StudyName, Nothing, Sub() ShowScriptEditor(loScript))
            Next
            mnuCustom.DropDownItems.Add(GetResourceString(GetType(Chart), "New Custom Study..."), Nothing, Sub() ShowScriptEditor(Nothing))
        End Sub

        ''' <summary>
        ''' Opens the script editor of a custom study (Nothing: a new one); a saved script's editor
        ''' already open (ScriptEditorWindowManager) comes to the front instead.
        ''' </summary>
        Private Sub ShowScriptEditor(ByVal poScript As ScriptedStudyDefinition)
            Dim loEditor As ScriptEditor = Nothing
            ' The window manager is asked only for a saved script. If the window it returns is not
            ' a ScriptEditor, TryCast gives Nothing and a new editor is opened.
            If poScript IsNot Nothing Then loEditor = TryCast(T4Controls.Chart.Scripting.ScriptEditorWindowManager.Instance.GetEditorWindow(poScript), ScriptEditor)
            If loEditor Is Nothing Then
                loEditor = New ScriptEditor(moChart, poScript)
                ' The new editor is owned by the form hosting this control. FindForm gives Nothing
                ' when the control is not on a form.
                loEditor.Show(FindForm())
            End If
            ' Runs in both cases, so a reused editor is brought forward as well.
            loEditor.Activate()
        End Sub

#End Region

#Region " Configuration and settings "

        ''' <summary>
        ''' getparams adds the window's own components (window sharing …) to the chart's
        ''' properties, after the chart's groups and the continuation settings.
        ''' </summary>
        Public Sub GetAdditionalConfigurationParameters(ByVal getparams As Action(Of ConfigBuilder))
            ' The chart calls the lambda with its own list of items. Those items go into the
            ' builder first, then the list is cleared. The continuation settings and the caller's
            ' additions follow, and the builder's contents refill the list. Clearing before
            ' AddRange keeps the chart's own items from appearing twice.
            moChart.GetAdditionalConfigurationParameters(Sub(items)
                                                             Dim loBuilder As New ConfigBuilder(moChart, moChart.ConfigContext)
                                                             loBuilder.AddParams(items, True)
                                                             items.Clear()
                                                             loBuilder.AddComponent(moContinuation)
                                                             If getparams IsNot Nothing Then getparams(loBuilder)
                                                             items.AddRange(loBuilder)
                                                         End Sub)
        End Sub

        Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            ' With no node, nothing is written.
            If poNode Is Nothing Then Exit Sub
            ' An existing ChartSettings child is replaced, not added to, so repeated saves into
            ' one node leave a single element.
            Dim loOld As XmlNode = poNode.SelectSingleNode("child::ChartSettings")
            If loOld IsNot Nothing Then poNode.RemoveChild(loOld)
            Dim loNode As XmlElement = poNode.OwnerDocument.CreateElement("ChartSettings")
            poNode.AppendChild(loNode)
            ' The order volume is an attribute of ChartSettings; the TradeChart writes its own
            ' settings into the same element.
            loNode.SetAttribute("OrderVolume", mintOrderVolume.ToString)
            moChart.SaveSettings(loNode)
        End Sub

        Public Sub LoadSettings(ByVal poNode As XmlNode)
            If poNode Is Nothing Then Exit Sub
            Dim loNode As XmlNode = poNode.SelectSingleNode("child::ChartSettings")
            If loNode Is Nothing Then Exit Sub
            ' A missing attribute reads as "1". Text that is not a number fails TryParse and
            ' leaves the volume unchanged. The OrderVolume setter then rejects values of 0 or
            ' below. For example, "5" gives 5, while "0" or "abc" keep the current volume.
            Dim lsVolume As String = GetAttribute(loNode, "OrderVolume", "1")
            Dim liVolume As Integer
            If Integer.TryParse(lsVolume, liVolume) Then Me.OrderVolume = liVolume
            ' The chart reads its settings from the same ChartSettings element SaveSettings wrote
            ' them to.
            moChart.LoadSettings(loNode)
        End Sub

#End Region

#Region " Chart events "

        Private Sub moChart_OrderSubmit(sender As Object, e As OrderSubmitEventArgs) Handles moChart.OrderSubmit
            RaiseEvent OrderSubmit(Me, e)
        End Sub

        Private Sub moChart_OrderRevise(sender As Object, e As OrderReviseEventArgs) Handles moChart.OrderRevise
            RaiseEvent OrderRevise(Me, e)
        End Sub

        Private Sub moChart_OrderPull(sender As Object, e As OrderPullEventArgs) Handles moChart.OrderPull
            RaiseEvent OrderPull(Me, e)
        End Sub

        Private Sub moChart_PullAll(sender As Object, e As OrderPullEventArgs) Handles moChart.PullAll
            RaiseEvent PullAll(Me)
        End Sub

        ''' <summary>
        ''' The chart's args object itself is passed on, so the window works on the instance the
        ''' chart raised.
        ''' </summary>
        Private Sub moChart_ConfigurationRequest(sender As Object, e As ConfigurationRequestEventArgs) Handles moChart.ConfigurationRequest
            RaiseEvent ConfigurationRequest(e)
        End Sub

        Private Sub moChart_ChartConfigChanged(sender As Object, e As EventArgs) Handles moChart.ChartConfigChanged
            RaiseEvent ChartConfigChanged()
        End Sub

        Private Sub moChart_ReloadRequest(sender As Object, e As EventArgs) Handles moChart.ReloadRequest
            RaiseEvent ReloadRequest()
        End Sub

        Private Sub moChart_SetDefaultWindow(sender As Object, e As EventArgs) Handles moChart.SetDefaultWindow
            RaiseEvent SetDefaultWindow()
        End Sub

        Private Sub moChart_SaveCopy(sender As Object, e As EventArgs) Handles moChart.SaveCopy
            RaiseEvent SaveCopy()
        End Sub

        Private Sub moChart_SecondaryMarketRequest(sender As Object, e As EventArgs) Handles moChart.SecondaryMarketRequest
            RaiseEvent SecondaryMarketRequest()
        End Sub

        Private Sub moChart_ActiveMarketChanged(sender As Object, e As EventArgs) Handles moChart.ActiveMarketChanged
            RaiseEvent ActiveMarketChanged(Me, e)
        End Sub

#End Region

        ''' <summary>
        ''' Disposes the two markets this control created. moChart is a child control, so
        ''' MyBase.Dispose disposes it.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                If moPrimary IsNot Nothing Then moPrimary.Dispose()
                If moSecondary IsNot Nothing Then moSecondary.Dispose()
                moPrimary = Nothing
                moSecondary = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
