' Pop-up price ladder for confirming one new order or for moving one or more working orders to a
' new price. A caller first calls one of the two Display overloads, which checks the order(s) with
' IsOrdersSupported, copies side, centre price, row count and placement options into fields, and
' mirrors the first order's price type, time type and trail into the toolbar check boxes. OnLoad
' then styles the form and calls UpdateDisplay, which builds one row per price around the centre,
' adds an optional market row and places the form over the caller's price rectangle. A MouseDown
' followed by a MouseUp on the same row writes the clicked price and the toolbar choices into the
' shared OrderSubmit or OrderRevise and submits or revises it. mblnRevision picks the submit or
' revise path in every handler, and menReturn holds the result so OnClosed can cancel a revision
' that never succeeded.
Imports DALLEDEX.APIPlus

Public Class frmPriceConfirm

    ''' <summary>
    ''' Builds the designer controls, fills in localized and configured text, then fixes the form's
    ''' chrome and the initial heights of the quantity and parameter panels; the ladder itself is
    ''' built later, in OnLoad.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Paired with ResumeLayout(False) at the end of the constructor, so the size and style
        ' changes below are applied as one batch rather than each starting its own layout pass.
        Me.SuspendLayout()


        '******** Do any screen initialization *************
        InitializeScreenText()


        ' Turning off auto scaling keeps the pixel sizes that UpdateDisplay computes from being
        ' rescaled by DPI or font scaling.
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Padding = New System.Windows.Forms.Padding(0)

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        ' With ControlBox off and an empty Text, WinForms draws no caption bar, so the form closes
        ' only through bbClose or one of the order actions.
        Me.ControlBox = False
        ' Manual start position is required for the Location that UpdateDisplay computes to take
        ' effect.
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.Text = ""

        'Number picker
        If GlobalCore.Settings.NumPickerSettings.ShowVolumeBar Then
            ' The quantity button panel is 55 pixels tall when the volume bar setting is on and
            ' zero otherwise; UpdateDisplay adds pnlQuantities.Height into the form height and the
            ' ladder's top, so this choice moves the whole ladder.
            pnlQuantities.Size = New Size(pnlQuantities.Width, 55)
        Else
            pnlQuantities.Size = New Size(pnlQuantities.Width, 0)
        End If

        ' numVolume accepts 0 to 99999; in Display, assigning an order volume outside this range
        ' throws from the NumericUpDown before blnReturn is set, so Display returns False.
        With numVolume
            .TextAlign = HorizontalAlignment.Right
            .Maximum = New Decimal(99999)
            .Minimum = New Decimal(0)
        End With

        ' The stop-limit parameter panel starts collapsed; DisplayParams grows it only while the
        ' stop-limit box is checked.
        pnlOrderParam.Height = 0

        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Market used for price increments, price text and order-type support checks; both Display
    ''' overloads set it before any validation.
    ''' </summary>
    Private moMarket As APIPlus.Market
    ''' <summary>
    ''' Side of the first order; it picks the theme colours, whether the market row goes on top or
    ''' bottom, which side of the price rectangle the form shifts to, and where LocateMouse puts the
    ''' cursor.
    ''' </summary>
    Private meBuySell As BuySell = BuySell.Undefined
    ''' <summary>
    ''' Screen rectangle of the price the ladder opens over, made at least 20 pixels tall by
    ''' Display; its height becomes the height of every ladder row.
    ''' </summary>
    Private moPriceScrRect As Rectangle = Nothing
    ''' <summary>
    ''' Centre price of the ladder; the ticket button also uses it as the order price, and it does
    ''' not move when the rows are scrolled.
    ''' </summary>
    Private moPrice As Nullable(Of Price) = Nothing
    ''' <summary>
    ''' Number of rows above and below the centre, so the ladder holds 2n+1 price rows; with the
    ''' default of 3 that is 7 rows.
    ''' </summary>
    Private miPriceLevels As Integer = 0
    Private moOrderSubmit As APIPlus.OrderSubmit = Nothing
    Private moOrderRevise As APIPlus.OrderRevise = Nothing
    Private mblnToolsRight As Boolean = False
    ''' <summary>
    ''' Set in UpdateDisplay to 2*levels+1, plus one when a market row is added; with 3 levels that
    ''' gives 7 or 8.
    ''' </summary>
    Private miPriceItemCount As Integer  '# of bid/offers (3 per side plus toolbar item)
    ''' <summary>
    ''' Client-area position of the mouse when a drag started; GatherMouseMove subtracts it from the
    ''' screen position so the form keeps the same grab point while moving.
    ''' </summary>
    Private moDragPoint As Point
    Private mblnShiftOutside As Boolean = False
    ''' <summary>
    ''' Result of the last Submit or Revise call; it stays 0 until one runs, and OnClosed compares
    ''' it with Successful.
    ''' </summary>
    Private menReturn As OrderSendResult = 0
    ''' <summary>
    ''' Text of the market row; InitializeScreenText replaces this default with the localized value
    ''' before UpdateDisplay reads it.
    ''' </summary>
    Private mstrMarketDisplay As String = "MKT"
    ''' <summary>
    ''' True only after the revise overload of Display accepts its orders; it hides the toolbar,
    ''' drops the market row and sends clicks to the revise path.
    ''' </summary>
    Private mblnRevision As Boolean = False
    ''' <summary>
    ''' When True, LocateMouse moves the cursor onto the ladder after each layout.
    ''' </summary>
    Private mblnLocateMouse As Boolean = False
    Private mblnIsPitTrade As Boolean = False
    ''' <summary>
    ''' Stays True until UpdateDisplay adds a market row; LocateMouse uses it to decide whether to
    ''' aim at the centre of the whole strip or at the centre of the price rows only.
    ''' </summary>
    Private mblnPricesOnly As Boolean = True
    ''' <summary>
    ''' Height in pixels of one ladder row, copied from the price rectangle's height in
    ''' UpdateDisplay.
    ''' </summary>
    Private miPriceHeight As Integer = 0
    Private moFont As Font
    Private mblnShowBidOfferBackground As Boolean = False
    ''' <summary>
    ''' Set by DisplayParams to the stop-limit parameter control while that control is shown and
    ''' reset to Nothing otherwise; the order builders read its LimitPrice as the stop-to-limit
    ''' offset.
    ''' </summary>
    Private moPriceConfirmParam As IPriceConfirmParam

#Region "Overridden Methods"

    ''' <summary>
    ''' Runs after Display has filled the fields, so UpdateStyle and UpdateDisplay see the side,
    ''' levels, centre price and placement flags set there.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        UpdateStyle()
        UpdateDisplay()

        ' Only the new-order path calls UpdateTools, which can also hide the GTC box when the
        ' market does not report GTC orders as supported.
        If Not moOrderSubmit Is Nothing Then
            UpdateTools(moMarket, moOrderSubmit(0).PriceType, moOrderSubmit(0).TimeType, moOrderSubmit(0).TrailPrice)
        End If

        ' Focus goes to the volume box so that typed digits change the quantity straight away.
        numVolume.Select()

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        ' Any close in revision mode without a Successful Revise calls Cancel on the revise set;
        ' this covers bbClose, the ticket hand-off and a failed validation, all of which leave
        ' menReturn unchanged.
        If mblnRevision AndAlso menReturn <> OrderSendResult.Successful AndAlso Not moOrderRevise Is Nothing Then
            moOrderRevise.Cancel()
        End If

    End Sub

    ''' <summary>
    ''' The wheel moves the rows one increment at a time rather than a page; a positive Delta moves
    ''' up, and any other value, zero included, moves down.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseWheel(e)

        If e.Delta > 0 Then
            PriceUp(False)
        Else
            PriceDown(False)
        End If

    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' New-order entry point; returns True only when the price has a value, the submit holds
    ''' exactly one action and that action passes IsOrdersSupported. Otherwise, or when any step
    ''' throws (written to Trace), it returns False, and moMarket may already be set.
    ''' </summary>
    Public Function Display(ByVal pOwner As System.Windows.Forms.Form, _
                            ByVal poMarket As APIPlus.Market, _
                         ByVal poPrice As Nullable(Of Price), _
                         ByVal poPriceScrRect As Rectangle, _
                         ByVal poOrderSubmit As APIPlus.OrderSubmit, _
                         Optional ByVal piPriceLevels As Integer = 3, _
                         Optional ByVal poFont As Font = Nothing, _
                         Optional ByVal pblnToolsRight As Boolean = False, _
                         Optional ByVal pblnShiftOutside As Boolean = False, _
                         Optional ByVal pblnLocateMouse As Boolean = False, _
                         Optional ByVal pblnEnforceScreenBounds As Boolean = False) As Boolean

        Dim blnReturn As Boolean

        Try

            moMarket = poMarket

            If poPrice.HasValue AndAlso Not poOrderSubmit Is Nothing AndAlso poOrderSubmit.Count = 1 Then

                moOrderSubmit = poOrderSubmit
                mblnLocateMouse = pblnLocateMouse
                ' The source method is set on the submit before any other field, and it stays set
                ' even if the support check below fails.
                moOrderSubmit.OrderSourceMethod = OrderSourceMethod.PriceLadder

                ' The single action is copied into an array because IsOrdersSupported takes a
                ' ParamArray of OrderAction.
                Dim aoOrderSubmitActions(poOrderSubmit.Count - 1) As APIPlus.OrderSubmitAction
                poOrderSubmit.CopyTo(aoOrderSubmitActions, 0)

                If IsOrdersSupported(aoOrderSubmitActions) Then

                    miPriceLevels = piPriceLevels

                    'Make sure price scr rect is tall enough
                    If poPriceScrRect.Height < 20 Then
                        ' The rectangle grows about its centre: a height of 14 gives CInt(6 / 2) =
                        ' 3, so Y moves up 3 and the height becomes 20; a height of 15 gives
                        ' CInt(2.5), which banker's rounding makes 2.
                        Dim iBottomDiff As Integer = CInt((20 - poPriceScrRect.Height) / 2)
                        moPriceScrRect = New Rectangle(poPriceScrRect.X, poPriceScrRect.Y - iBottomDiff, poPriceScrRect.Width, 20)
                    Else
                        moPriceScrRect = poPriceScrRect
                    End If

                    mblnToolsRight = pblnToolsRight
                    mblnShiftOutside = pblnShiftOutside

                    moPrice = poPrice
                    ' A pit trade hides the order-type toolbar in UpdateDisplay and adds a pit
                    ' trade suffix to the header in UpdateStyle.
                    mblnIsPitTrade = (aoOrderSubmitActions(0).PriceType = PriceType.PitTrade)

                    'set numPicker volume to first order
                    numVolume.Value = moOrderSubmit(0).Volume
                    lblMultipleOrders.Visible = False

                    With moOrderSubmit(0)

                        ' The side is taken from the order here; UpdateStyle and UpdateDisplay
                        ' both read it later in OnLoad.
                        meBuySell = .BuySell

                        ' The four price-type boxes mirror the order; Limit, Market and PitTrade
                        ' leave all four unchecked, which the click handlers treat as keeping the
                        ' order's own price type and setting its limit price.
                        Select Case .PriceType
                            Case PriceType.Stop
                                tscbStop.Checked = True
                            Case PriceType.StopLimit
                                tscbStopLimit.Checked = True
                            Case PriceType.MIT
                                tscbMIT.Checked = True
                            Case PriceType.StopSameLimit
                                tscbStopSameLimit.Checked = True
                        End Select

                        ' Only GTC is mirrored; a Day order leaves the GTC box unchecked, and the
                        ' click handlers turn that back into Day.
                        Select Case .TimeType
                            Case TimeType.GoodTillCancel
                                tscbGTC.Checked = True
                        End Select

                        If .TrailPrice.HasValue Then
                            tscbTrail.Checked = True
                        End If

                    End With

                    'set font to use in price display
                    tsPrices.Font = poFont

                    blnReturn = True

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine("frmPriceConfirm::Display Error: " & ex.ToString, "Error")
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Revise entry point; accepts one or more orders, but unlike the new-order overload it does
    ''' not require poPrice to have a value. It returns False for a Nothing or empty set, for orders
    ''' that fail IsOrdersSupported, or when any step throws.
    ''' </summary>
    Public Function Display(ByVal pOwner As System.Windows.Forms.Form, _
                            ByVal poMarket As APIPlus.Market, _
                            ByVal poPrice As Nullable(Of Price), _
                            ByVal poPriceScrRect As Rectangle, _
                            ByVal poOrderRevise As APIPlus.OrderRevise, _
                            Optional ByVal piPriceLevels As Integer = 3, _
                            Optional ByVal poFont As Font = Nothing, _
                            Optional ByVal pblnToolsRight As Boolean = False, _
                            Optional ByVal pblnShiftOutside As Boolean = False, _
                            Optional ByVal pblnLocateMouse As Boolean = False, _
                            Optional ByVal pblnEnforceScreenBounds As Boolean = False) As Boolean

        Dim blnReturn As Boolean

        Try

            moMarket = poMarket

            If Not poOrderRevise Is Nothing AndAlso poOrderRevise.Count <> 0 Then

                moOrderRevise = poOrderRevise
                ' Revision mode is flagged and the pull button shown before the support check, so
                ' both stay set even when the method returns False.
                mblnRevision = True
                bbPull.Visible = True
                mblnLocateMouse = pblnLocateMouse

                ' The revise set is copied into an OrderAction array so that every order can be
                ' checked against the first one.
                Dim aoOrderActions(moOrderRevise.Count - 1) As APIPlus.OrderAction
                moOrderRevise.CopyTo(aoOrderActions, 0)

                If IsOrdersSupported(aoOrderActions) Then

                    miPriceLevels = piPriceLevels

                    'Make sure price scr rect is tall enough
                    If poPriceScrRect.Height < 20 Then
                        Dim iBottomDiff As Integer = CInt((20 - poPriceScrRect.Height) / 2)
                        moPriceScrRect = New Rectangle(poPriceScrRect.X, poPriceScrRect.Y - iBottomDiff, poPriceScrRect.Width, 20)
                    Else
                        moPriceScrRect = poPriceScrRect
                    End If

                    mblnToolsRight = pblnToolsRight
                    mblnShiftOutside = pblnShiftOutside

                    moPrice = poPrice

                    ' One order shows its volume; with several, the volume controls and quantity
                    ' panel are hidden and a label is shown instead, and PriceMouseUp then leaves
                    ' each order's own volume unchanged because it checks numVolume.Visible.
                    If moOrderRevise.Count = 1 Then
                        numVolume.Value = poOrderRevise(0).Volume
                        lblMultipleOrders.Visible = False
                    Else
                        numVolume.Value = 0
                        numVolume.Visible = False
                        lblVolume.Visible = False
                        pnlQuantities.Height = 0
                        pnlQuantities.Visible = False
                        lblMultipleOrders.Visible = True
                    End If

                    ' IsOrdersSupported has already required every order to match the first on
                    ' side, IsLimit and display price, but not on price type, time type or trail,
                    ' so the check boxes show order 0 only.
                    With moOrderRevise(0)

                        meBuySell = .BuySell

                        Select Case .PriceType
                            Case PriceType.Stop
                                tscbStop.Checked = True
                            Case PriceType.StopLimit
                                tscbStopLimit.Checked = True
                            Case PriceType.MIT
                                tscbMIT.Checked = True
                            Case PriceType.StopSameLimit
                                tscbStopSameLimit.Checked = True
                        End Select

                        Select Case .TimeType
                            Case TimeType.GoodTillCancel
                                tscbGTC.Checked = True
                        End Select

                        If .TrailPrice.HasValue Then
                            tscbTrail.Checked = True
                        End If

                    End With

                    'set font to use in price display
                    tsPrices.Font = poFont

                    blnReturn = True

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine("frmPriceConfirm::Display Error: " & ex.ToString, "Error")
        End Try

        Return blnReturn

    End Function

#End Region

#Region "Private/Friend Methods"

    ''' <summary>
    ''' Return the relevent price for display purposed from the given order action.
    ''' </summary>
    ''' <param name="poOrderAction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDisplayPrice(ByVal poOrderAction As APIPlus.OrderAction) As Nullable(Of Price)
        ' Limit orders return their limit price and all other orders their stop price; a Nothing
        ' action returns an empty nullable.
        GetDisplayPrice = Nothing
        If Not poOrderAction Is Nothing Then
            If poOrderAction.IsLimit Then
                GetDisplayPrice = poOrderAction.LimitPrice
            Else
                GetDisplayPrice = poOrderAction.StopPrice
            End If
        End If
    End Function

    ''' <summary>
    ''' Determines whether the given orders are supported by this form.
    ''' </summary>
    ''' <param name="poOrderActions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsOrdersSupported(ByVal ParamArray poOrderActions() As APIPlus.OrderAction) As Boolean
        ' Starts as True, so a Nothing or empty array counts as supported. Otherwise every action
        ' must pass IsOrderSupported and match the first action's side, IsLimit and display price;
        ' two buy limits at the same price pass, while a buy and a sell, or limits at two
        ' different prices, fail.
        IsOrdersSupported = True

        If Not poOrderActions Is Nothing AndAlso poOrderActions.Length > 0 Then
            Dim eBuySell As BuySell = poOrderActions(0).BuySell
            Dim blnIsLimit As Boolean = poOrderActions(0).IsLimit
            Dim oDisplayPrice As Nullable(Of Price) = GetDisplayPrice(poOrderActions(0))

            For Each oOrderAction In poOrderActions
                If Not IsOrderSupported(oOrderAction) OrElse _
                   oOrderAction.BuySell <> eBuySell OrElse _
                   oOrderAction.IsLimit <> blnIsLimit OrElse _
                   Not oDisplayPrice.Equals(GetDisplayPrice(oOrderAction)) Then
                    IsOrdersSupported = False
                    Exit For
                End If
            Next
        End If

    End Function

    Private Function IsOrderSupported(ByVal poOrderAction As APIPlus.OrderAction) As Boolean

        ' A Nothing action counts as supported; each check below can only clear the result, so any
        ' single failing rule makes the order unsupported.
        IsOrderSupported = True

        If Not poOrderAction Is Nothing Then

            With poOrderAction

                'If the order has any + properties it is not compatible
                If (.PriceType <> PriceType.Limit AndAlso _
                    .PriceType <> PriceType.Market AndAlso _
                    .PriceType <> PriceType.MIT AndAlso _
                    .PriceType <> PriceType.Stop AndAlso _
                    .PriceType <> PriceType.StopSameLimit AndAlso _
                    .PriceType <> PriceType.StopLimit AndAlso _
                    .PriceType <> PriceType.PitTrade) Then
                    IsOrderSupported = False
                End If
                ' Only Day and GTC orders are accepted; every other time type is rejected.
                If .TimeType <> TimeType.GoodTillCancel AndAlso _
                    .TimeType <> TimeType.Day Then
                    IsOrderSupported = False
                End If
                ' Orders linked to other orders are rejected.
                If .OrderLink <> OrderLink.None Then
                    IsOrderSupported = False
                End If
                If .Activation.ToInvariant <> "" Then
                    IsOrderSupported = False
                End If
                ' Any non-zero MaxShow rejects the order.
                If .MaxShow <> 0 Then
                    IsOrderSupported = False
                End If

            End With

        End If

    End Function

    ''' <summary>
    ''' Rebuilds the whole ladder from the fields: it removes the old rows, works out the row count
    ''' and sizes, creates one row per price from the top level down, adds the market row, places
    ''' the form over the price rectangle inside the screen's working area, and finally calls
    ''' LocateMouse. OnLoad calls it, and so do the price-type handlers when the parameter panel
    ''' changes height or the mouse is located.
    ''' </summary>
    Private Sub UpdateDisplay()

        Dim blnCnlReplace As Boolean = False
        Dim iToolsWidth As Integer

        'clear existing menu items in price ladder
        'this should be handled by Clear() but there's a microsoft bug regarding toolstrip events, etc. that pop up after Clear()
        For Each oPriceItem As APIPlus.ToolStripBetterButton In tsPrices.Items
            ' Every item is cast to ToolStripBetterButton, which holds because this method adds
            ' only that type to tsPrices.
            RemoveHandler oPriceItem.MouseDown, AddressOf PriceMouseDown
            RemoveHandler oPriceItem.MouseUp, AddressOf PriceMouseUp
        Next
        tsPrices.Items.Clear()

        'set tools width
        If mblnRevision OrElse mblnIsPitTrade Then
            ' Revisions and pit trades hide the order-type toolbar, so its width drops out of both
            ' the form width and the ladder's x offset.
            tsTools.Visible = False
            iToolsWidth = 0
        Else
            tsTools.Visible = True
            iToolsWidth = tsTools.Width
        End If

        'calculate price item count (bid/offer in center, plus tools button)
        miPriceItemCount = (miPriceLevels * 2) + 1
        ' The market row is added only for new orders on markets that support Market orders; with
        ' 3 levels the count goes from 7 to 8.
        If Not mblnRevision AndAlso moMarket.IsOrderTypeSupported(APIPlus.OrderType.Market) Then
            miPriceItemCount += 1
            blnCnlReplace = True
        End If

        ' A Graphics object from the form is used only to measure price text and is disposed
        ' straight after.
        Dim oGraphics As Graphics = Me.CreateGraphics
        ' GetValueOrDefault keeps an empty centre price from throwing here; the measured text is
        ' the price levels increments above the centre, the top row's price.
        Dim oLargestPrice As Nullable(Of Price) = moPrice.GetValueOrDefault().AddIncrements(moMarket, CDec(miPriceLevels))

        'calculate largest width of price item
        Dim iPriceWidth As Integer = oGraphics.MeasureString(Price.ToDisplay(moMarket, oLargestPrice), tsPrices.Font).Width + 1
        oGraphics.Dispose()

        'calculate overall height of ladder by multiplying price bar scrrect by number of items
        Dim iTotalHeight As Integer = 0
        Dim iTotalWidth As Integer = iPriceWidth

        ' Each row is as tall as the caller's price rectangle, which Display made at least 20
        ' pixels.
        miPriceHeight = moPriceScrRect.Height
        ' For example, 20-pixel rows and 8 items give a 160-pixel ladder.
        iTotalHeight = miPriceHeight * miPriceItemCount

        ' The ladder width comes from the form's current width less the toolbar and a 2-pixel
        ' border, so the measured text width does not decide the final size.
        iTotalWidth = Me.Width - iToolsWidth - 2

        'Adjust price height
        iTotalHeight = miPriceHeight * miPriceItemCount
        miPriceHeight = Int(iTotalHeight / miPriceItemCount)

        'size form
        Size = New System.Drawing.Size((iTotalWidth + iToolsWidth + 2), (iTotalHeight + pnlTop.Height + pnlQuantities.Height + pnlBottom.Height + pnlOrderParam.Height + 2))

        'size ladder
        tsPrices.Size = New System.Drawing.Size(iTotalWidth, iTotalHeight)

        'resize tool
        If mblnToolsRight Then
            ' Docking the toolbar right leaves the ladder at x = 0; docking it left places the
            ' ladder just right of the toolbar. In both cases the ladder sits below the top and
            ' quantity panels.
            tsTools.Dock = DockStyle.Right
            tsPrices.Location = New Point(0, pnlTop.Height + pnlQuantities.Height)
        Else
            tsTools.Dock = DockStyle.Left
            tsPrices.Location = New Point(iToolsWidth, pnlTop.Height + pnlQuantities.Height)
        End If

        'update prices
        Dim oFirstPrice As ToolStripBetterButton = Nothing
        Dim oItem As ToolStripBetterButton = Nothing
        ' Price rows are built only when there is a centre price; without one the ladder can hold
        ' only the market row.
        If moPrice.HasValue() Then

            Dim oItemPrice As Nullable(Of Price) = Nothing

            ' Counting down from +levels to -levels puts the highest price at the top; with 3
            ' levels the offsets are 3, 2, 1, 0, -1, -2, -3, and the 0 row is the centre price.
            For iLevel As Integer = miPriceLevels To -miPriceLevels Step -1

                oItemPrice = moPrice.Value.AddIncrements(moMarket, iLevel)

                ' The row text is the market-formatted price, so it matches the format used by
                ' PriceUp and PriceDown when they relabel rows.
                oItem = New ToolStripBetterButton(Price.ToDisplay(moMarket, oItemPrice), Nothing)

                tsPrices.Items.Add(oItem)

                ' A click on a row is built from this MouseDown/MouseUp pair, which lets
                ' PriceMouseUp ignore a press that starts on one row and ends on another.
                AddHandler oItem.MouseDown, AddressOf PriceMouseDown
                AddHandler oItem.MouseUp, AddressOf PriceMouseUp

                With oItem

                    ' The Tag holds the row's Nullable(Of Price); PriceMouseUp sends it as the
                    ' order price and PriceUp/PriceDown step it, while a Nothing tag marks the
                    ' market row.
                    .Tag = oItemPrice

                    .Margin = New Padding(0)
                    .Padding = New Padding(0)

                    .AutoSize = False
                    .ToolTipText = ""
                    ' Rows are given a fixed size with no margin or padding, so the 2n+1 rows
                    ' exactly fill the height computed above.
                    .Size = New Size(iTotalWidth, miPriceHeight)

                    'Set buy/sell color
                    If APIPlus.Theme.Instance.Styles.TicketsUseBidOffer Then
                        ' Under the bid/offer theme, every row takes the buy or sell ticket
                        ' colour; any side other than Buy gets the sell colour.
                        If meBuySell = BuySell.Buy Then
                            .BackColorDynamic = APIPlus.Theme.Instance.Styles.BuyOrderTicketDisplay.BackColor
                        Else
                            .BackColorDynamic = APIPlus.Theme.Instance.Styles.SellOrderTicketDisplay.BackColor
                        End If
                    End If

                End With

                If iLevel = 0 Then
                    oFirstPrice = oItem
                End If

            Next

        End If

        'add market price item
        If Not mblnRevision AndAlso blnCnlReplace Then
            ' Clearing this flag tells LocateMouse that one end of the strip is the market row and
            ' not a price row.
            mblnPricesOnly = False
            ' A buy puts the market row at the top (index 0) and a sell at the bottom; with 3
            ' levels a buy ladder reads MKT, +3 down to -3.
            If meBuySell = BuySell.Buy Then
                ' The market row is wired through the constructor's click handler to MarketClick,
                ' not through the MouseDown/MouseUp pair the price rows use.
                oItem = New ToolStripBetterButton(mstrMarketDisplay, Nothing, AddressOf MarketClick)
                tsPrices.Items.Insert(0, oItem)
            Else
                oItem = New ToolStripBetterButton(mstrMarketDisplay, Nothing, AddressOf MarketClick)
                tsPrices.Items.Add(oItem)
            End If
            With oItem

                ' A Nothing tag makes PriceUp and PriceDown skip this row, so scrolling never
                ' changes it.
                .Tag = Nothing

                .Margin = New Padding(0)
                .Padding = New Padding(0)

                .AutoSize = False
                .ToolTipText = ""

                .ForeColor = Color.Black
                ' The bold font is built from the row's current font family and size, so it
                ' follows the ladder font chosen in Display.
                .Font = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)

                .Size = New Size(iTotalWidth, miPriceHeight)

                'Set buy/sell color
                If APIPlus.Theme.Instance.Styles.TicketsUseBidOffer Then
                    If meBuySell = BuySell.Buy Then
                        .BackColorDynamic = APIPlus.Theme.Instance.Styles.BuyOrderTicketDisplay.BackColor
                    Else
                        .BackColorDynamic = APIPlus.Theme.Instance.Styles.SellOrderTicketDisplay.BackColor
                    End If
                End If

            End With
        End If

        'Set location
        Dim iX As Integer = 0
        Dim iY As Integer = 0

        ' Shifting outside puts a buy form to the left of the price rectangle, with its right edge
        ' at rect.X, and a sell form to the right, starting at rect.Right.
        If mblnShiftOutside Then
            'if shifting outside of PriceScrRect, determine which side to shift to
            If meBuySell = BuySell.Buy Then
                iX = moPriceScrRect.X - Me.Width
            Else
                iX = moPriceScrRect.X + moPriceScrRect.Width
            End If

        Else
            'if not shifting outside of PriceScrRect, center in PriceScrRect
            iX = ((moPriceScrRect.Width - tsPrices.Width) / 2) + moPriceScrRect.X - tsPrices.Left
        End If

        'set Y location
        If Not mblnRevision AndAlso meBuySell = BuySell.Buy AndAlso blnCnlReplace Then
            ' Y lines the centre row up with the price rectangle: above it sit levels rows, plus
            ' one for a buy market row. With rect.Y 500, tsPrices.Top 30, 20-pixel rows and 3
            ' levels, iY = 500 - (30 + 60) = 410; a buy with a market row gives 500 - (30 + 80) =
            ' 390.
            iY = moPriceScrRect.Y - ((tsPrices.Top + (moPriceScrRect.Height * (miPriceLevels + 1))))
        Else
            iY = moPriceScrRect.Y - (tsPrices.Top + (moPriceScrRect.Height * miPriceLevels))
        End If

        ' The point is then clamped against the working area of the screen holding the price
        ' rectangle.
        Dim oPoint As New Point(iX, iY)

        'make sure window is within screen bounds.  adjust if not
        Dim oScreenRect As Rectangle = Screen.GetWorkingArea(moPriceScrRect)

        'X
        If oPoint.X < oScreenRect.X Then
            ' For example, an X of -40 on a screen whose working area starts at 0 becomes 0, and a
            ' form whose right edge would pass the working area is moved left until it fits.
            oPoint.X = oScreenRect.X
        ElseIf oPoint.X + Me.Width > oScreenRect.Right Then
            oPoint.X = oScreenRect.Right - Me.Width
        End If

        'Y
        If oPoint.Y < oScreenRect.Y Then
            ' The same clamp is applied vertically, so a ladder opened near the bottom of the
            ' screen moves up until its bottom edge fits.
            oPoint.Y = oScreenRect.Y
        ElseIf oPoint.Y + Me.Height > oScreenRect.Bottom Then
            oPoint.Y = oScreenRect.Bottom - Me.Height
        End If

        ' This one-pixel upward nudge comes after the clamp, so the form can end one pixel above
        ' the working area's top.
        oPoint.Y = oPoint.Y - 1
        Me.Location = oPoint

        ' LocateMouse runs after Location is set because it converts its target with
        ' PointToScreen.
        LocateMouse()

    End Sub

    ''' <summary>
    ''' Applies the theme to the form: header text and colours only when the side is known, while
    ''' renderers and button images are set every time. Any exception is logged and the form keeps
    ''' whatever styling was already applied.
    ''' </summary>
    Private Sub UpdateStyle()

        Try

            ' One renderer is shared by the price, tools and both quantity strips, so the colours
            ' set on it below reach all four.
            Dim oRenderer As New APIPlus.StandardRenderer

            'Setup header
            If meBuySell <> BuySell.None Then

                ' The header shows the localized side and, for pit trades, appends the localized
                ' pit trade text as "side - pit trade".
                Dim strBuySell As String = ResourceManager.GetResourceEnumString(meBuySell)
                Dim strPitTrade As String = ResourceManager.GetResourceString(Me.GetType, "Pit Trade")

                If mblnIsPitTrade Then
                    lblHeader.Text = String.Format("{0} - {1}", strBuySell, strPitTrade)
                Else
                    lblHeader.Text = strBuySell
                End If

                ' Each control's flat-style override follows the bid/offer theme flag, so the
                ' controls use the ticket colours only under that theme.
                oRenderer.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer
                bbUp.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer
                bbDown.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer
                bbPull.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer
                bbTicket.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer
                bbClose.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer
                numVolume.OverrideGlobalFlatStyle = APIPlus.Theme.Instance.Styles.TicketsUseBidOffer

                Dim desiredBackColor As Color = Color.Empty
                Dim desiredForeColor As Color = Color.Empty

                ' Under the bid/offer theme the colours follow the side, with any side other than
                ' Buy getting the sell colours; otherwise the flat-style display colours are used.
                If APIPlus.Theme.Instance.Styles.TicketsUseBidOffer Then
                    If meBuySell = BuySell.Buy Then
                        desiredBackColor = APIPlus.Theme.Instance.Styles.BuyOrderTicketDisplay.BackColor
                        desiredForeColor = APIPlus.Theme.Instance.Styles.BuyOrderTicketDisplay.FontColor
                    Else
                        desiredBackColor = APIPlus.Theme.Instance.Styles.SellOrderTicketDisplay.BackColor
                        desiredForeColor = APIPlus.Theme.Instance.Styles.SellOrderTicketDisplay.FontColor
                    End If
                Else
                    desiredBackColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BackColor
                    desiredForeColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.FontColor
                End If

                oRenderer.BackColor = desiredBackColor
                oRenderer.ForeColor = desiredForeColor

                Me.BackColor = desiredBackColor
                Me.ForeColor = desiredForeColor

                bbClose.BackColorDynamic = desiredBackColor
                bbClose.BorderColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor

                tscbTrail.ForeColorThemeOverride = desiredForeColor
                tscbTrail.BackColorDynamic = desiredBackColor
                tscbGTC.ForeColorThemeOverride = desiredForeColor
                tscbGTC.BackColorDynamic = desiredBackColor
                tscbStop.ForeColorThemeOverride = desiredForeColor
                tscbStop.BackColorDynamic = desiredBackColor
                tscbStopLimit.ForeColorThemeOverride = desiredForeColor
                tscbStopLimit.BackColorDynamic = desiredBackColor
                tscbStopSameLimit.ForeColorThemeOverride = desiredForeColor
                tscbStopSameLimit.BackColorDynamic = desiredBackColor
                tscbMIT.ForeColorThemeOverride = desiredForeColor
                tscbMIT.BackColorDynamic = desiredBackColor

                btnQuantity1.BackColorDynamic = desiredBackColor
                btnQuantity2.BackColorDynamic = desiredBackColor
                btnQuantity3.BackColorDynamic = desiredBackColor
                btnQuantity4.BackColorDynamic = desiredBackColor
                btnQuantity5.BackColorDynamic = desiredBackColor
                btnQuantity6.BackColorDynamic = desiredBackColor
                btnQuantity7.BackColorDynamic = desiredBackColor
                btnQuantity8.BackColorDynamic = desiredBackColor
                btnQuantity9.BackColorDynamic = desiredBackColor
                btnQuantity10.BackColorDynamic = desiredBackColor

                bbUp.BackColorDynamic = desiredBackColor
                bbUp.BorderColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                bbDown.BackColorDynamic = desiredBackColor
                bbDown.BorderColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                bbPull.BackColorDynamic = desiredBackColor
                bbPull.BorderColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                bbTicket.BackColorDynamic = desiredBackColor
                bbTicket.BorderColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor

                numVolume.BackColorDynamic = desiredBackColor
                numVolume.BorderColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                numVolume.ForeColor = desiredForeColor

            End If

            ' The renderers are assigned even when the side is None, in which case they keep the
            ' StandardRenderer's own colours.
            tsPrices.Renderer = oRenderer
            tsTools.Renderer = oRenderer
            tsQuantity1to5.Renderer = oRenderer
            tsQuantity6to10.Renderer = oRenderer

            'Standard buttons
            bbClose.ImageResource = PngResource.btnX2_16x16
            bbClose.DynamicImageMode = DynamicImageMode.Forecolor
            bbPull.ImageResource = PngResource.btnPz_16x16
            bbPull.DynamicImageMode = DynamicImageMode.Forecolor

            ' The six toolbar check boxes use the ForecolorCheckBorder image mode, while the close
            ' and pull buttons use plain Forecolor.
            tscbTrail.ImageResource = PngResource.btnOc_24x24
            tscbTrail.DynamicImageMode = DynamicImageMode.ForecolorCheckBorder
            tscbGTC.ImageResource = PngResource.btnOf_24x24
            tscbGTC.DynamicImageMode = DynamicImageMode.ForecolorCheckBorder
            tscbStop.ImageResource = PngResource.btnOb_24x24
            tscbStop.DynamicImageMode = DynamicImageMode.ForecolorCheckBorder
            tscbStopLimit.ImageResource = PngResource.btnOg_24x24
            tscbStopLimit.DynamicImageMode = DynamicImageMode.ForecolorCheckBorder
            tscbStopSameLimit.ImageResource = PngResource.btnOd_24x24
            tscbStopSameLimit.DynamicImageMode = DynamicImageMode.ForecolorCheckBorder
            tscbMIT.ImageResource = PngResource.btnOa_24x24
            tscbMIT.DynamicImageMode = DynamicImageMode.ForecolorCheckBorder

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing unless Display asked for it; the cursor is hidden while it is moved and then
    ''' shown again.
    ''' </summary>
    Private Sub LocateMouse()
        If mblnLocateMouse Then
            System.Windows.Forms.Cursor.Hide()
            Dim oPoint As Point

            If mblnPricesOnly Then
                ' With price rows only, the target is the strip's centre, which is the centre row
                ' because the row count is odd.
                oPoint = New Point(tsPrices.Left + (tsPrices.Width / 2), tsPrices.Top + (tsPrices.Height / 2))
            Else
                If meBuySell = BuySell.Buy Then
                    ' A market row at one end is excluded from the centring: with Top 30, height
                    ' 160 and 20-pixel rows, a buy (market row on top) aims at 30 + 20 + 70 = 120
                    ' and a sell (market row at the bottom) at 30 + 70 = 100.
                    oPoint = New Point(tsPrices.Left + (tsPrices.Width / 2), tsPrices.Top + miPriceHeight + ((tsPrices.Height - miPriceHeight) / 2))
                Else
                    oPoint = New Point(tsPrices.Left + (tsPrices.Width / 2), tsPrices.Top + ((tsPrices.Height - miPriceHeight) / 2))
                End If
            End If

            ' The target is in client coordinates, so it is converted to screen coordinates before
            ' the cursor is moved.
            System.Windows.Forms.Cursor.Position = Me.PointToScreen(oPoint)
            System.Windows.Forms.Cursor.Show()

        End If
    End Sub

    ''' <summary>
    ''' Brings the toolbar in line with a new order's settings and hides GTC on markets that do not
    ''' report GTC orders as supported; a Nothing market leaves the toolbar untouched.
    ''' </summary>
    Private Sub UpdateTools(ByVal poMarket As APIPlus.Market, _
                            ByVal pePriceType As PriceType, _
                            ByVal peTimeType As TimeType, _
                            ByVal poTrailPrice As Nullable(Of Price))

        If Not poMarket Is Nothing Then

            ' Stop-limit is not handled here, so its box keeps the state Display gave it.
            Select Case pePriceType
                Case PriceType.MIT
                    tscbMIT.Checked = True
                Case PriceType.Stop
                    tscbStop.Checked = True
                Case PriceType.StopSameLimit
                    tscbStopSameLimit.Checked = True
            End Select

            ' GTC is offered only where the market reports GTC orders as supported.
            If poMarket.IsOrderTypeSupported(APIPlus.OrderType.GoodTillCancelled) Then
                If peTimeType = TimeType.GoodTillCancel Then
                    tscbGTC.Checked = True
                End If
            Else
                tscbGTC.Visible = False
            End If

            ' Trail is only ever checked here, never cleared, so a box Display already checked
            ' stays checked.
            If poTrailPrice.HasValue Then
                tscbTrail.Checked = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Turns every action into a Day market order at the current volume, validates it, runs the
    ''' delayed-data check and submits. The method ends by closing the form whether or not anything
    ''' was sent.
    ''' </summary>
    Private Sub MarketClick(ByVal sender As Object, ByVal e As System.EventArgs)
        'Place Market Order

        Dim blnValid As Boolean

        If Not moOrderSubmit Is Nothing Then

            For Each oAction As APIPlus.OrderAction In moOrderSubmit
                With oAction
                    ' Int truncates any fractional part of the volume box value before it goes on
                    ' the order.
                    .Volume = Int(numVolume.Value)
                    .TimeType = TimeType.Day
                    .PriceType = PriceType.Market
                    .LimitPrice = Nothing
                    .StopPrice = Nothing
                    .TrailPrice = Nothing
                    ' Limit, stop and trail prices are emptied and activation cleared so that no
                    ' part of the earlier order type is carried into the market order.
                    .Activation.Clear()
                End With
            Next

            If moOrderSubmit.IsValid Then

                blnValid = True

                ' The order is flagged when any action's exchange sends delayed market data while
                ' that action's account is not marked as delayed.
                For Each oAction As APIPlus.OrderAction In moOrderSubmit
                    If oAction.Market.Exchange.MarketDataType = MarketDataType.Delayed AndAlso Not oAction.Account.Delayed Then
                        blnValid = False
                        Exit For
                    End If
                Next
                ' The confirmation dialog appears only when the setting forces it; with the
                ' setting off, or with no delayed action, the order goes ahead.
                If Not blnValid AndAlso GlobalCore.Settings.ContractSettings.ForceDelayMarketConfirmation Then
                    Dim strCaption As String = "Warning!  Submitting order in Delayed Market."
                    With moOrderSubmit(0)
                        ' Argument {4} is the line break, so the message is two warning lines, a
                        ' blank line, the market description and then the order summary.
                        Dim strMessage As String = String.Format("{0}{4}{1}{4}{4}{2}{4}{3}", _
                            "Clicking Ok will enter an order into a delayed market.", _
                            "The current best bid and offer may differ from what is currently displayed.", _
                            .Market.Display.Description(True), _
                            .GetFullOrderTypeSummary, _
                            vbCrLf)
                        blnValid = Dialogs.Confirm(Me, strMessage, strCaption, True, False, False, False, -1)
                    End With
                Else
                    blnValid = True
                End If

                If blnValid Then
                    ' ProcessAutoPull is called before Submit, and the submit set is cleared after
                    ' it; menReturn keeps the result for OnClosed.
                    GlobalCore.ProcessAutoPull(moOrderSubmit)
                    menReturn = moOrderSubmit.Submit
                    moOrderSubmit.Clear()
                End If
            Else
                ' When validation fails, the first validation message is shown as a tip over the
                ' owner form instead of submitting.
                Dim oMessage As ValidationMessage = moOrderSubmit.FirstMessage
                If Not oMessage Is Nothing Then
                    Dialogs.Tip(Me.Owner, oMessage.Message, 1000)
                End If
            End If

        End If

        Me.Close()

    End Sub

