Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.T4Screen2.OrderTemplateManagement

''' <summary>
''' The rest of the volume pad: its state, the wiring of its controls and of the contract position,
''' the order-type tabs and the layout of the order switch row.
''' </summary>
Partial Public Class VolumeButtons

    Private Const DEF_FONTSIZE As Integer = 8
    Private Const DEF_PriceWidth As Integer = 68
    Private Const DEF_MINWIDTH As Integer = 120

    Private moContractPosition As ContractPosition
    Private moActivation As APIPlus.Activation
    Private moMOC As MarketOnClose
    Private mePriceType As PriceType = PriceType.Market
    Private meOrderlink As OrderLink = OrderLink.None
    Private meCurrentVolume As CurrentVolumeType = CurrentVolumeType.LEFT
    Private moNumPickerBar As NumPickerBar2
    Private meScreenOrderType As ScreenOrderType = ScreenOrderType.All
    Private meOrderToolbar As OrderToolbarType = OrderToolbarType.Default
    Private meRightClickFixedPriceType As PriceType = PriceType.Undefined
    Private miDefaultLeftVolume As Integer = 1

    Private mblnEnableRightClickVolume As Boolean = True
    Private mblnEnableRightClickNet As Boolean = False
    Private mblnShowPull As Boolean = True
    Private mblnOCOOrdersEnabled As Boolean = True
    Private mblnTrailEnabled As Boolean = True
    Private mblnIsTrail As Boolean
    Private mblnIsGTC As Boolean
    Private mblnIsMaxShow As Boolean
    Private mblnHideOrderTypes As Boolean
    Private mblnQueueOrdersOnly As Boolean
    Private mblnSettingOrderType As Boolean
    Private mblnBeginDisplayUpdate As Boolean
    Private mblnInitialized As Boolean
    Private mblnHandlersAdded As Boolean
    Private mblnPositionRegistered As Boolean
    Private mstrTemplateID As String = ""

    ''' <summary>The order template picked on the template tabs ("" while none is).</summary>
    Public ReadOnly Property TemplateID() As String
        Get
            Return mstrTemplateID
        End Get
    End Property

#Region " Wiring "

    ''' <summary>Hooks the control events the pad's handlers have no Handles clause for (once).</summary>
    Private Sub AddHandlers()
        ' Runs once. A second pass would hook every handler again, and each event would then run
        ' its handler twice.
        If mblnHandlersAdded Then Exit Sub
        mblnHandlersAdded = True

        AddHandler Me.GotFocus, AddressOf VolumeButtons_GotFocus
        AddHandler Me.Resize, AddressOf VolumeButtons_Resize
        AddHandler Me.FontChanged, AddressOf VolumeButtons_FontChanged
        AddHandler numLeftVolume.GotFocus, AddressOf numLeftVolume_GotFocus
        AddHandler numLeftVolume.SizeChanged, AddressOf numLeftVolume_SizeChanged
        ' Only a text change that parses to a value reaches numLeftVolume_TextChanged, so an
        ' emptied or half-typed box fires nothing.
        AddHandler numLeftVolume.TextChanged, Sub(sender As Object, e As System.EventArgs)
                                                  If numLeftVolume.Value.HasValue Then numLeftVolume_TextChanged()
                                              End Sub
        AddHandler numRightVolume.GotFocus, AddressOf numRightVolume_GotFocus
        AddHandler ddcbOCOs.CheckedChanged, AddressOf ddcbOCOs_CheckedChanged
        AddHandler bbFlatten.Click, AddressOf bbFlatten_Click
        ' Trail, GTC and alert share one handler. The alert switch also runs
        ' bcbAlert_CheckedChanged through its Handles clause, so a toggle of it does both.
        AddHandler bcbTrail.CheckedChanged, AddressOf Modifier_CheckedChanged
        AddHandler bcbGTC.CheckedChanged, AddressOf Modifier_CheckedChanged
        AddHandler bcbAlert.CheckedChanged, AddressOf Modifier_CheckedChanged
        AddHandler OCOBar.SuggestedSizeChanged, AddressOf OCOBar_SuggestedSizeChanged
        AddHandler OCOBar.OrderSubmitted, AddressOf OCOBar_OrderSubmitted
        ' CheckVolume is how the OCO bar asks for each leg's volume in AddOrder. The handler
        ' writes it into the ByRef argument, and zero or less makes the bar refuse the leg.
        AddHandler OCOBar.CheckVolume, AddressOf OCOBar_CheckVolume
        AddHandler AutoOCOBar.SuggestedSizeChanged, AddressOf AutoOCOBar_SuggestedSizeChanged
        AddHandler StopLimitBar.SuggestedSizeChanged, AddressOf StopLimitBar_SuggestedSizeChanged
        AddHandler pnlRightClick.Click, AddressOf pnlRightClick_Click
    End Sub

    Private Sub bbReverse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbReverse.Click
        ' The pad itself does not reverse anything; whoever handles ReversePosition does the work.
        RaiseEvent ReversePosition()
    End Sub

    ''' <summary>The alert switch shows the alert settings row under the pad.</summary>
    Private Sub bcbAlert_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbAlert.CheckedChanged
        pnlAlert.Visible = bcbAlert.Checked
        ' The pad's minimum size is worked out again so it grows or shrinks with the alert row.
        SetMinSize()
    End Sub

    Private Sub RegisterContractPositionEvents()
        ' Does nothing without a position or when already hooked, so repeated calls never double
        ' the handlers.
        If moContractPosition Is Nothing OrElse mblnPositionRegistered Then Exit Sub
        AddHandler moContractPosition.Loaded, AddressOf moContractPosition_Loaded
        AddHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        ' AddressOf picks whichever moContractPosition_PositionUpdate overload matches each
        ' event's signature. Both events end in the same refresh of the net label.
        AddHandler moContractPosition.AccountChanged, AddressOf moContractPosition_PositionUpdate
        AddHandler moContractPosition.PositionUpdate, AddressOf moContractPosition_PositionUpdate
        mblnPositionRegistered = True
        ' A position that is already complete is treated as loaded at once, so the pad is set up
        ' without waiting for a Loaded event.
        If moContractPosition.Complete Then moContractPosition_Loaded()
    End Sub

    Private Sub DeregisterContractPositionEvents()
        If moContractPosition Is Nothing OrElse Not mblnPositionRegistered Then Exit Sub
        ' Each RemoveHandler must name the same method that RegisterContractPositionEvents hooked,
        ' or the handler stays attached.
        RemoveHandler moContractPosition.Loaded, AddressOf moContractPosition_Loaded
        RemoveHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        RemoveHandler moContractPosition.AccountChanged, AddressOf moContractPosition_PositionUpdate
        RemoveHandler moContractPosition.PositionUpdate, AddressOf moContractPosition_PositionUpdate
        mblnPositionRegistered = False
    End Sub

    Private Sub moContractPosition_MarketChanged(ByVal poCenterPrice As Price?)
        ' The centre price is not used; a market change rebuilds everything as a fresh load would.
        moContractPosition_Loaded()
    End Sub

    ''' <summary>
    ''' A loaded (or changed) market rebuilds the lists its order types allow and resets the pad to
    ''' plain click trading.
    ''' </summary>
    Private Sub moContractPosition_Loaded()
        ' Position events may arrive on another thread. A disposed pad is left alone, and other
        ' calls are queued onto the UI thread with BeginInvoke and then return.
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf moContractPosition_Loaded))
            Exit Sub
        End If
        Try
            If Not IsLoaded Then Exit Sub
            ' The tabs and lists are built before the switch row is laid out.
            ' UpdateOrderToolbarDisplay shows the order-type, OCO and activation switches only
            ' when their Count() is above zero.
            CreatePriceTypeTabs()
            CreateOCOList()
            CreateActivationList()
            ' A new Activation is made for the current market on each load, so it never carries
            ' over from an earlier market.
            moActivation = New APIPlus.Activation(moContractPosition.Market)
            Reset(False)
            UpdateOrderToolbarDisplay("", False)
            ' Refreshes the net label once, so it is right without waiting for the next position
            ' update.
            moContractPosition_PositionUpdate(False)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moContractPosition_PositionUpdate(ByVal pbUPLOnly As Boolean)
        ' With pbUPLOnly set, only profit and loss changed. The net label would not change, so
        ' nothing is done.
        If pbUPLOnly OrElse Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            ' MethodInvoker takes no arguments, so a lambda carries the False into the queued
            ' call.
            Me.BeginInvoke(New MethodInvoker(Sub() moContractPosition_PositionUpdate(False)))
            Exit Sub
        End If
        Dim liNet As Integer = 0
        If moContractPosition IsNot Nothing AndAlso moContractPosition.Position IsNot Nothing Then liNet = moContractPosition.Position.Net
        ' The label shows size without side: a net of -3 shows as 3, and no position shows 0.
        lblRVolumeNet.Text = Math.Abs(liNet).ToString()
    End Sub

    Private Sub moContractPosition_PositionUpdate()
        moContractPosition_PositionUpdate(False)
    End Sub

    ''' <summary>Real activations (anything but a plain immediate order) are listed under the pad.</summary>
    Private Function IsActivation(ByVal peType As ActivationType) As Boolean
        ' Any activation type other than Immediate counts, so an immediate order is never listed
        ' as an activation.
        Return peType <> ActivationType.Immediate
    End Function