#End Region

#Region "Event Handlers"

    Private Sub PriceMouseDown(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'use for ensuring mousedown/mouseup events in same object, similar to a click

        Try
            ' The pressed row is remembered so that PriceMouseUp acts only when the button is
            ' released over the same row.
            moMouseDownItem = sender
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Row under the last MouseDown; PriceMouseUp clears it after every release.
    ''' </summary>
    Private moMouseDownItem As ToolStripBetterButton
    ''' <summary>
    ''' Stop-limit parameter control, created the first time DisplayParams needs it, added to
    ''' pnlOrderParam once and reused after that.
    ''' </summary>
    Private moSLP As StopLimitParam

    ''' <summary>
    ''' Acts as the row click: when the release is on the pressed row and that row has a price, it
    ''' builds and submits the new order or revises the set, then closes the form. A press and
    ''' release on different rows, or on a row without a price, changes nothing.
    ''' </summary>
    Private Sub PriceMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try

            Dim oItem As ToolStripBetterButton = sender

            If Not oItem Is Nothing AndAlso moMouseDownItem Is oItem Then

                ' The row's Tag is the price that PriceUp/PriceDown last wrote, so a scrolled
                ' ladder sends the price shown on the row.
                Dim oTag As Nullable(Of Price) = oItem.Tag

                If oTag.HasValue Then

                    If Not mblnRevision Then

                        ' The new-order path runs only for a single action, matching the check in
                        ' Display.
                        If Not moOrderSubmit Is Nothing AndAlso moOrderSubmit.Count = 1 Then

                            Dim oOriginalAction As APIPlus.OrderAction = moOrderSubmit(0)

                            With oOriginalAction

                                .Volume = Int(numVolume.Value)

                                ' GTC is applied only when its box is checked; otherwise the order
                                ' becomes a Day order.
                                If tscbGTC.Checked Then
                                    .TimeType = TimeType.GoodTillCancel
                                Else
                                    .TimeType = TimeType.Day
                                End If

                                'If there is a price configuration window with * price selected 
                                If tscbMIT.Checked Then
                                    ' MIT takes the clicked price as its limit price and clears
                                    ' the stop price.
                                    .PriceType = PriceType.MIT
                                    .LimitPrice = oTag
                                    .StopPrice = Nothing
                                ElseIf tscbStopLimit.Checked Then
                                    ' Stop-limit takes the clicked price as the stop and places
                                    ' the limit at the parameter offset from it: a buy adds the
                                    ' offset and a sell subtracts it, so a click at 100.00 with an
                                    ' offset of 0.25 gives 100.25 for a buy and 99.75 for a sell.
                                    .PriceType = PriceType.StopLimit
                                    .StopPrice = oTag
                                    If Not moPriceConfirmParam Is Nothing Then
                                        If .BuySell = BuySell.Buy Then
                                            .LimitPrice = oTag + moPriceConfirmParam.LimitPrice
                                        Else
                                            .LimitPrice = oTag - moPriceConfirmParam.LimitPrice
                                        End If
                                    Else
                                        ' StopPrice was set to oTag just above, so without a
                                        ' parameter control the limit equals the clicked price.
                                        .LimitPrice = oOriginalAction.StopPrice
                                    End If
                                ElseIf tscbStop.Checked Then
                                    ' Stop and stop-same-limit orders carry only a stop price, so
                                    ' the limit price is cleared.
                                    .PriceType = PriceType.Stop
                                    .StopPrice = oTag
                                    .LimitPrice = Nothing
                                ElseIf tscbStopSameLimit.Checked Then
                                    .PriceType = PriceType.StopSameLimit
                                    .StopPrice = oTag
                                    .LimitPrice = Nothing
                                Else
                                    ' With no price-type box checked, PriceType is left as it came
                                    ' on the order and the clicked price becomes the limit price.
                                    .LimitPrice = oTag
                                    .StopPrice = Nothing
                                End If

                                If tscbTrail.Checked Then
                                    ' The trail price is worked out again from the clicked price,
                                    ' side and the price type chosen above, so it follows the new
                                    ' order type.
                                    .TrailPrice = GetTrailingPrice(moMarket, .BuySell, .PriceType, oTag)
                                Else
                                    .TrailPrice = Nothing
                                End If

                            End With

                            ' Validation, the delayed-data confirmation and the submit follow the
                            ' same rules as MarketClick.
                            If moOrderSubmit.IsValid Then

                                ' If the market data is delayed warn
                                Dim blnValid As Boolean = True

                                For Each oAction As APIPlus.OrderAction In moOrderSubmit
                                    If oAction.Market.Exchange.MarketDataType = MarketDataType.Delayed AndAlso Not oAction.Account.Delayed Then
                                        blnValid = False
                                        Exit For
                                    End If
                                Next
                                If Not blnValid AndAlso GlobalCore.Settings.ContractSettings.ForceDelayMarketConfirmation Then
                                    Dim strCaption As String = "Warning!  Submitting order in Delayed Market."
                                    With moOrderSubmit(0)
                                        Dim strMessage As String = String.Format("{0}{4}{1}{4}{4}{2}{4}{3}", _
                                            "Clicking Ok will enter an order into a delayed market.", _
                                            "The current best bid and offer may differ from what is currently displayed.", _
                                            .Market.Display.Description(True), _
                                            .GetFullOrderTypeSummary, _
                                            vbCrLf)
                                        blnValid = Dialogs.Confirm(Me, strMessage, strCaption, True, False, False, False, -1)
                                    End With
                                Else
                                    blnValid = True
                                End If

                                ' OK
                                If blnValid Then
                                    GlobalCore.ProcessAutoPull(moOrderSubmit)
                                    menReturn = moOrderSubmit.Submit
                                    moOrderSubmit.Clear()
                                End If

                            Else
                                Dim oMessage As ValidationMessage = moOrderSubmit.FirstMessage
                                If Not oMessage Is Nothing Then
                                    Dialogs.Tip(Me.Owner, oMessage.Message, 1000)
                                End If
                            End If

                        End If

                    Else


                        'Revise order
                        If Not moOrderRevise Is Nothing AndAlso moOrderRevise.Count > 0 Then

                            ' Each order in the set is moved to the clicked price; the support
                            ' check in Display made them share a side and a limit/stop kind.
                            For Each oOriginalAction As APIPlus.OrderAction In moOrderRevise

                                With oOriginalAction

                                    ' The volume is written only when the box is visible, which
                                    ' Display allows only for a single order.
                                    If numVolume.Visible Then .Volume = Int(numVolume.Value)

                                    Dim oDiff As Nullable(Of Price) = Nothing

                                    ' Limit orders have their limit price replaced by the clicked
                                    ' price.
                                    If .IsLimit Then
                                        .LimitPrice = oTag
                                        oDiff = oTag - .LimitPrice
                                    Else
                                        'keep the stop limit offset when the stop price moves
                                        oDiff = oTag - .StopPrice
                                        ' The offset is taken before the stop is overwritten, and
                                        ' a stop-limit's limit moves by the same amount: stop 50,
                                        ' limit 50.5 and a click at 52 give a difference of 2, a
                                        ' stop of 52 and a limit of 52.5.
                                        .StopPrice = oTag
                                        If .PriceType = PriceType.StopLimit Then
                                            .LimitPrice = .LimitPrice + oDiff
                                        End If
                                    End If

                                    ' A trail price is recalculated only on orders that already
                                    ' had one.
                                    If .TrailPrice.HasValue Then
                                        .TrailPrice = GetTrailingPrice(oOriginalAction.Market, oOriginalAction.BuySell, oOriginalAction.PriceType, oTag)
                                    End If

                                End With

                            Next

                            ' A valid set is revised and then cleared, and menReturn records the
                            ' result so that a Successful revise is not cancelled in OnClosed.
                            If moOrderRevise.IsValid Then
                                menReturn = moOrderRevise.Revise
                                moOrderRevise.Clear()
                            Else
                                Dim oMessage As ValidationMessage = moOrderRevise.FirstMessage
                                If Not oMessage Is Nothing Then
                                    Dialogs.Tip(Me.Owner, oMessage.Message, 1000)
                                End If
                            End If

                        End If

                    End If

                End If

                ' The form closes after any release on a priced row, whether or not the order went
                ' out.
                Me.Close()

            End If

            ' The pressed row is cleared on every release, so the next click needs a fresh
            ' MouseDown.
            moMouseDownItem = Nothing

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Closing here runs OnClosed, which cancels a revision that was never revised successfully.
    ''' </summary>
    Private Sub bbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbClose.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' A drag can start on the form background, the header or the toolbar; capturing the mouse
    ''' keeps move events coming to the form while the cursor is outside it.
    ''' </summary>
    Private Sub GatherMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown, lblHeader.MouseDown, tsTools.MouseDown
        'Dragging enabled

        moDragPoint = Me.PointToClient(Control.MousePosition)
        Me.Capture = True

    End Sub

    Private Sub GatherMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove, lblHeader.MouseMove, tsTools.MouseMove
        'Dragging enabled

        If Me.Capture = True Then
            ' The new top-left corner is the mouse screen position less the grab offset: grabbed
            ' at (10, 5) with the mouse at (300, 200), the form moves to (290, 195).
            Dim oNewLocation As New Point(Control.MousePosition.X - moDragPoint.X, Control.MousePosition.Y - moDragPoint.Y)
            Me.SetDesktopLocation(oNewLocation.X, oNewLocation.Y)
        End If

    End Sub

    Private Sub GatherMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp, lblHeader.MouseUp, tsTools.MouseUp
        'Dragging enabled

        Me.Capture = False

    End Sub

    ''' <summary>
    ''' Keeps the four price-type boxes mutually exclusive; unchecking a box leaves none checked,
    ''' which means a plain limit price. DisplayParams then shows or hides the stop-limit panel, and
    ''' the ladder is rebuilt and the cursor moved when the panel's height changed or mouse location
    ''' is on.
    ''' </summary>
    Private Sub tsbStopSameLimit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tscbStopSameLimit.CheckedChanged

        If tscbStopSameLimit.Checked Then
            If tscbStopLimit.Checked Then
                tscbStopLimit.Checked = False
            End If
            If tscbStop.Checked Then
                tscbStop.Checked = False
            End If
            If tscbMIT.Checked Then
                tscbMIT.Checked = False
            End If
        End If

        If DisplayParams() OrElse mblnLocateMouse Then
            UpdateDisplay()
            LocateMouse()
        End If

    End Sub

    ''' <summary>
    ''' Same exclusion and layout refresh as the stop-same-limit handler, for the Stop box.
    ''' </summary>
    Private Sub tsbStop_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tscbStop.CheckedChanged

        If tscbStop.Checked Then
            If tscbStopLimit.Checked Then
                tscbStopLimit.Checked = False
            End If
            If tscbStopSameLimit.Checked Then
                tscbStopSameLimit.Checked = False
            End If
            If tscbMIT.Checked Then
                tscbMIT.Checked = False
            End If
        End If

        If DisplayParams() OrElse mblnLocateMouse Then
            UpdateDisplay()
            LocateMouse()
        End If

    End Sub

    ''' <summary>
    ''' Same exclusion and refresh for the stop-limit box; checking it is what makes DisplayParams
    ''' open the parameter panel.
    ''' </summary>
    Private Sub tsbStopLimit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tscbStopLimit.CheckedChanged

        If tscbStopLimit.Checked Then
            If tscbStop.Checked Then
                tscbStop.Checked = False
            End If
            If tscbStopSameLimit.Checked Then
                tscbStopSameLimit.Checked = False
            End If
            If tscbMIT.Checked Then
                tscbMIT.Checked = False
            End If
        End If

        If DisplayParams() OrElse mblnLocateMouse Then
            UpdateDisplay()
            LocateMouse()
        End If

    End Sub

    ''' <summary>
    ''' Same exclusion and refresh for the MIT box.
    ''' </summary>
    Private Sub tscbMIT_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tscbMIT.CheckedChanged

        If tscbMIT.Checked Then
            If tscbStopLimit.Checked Then
                tscbStopLimit.Checked = False
            End If
            If tscbStop.Checked Then
                tscbStop.Checked = False
            End If
            If tscbStopSameLimit.Checked Then
                tscbStopSameLimit.Checked = False
            End If
        End If

        If DisplayParams() OrElse mblnLocateMouse Then
            UpdateDisplay()
            LocateMouse()
        End If

    End Sub

    ''' <summary>
    ''' Shows the stop-limit parameter control while the stop-limit box is checked and collapses the
    ''' panel otherwise. It returns True only when pnlOrderParam's height changed, telling the
    ''' caller that the form must be resized, and moPriceConfirmParam is reset at the start of each
    ''' call.
    ''' </summary>
    Private Function DisplayParams() As Boolean
        DisplayParams = False

        'Keep track of whether param control exists on order ticket
        moPriceConfirmParam = Nothing

        If tscbStopLimit.Checked Then
            'show param area
            If Not moOrderSubmit Is Nothing AndAlso _
                moOrderSubmit.Count = 1 Then

                ' The control is created and added to the panel only once, then reused on later
                ' checks.
                If moSLP Is Nothing Then
                    moSLP = New StopLimitParam
                    pnlOrderParam.Controls.Add(moSLP)
                End If

                moSLP.Visible = True
                moSLP.Dock = System.Windows.Forms.DockStyle.Fill

                moSLP.BackColor = Color.Transparent

                If meBuySell = BuySell.Buy Then
                    ' The control starts from the order's current offset: a buy with stop 100 and
                    ' limit 100.25 starts at 0.25, and a sell uses stop minus limit, so it is the
                    ' same distance measured the other way.
                    moSLP.Init(moOrderSubmit(0).Market, moOrderSubmit(0).LimitPrice - moOrderSubmit(0).StopPrice, moOrderSubmit(0).StopPrice, BuySell.Buy)
                Else
                    moSLP.Init(moOrderSubmit(0).Market, moOrderSubmit(0).StopPrice - moOrderSubmit(0).LimitPrice, moOrderSubmit(0).StopPrice, BuySell.Sell)
                End If

                ' The panel is sized to the control's minimum height plus the panel's top and
                ' bottom padding, and True is returned only when that changes the height.
                If pnlOrderParam.Height <> moSLP.MinimumSize.Height + pnlOrderParam.Padding.Top + pnlOrderParam.Padding.Bottom Then
                    DisplayParams = True
                    pnlOrderParam.Height = moSLP.MinimumSize.Height + pnlOrderParam.Padding.Top + pnlOrderParam.Padding.Bottom
                End If

                ' Publishing the control here is what lets PriceMouseUp and the ticket button read
                ' the user's offset.
                moPriceConfirmParam = moSLP

            End If

        Else

            'remove spare params
            If pnlOrderParam.Height <> 0 Then
                ' Collapsing the panel also returns True, so the form shrinks on the next
                ' UpdateDisplay.
                pnlOrderParam.Height = 0
                DisplayParams = True
            End If

            If Not moSLP Is Nothing Then
                ' The control is reset with no offset while it is hidden, and the order's stop
                ' price and side are passed again.
                moSLP.Init(moOrderSubmit(0).Market, Nothing, moOrderSubmit(0).StopPrice, moOrderSubmit(0).BuySell)
            End If

        End If

    End Function

#End Region

    ''' <summary>
    ''' Hands the order off to the full ticket dialog: a revision goes to the revise dialog and
    ''' closes this form, while a new order gets the centre price and the toolbar choices and is
    ''' sent to the new-order dialog.
    ''' </summary>
    Private Sub bbTicket_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbTicket.Click

        If mblnRevision Then

            ' A new OrderRevise is taken from the host's account data and filled with the same
            ' actions; when this form then closes, OnClosed still cancels moOrderRevise because
            ' menReturn is not Successful.
            Dim oRevise As APIPlus.OrderRevise = GlobalCore.Host.AccountData.OrderRevise

            For Each oAction As APIPlus.OrderReviseAction In moOrderRevise
                oRevise.Add(oAction)
            Next
            GlobalCore.ReviseOrderDialog(oRevise)

            Me.Close()

        Else

            If Not moOrderSubmit Is Nothing AndAlso moOrderSubmit.Count = 1 Then

                ' The ticket uses the centre price given to Display, not the price of any scrolled
                ' or clicked row.
                Dim oTag As Nullable(Of Price) = moPrice
                Dim oOriginalAction As APIPlus.OrderAction = moOrderSubmit(0)

                With oOriginalAction

                    ' These assignments follow the same price-type rules as PriceMouseUp, with the
                    ' centre price in place of the clicked one.
                    .Volume = Int(numVolume.Value)

                    If tscbGTC.Checked Then
                        .TimeType = TimeType.GoodTillCancel
                    Else
                        .TimeType = TimeType.Day
                    End If

                    If tscbMIT.Checked Then
                        .PriceType = PriceType.MIT
                        .LimitPrice = oTag
                        .StopPrice = Nothing
                    ElseIf tscbStopLimit.Checked Then
                        .PriceType = PriceType.StopLimit
                        .StopPrice = oTag
                        If Not moPriceConfirmParam Is Nothing Then
                            If .BuySell = BuySell.Buy Then
                                .LimitPrice = oTag + moPriceConfirmParam.LimitPrice
                            Else
                                .LimitPrice = oTag - moPriceConfirmParam.LimitPrice
                            End If
                        Else
                            .LimitPrice = oOriginalAction.StopPrice
                        End If
                    ElseIf tscbStop.Checked Then
                        .PriceType = PriceType.Stop
                        .StopPrice = oTag
                        .LimitPrice = Nothing
                    ElseIf tscbStopSameLimit.Checked Then
                        .PriceType = PriceType.StopSameLimit
                        .StopPrice = oTag
                        .LimitPrice = Nothing
                    Else
                        .LimitPrice = oTag
                        .StopPrice = Nothing
                    End If


                    If tscbTrail.Checked Then
                        .TrailPrice = GetTrailingPrice(moMarket, .BuySell, .PriceType, oTag)
                    Else
                        .TrailPrice = Nothing
                    End If

                End With

            End If

            ' The new-order dialog is opened with the submit as built above, and this method
            ' leaves the ladder open.
            GlobalCore.NewOrderDialog(moOrderSubmit, False)

        End If

    End Sub

#Region "Price Scroll"

    Private Sub bbPriceUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbUp.Click
        PriceUp(True)
    End Sub

    ''' <summary>
    ''' A page moves every priced row by 2n+1 increments (7 with 3 levels), so the next block of
    ''' prices appears with no overlap; the wheel passes False to move one increment. Only the rows
    ''' change, so moPrice and the ticket button's price stay put.
    ''' </summary>
    Private Sub PriceUp(ByVal pbPage As Boolean)
        Dim iIncrementIncrement As Integer = 1

        'shift all prices upward a page
        If pbPage Then
            iIncrementIncrement = (miPriceLevels * 2) + 1
        End If

        For Each oItem As ToolStripBetterButton In tsPrices.Items
            ' Only rows with a price tag move, which skips the market row.
            If Not oItem.Tag Is Nothing Then
                Dim oItemTagOld As Nullable(Of Price) = oItem.Tag
                Dim oItemTagNew = oItemTagOld.Value.AddIncrements(moMarket, CDec(iIncrementIncrement))
                oItem.Tag = oItemTagNew
                oItem.Text = Price.ToDisplay(moMarket, oItemTagNew)
            End If
        Next
    End Sub

    Private Sub bbDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbDown.Click
        PriceDown(True)
    End Sub

    ''' <summary>
    ''' Mirror of PriceUp: a page moves down by 2n+1 increments and the wheel moves down by one.
    ''' </summary>
    Private Sub PriceDown(ByVal pbPage As Boolean)
        Dim iIncrementIncrement As Integer = -1

        'shift all prices downward a page
        If pbPage Then
            iIncrementIncrement = -((miPriceLevels * 2) + 1)
        End If

        For Each oItem As ToolStripBetterButton In tsPrices.Items
            If Not oItem.Tag Is Nothing Then
                Dim oItemTagOld As Nullable(Of Price) = oItem.Tag
                Dim oItemTagNew = oItemTagOld.Value.AddIncrements(moMarket, CDec(iIncrementIncrement))
                oItem.Tag = oItemTagNew
                oItem.Text = Price.ToDisplay(moMarket, oItemTagNew)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' In revision mode the revise set is passed to PullOrders, then cleared before the form
    ''' closes.
    ''' </summary>
    Private Sub bbPull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbPull.Click

        If mblnRevision Then GlobalCore.PullOrders(Me, moOrderRevise, "")
        moOrderRevise.Clear()

        Me.Close()

    End Sub

#Region "Screen Text"

    ''' <summary>
    ''' Called from the constructor before any layout, so localized texts and quantity labels are in
    ''' place when UpdateDisplay runs.
    ''' </summary>
    Protected Sub InitializeScreenText()

        'Language 
        lblMultipleOrders.Text = ResourceManager.GetResourceString(Me.GetType, "Multiple Orders")
        ' The market row text is read here and used when UpdateDisplay creates the market row.
        mstrMarketDisplay = ResourceManager.GetResourceString(Me.GetType, "MKT")
        bbTicket.Text = ResourceManager.GetResourceString(Me.GetType, "TKT")

        'Set Button Values
        btnQuantity1.Text = GlobalCore.Settings.NumPickerSettings.Quantity1.ToString
        btnQuantity2.Text = GlobalCore.Settings.NumPickerSettings.Quantity2.ToString
        btnQuantity3.Text = GlobalCore.Settings.NumPickerSettings.Quantity3.ToString
        btnQuantity4.Text = GlobalCore.Settings.NumPickerSettings.Quantity4.ToString
        btnQuantity5.Text = GlobalCore.Settings.NumPickerSettings.Quantity5.ToString
        btnQuantity6.Text = GlobalCore.Settings.NumPickerSettings.Quantity6.ToString
        btnQuantity7.Text = GlobalCore.Settings.NumPickerSettings.Quantity7.ToString
        btnQuantity8.Text = GlobalCore.Settings.NumPickerSettings.Quantity8.ToString
        btnQuantity9.Text = GlobalCore.Settings.NumPickerSettings.Quantity9.ToString
        btnQuantity10.Text = GlobalCore.Settings.NumPickerSettings.Quantity10.ToString

        ' Each quantity button gets an empty tooltip and has AutoToolTip turned off, so hovering
        ' does not show the button's number as a tooltip.
        btnQuantity1.ToolTipText = ""
        btnQuantity2.ToolTipText = ""
        btnQuantity3.ToolTipText = ""
        btnQuantity4.ToolTipText = ""
        btnQuantity5.ToolTipText = ""
        btnQuantity6.ToolTipText = ""
        btnQuantity7.ToolTipText = ""
        btnQuantity8.ToolTipText = ""
        btnQuantity9.ToolTipText = ""
        btnQuantity10.ToolTipText = ""

        btnQuantity1.AutoToolTip = False
        btnQuantity2.AutoToolTip = False
        btnQuantity3.AutoToolTip = False
        btnQuantity4.AutoToolTip = False
        btnQuantity5.AutoToolTip = False
        btnQuantity6.AutoToolTip = False
        btnQuantity7.AutoToolTip = False
        btnQuantity8.AutoToolTip = False
        btnQuantity9.AutoToolTip = False
        btnQuantity10.AutoToolTip = False


    End Sub

    ''' <summary>
    ''' Each of the ten quantity buttons sets the volume to its configured quantity, read from the
    ''' settings at click time rather than from the button text; values outside numVolume's 0 to
    ''' 99999 range are rejected by the control.
    ''' </summary>
    Private Sub btnQuantity1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity1.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity1
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity2.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity2
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity3_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity3.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity3
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity4_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity4.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity4
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity5_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity5.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity5
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity6_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity6.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity6
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity7_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity7.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity7
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity8_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity8.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity8
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity9_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity9.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity9
        numVolume.Value = iValue
    End Sub

    Private Sub btnQuantity10_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnQuantity10.MouseUp
        Dim iValue As Integer = GlobalCore.Settings.NumPickerSettings.Quantity10
        numVolume.Value = iValue
    End Sub

#End Region

End Class