#End Region

#Region " Order type tabs "

    ''' <summary>
    ''' The order types the market supports as tabs: a type whose flag is set in
    ''' SeparateOrderTypes gets its own tab, the others share one drop-down tab.
    ''' </summary>
    Private Sub CreatePriceTypeTabs()
        Try
            ' The tabs are cleared before the load check, so a pad that is not loaded is left with
            ' no order-type tabs.
            ddOrderTypes.Clear()
            If Not IsLoaded Then Exit Sub
            Dim loMarket As APIPlus.Market = moContractPosition.Market
            Dim loOwn As New List(Of DropDownItem)
            Dim loRest As New List(Of DropDownItem)

            Dim AddType = Sub(pePriceType As PriceType, psText As String, peFlag As ScreenOrderType, peImage As PngResource)
                              Dim loItem As New DropDownItem() With {
                                  .Name = pePriceType.ToString(),
                                  .TextDropdown = psText,
                                  .Tag = pePriceType,
                                  .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), psText),
                                  .ImageResource = peImage,
                                  .DynamicImageMode = DynamicImageMode.StretchFit,
                                  .Width = 24
                              }
                              ' For example, with the SL flag set in meScreenOrderType, Stop Limit
                              ' gets its own tab named "StopLimit". Without it, the item goes into
                              ' the shared "TheRest" drop-down. The peFlag <> All test keeps a
                              ' flag equal to All from ever earning its own tab.
                              If (meScreenOrderType And peFlag) = peFlag AndAlso peFlag <> ScreenOrderType.All Then
                                  loItem.ParentListName = loItem.Name
                                  loOwn.Add(loItem)
                              Else
                                  loItem.ParentListName = "TheRest"
                                  loRest.Add(loItem)
                              End If
                          End Sub

            ' Index contracts get no stop, stop-same or market-if-touched types.
            If loMarket.Contract.ContractType <> ContractType.Index Then
                AddType(PriceType.StopLimit, "Stop Limit", ScreenOrderType.SL, PngResource.StopLimit64_black)
                AddType(PriceType.StopSameLimit, "Stop Same Limit", ScreenOrderType.SSL, PngResource.StopSameLimit64_black)
                AddType(PriceType.MarketIfTouched, "Market If Touched", ScreenOrderType.MIT, PngResource.MIT64_black)
            End If
            ' Hit and Join are offered only on markets that are not futures, options or stocks.
            If loMarket.ContractType <> ContractType.Future AndAlso loMarket.ContractType <> ContractType.Option AndAlso loMarket.ContractType <> ContractType.Stock Then
                AddType(PriceType.Hit, "Hit", ScreenOrderType.Hit, PngResource.HitBack64_black)
                AddType(PriceType.Join, "Join", ScreenOrderType.Join, PngResource.JoinBack64_black)
            End If
            If loMarket.IsOrderTypeSupported(OrderType.RFQ) Then
                AddType(PriceType.RFQ, "RFQ", ScreenOrderType.RFQ, PngResource.RFQ_black_64x64)
            End If

            ' Tabs of their own come first and the shared drop-down after, each in the order the
            ' types were added above.
            loOwn.AddRange(loRest)
            ddOrderTypes.SetTabs(loOwn)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region " Order switch row "

    ''' <summary>
    ''' Lays out the order switch row left to right: flatten and reverse, the template switch, then
    ''' either the template tabs (templates on) or the modifiers the OrderToolbar setting and the
    ''' market allow. A template ID selects that template's tab; pblnReloadTemplates rebuilds them.
    ''' </summary>
    Private Sub UpdateOrderToolbarDisplay(ByVal psTemplateID As String, ByVal pblnReloadTemplates As Boolean)
        ' A call made while a layout is already running returns at once. The flag is cleared in
        ' Finally, so an exception cannot leave the row frozen.
        If mblnBeginDisplayUpdate Then Exit Sub
        mblnBeginDisplayUpdate = True
        pnlOrderSwitches.SuspendLayout()
        Try
            Dim lblnTemplates As Boolean = bcbOrderTypeTemplates.Checked
            ' Template tabs are rebuilt when the caller asks, or when none have been built yet.
            If lblnTemplates AndAlso (pblnReloadTemplates OrElse ddTemplates.Count() = 0) Then CreateTemplateTabs()
            ' An ID with no matching tab leaves both the selection and mstrTemplateID as they
            ' were.
            If lblnTemplates AndAlso psTemplateID <> "" AndAlso ddTemplates(psTemplateID) IsNot Nothing Then
                ddTemplates.SelectItem(psTemplateID, True)
                mstrTemplateID = psTemplateID
            End If

            Dim loMarket As APIPlus.Market = Nothing
            ' Before the position loads, loMarket stays Nothing, and the max-show switch then
            ' depends on the toolbar setting alone.
            If IsLoaded Then loMarket = moContractPosition.Market
            Dim liLeft As Integer = 0
            ' Shown controls are packed left to right with no gaps. For example, a 24-wide flatten
            ' at 0 puts reverse at 24. Hidden ones do not move liLeft, and the Tag records which
            ' way each was placed.
            Dim Place = Sub(poControl As Control, pblnShow As Boolean)
                            If pblnShow Then
                                poControl.Location = New Point(liLeft, 0)
                                poControl.Visible = True
                                poControl.Tag = "Show"
                                liLeft = poControl.Right
                            Else
                                poControl.Visible = False
                                poControl.Tag = "Hide"
                            End If
                        End Sub

            Place(bbFlatten, Has(OrderToolbarType.Flatten))
            Place(bbReverse, Has(OrderToolbarType.Reverse))
            ' The template switch is always shown, because it is the only way back out of template
            ' mode.
            Place(bcbOrderTypeTemplates, True)
            Place(ddTemplates, lblnTemplates)
            Place(bbEditTemplate, lblnTemplates)
            ' With templates on, every modifier and list switch is hidden; the list switches also
            ' need at least one entry.
            Place(bcbTrail, Not lblnTemplates AndAlso mblnTrailEnabled AndAlso Has(OrderToolbarType.Trailing))
            Place(bcbMX, Not lblnTemplates AndAlso Has(OrderToolbarType.MaxShow) AndAlso
                         (loMarket Is Nothing OrElse loMarket.IsOrderTypeSupported(OrderType.MaximumShow)))
            Place(ddOrderTypes, Not lblnTemplates AndAlso Not mblnHideOrderTypes AndAlso Has(OrderToolbarType.OrderTypes) AndAlso ddOrderTypes.Count() > 0)
            Place(ddcbOCOs, Not lblnTemplates AndAlso mblnOCOOrdersEnabled AndAlso Has(OrderToolbarType.OCOs) AndAlso ddcbOCOs.Count() > 0)
            Place(bcbGTC, Not lblnTemplates AndAlso Has(OrderToolbarType.GTCs))
            Place(ddcbActivation, Not lblnTemplates AndAlso Has(OrderToolbarType.Activation) AndAlso ddcbActivation.Count() > 0)
            Place(bcbAlert, Not lblnTemplates)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            pnlOrderSwitches.ResumeLayout()
            mblnBeginDisplayUpdate = False
        End Try
        ' SetMinSize runs outside the guard, so the pad is re-sized even when the layout threw.
        SetMinSize()
    End Sub

    Private Function Has(ByVal peButton As OrderToolbarType) As Boolean
        ' Every bit of peButton must be set in meOrderToolbar. For example, a setting of Flatten
        ' Or Reverse passes Has(Flatten) and fails a flag it lacks.
        Return (meOrderToolbar And peButton) = peButton
    End Function

    ''' <summary>
    ''' The contract settings' Order Toolbar and Separate Order Type choices (File > Properties) place the
    ''' switches and the order-type tabs: taken when the pad is made and whenever the settings change.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' Only changes that carry the Contract_Global bit are acted on; any other setting change
        ' is ignored here.
        If GlobalCore Is Nothing OrElse (SettingType And Settings.DefaultSettings.SettingType.Contract_Global) = 0 Then Exit Sub
        OrderToolbar = GlobalCore.Settings.ContractSettings.OrderToolbar
        SeparateOrderTypes = GlobalCore.Settings.ContractSettings.ScreenOrderType
    End Sub

    ''' <summary>One tab per saved order template (named by its unique ID).</summary>
    Private Sub CreateTemplateTabs()
        ddTemplates.Clear()
        Dim loItems As New List(Of DropDownItem)
        ' Name, Tag and ParentListName are all the template's UniqueID. Each template is thus its
        ' own tab, and the lookup ddTemplates(psTemplateID) finds it by that ID.
        For Each loTemplate As Templates.OrderSubmissionTemplateBase In OrderTemplateManager.Instance.Templates
            loItems.Add(New DropDownItem() With {.Name = loTemplate.UniqueID, .TextDropdown = loTemplate.Name,
                                                 .Tag = loTemplate.UniqueID, .ParentListName = loTemplate.UniqueID})
        Next
        ddTemplates.SetTabs(loItems)
    End Sub

    Private Sub bcbOrderTypeTemplates_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbOrderTypeTemplates.CheckedChanged
        ' Turning templates on or off rebuilds the template tabs. SetOrderType then re-applies the
        ' current price type, link, activation and switch states.
        UpdateOrderToolbarDisplay(mstrTemplateID, True)
        SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)
    End Sub

    Private Sub ddTemplates_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTemplates.CheckedChanged
        ' An unchecked tab, or no item at all, clears the template ID to "".
        If poDropDownItem IsNot Nothing AndAlso poDropDownItem.ParentChecked Then
            mstrTemplateID = poDropDownItem.Name
        Else
            mstrTemplateID = ""
        End If
    End Sub

    Private Sub bbEditTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbEditTemplate.Click
        If Not IsLoaded Then Exit Sub
        ' Once the builder returns a template ID, the callback rebuilds the template tabs, so new
        ' or renamed templates appear, and selects that ID.
        moTemplateBuilder = frmTemplateBuilder.Display(bbEditTemplate, moContractPosition.Market, mstrTemplateID,
                                                       Sub(psTemplateID As String) UpdateOrderToolbarDisplay(psTemplateID, True))
    End Sub

#End Region

End Class
