Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.ModelManagement.GridEditors
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet

    ''' <summary>
    ''' The controller's event types, its forwarding of the data handler's and the market
    ''' manager's events, and the display steps DisplayRefresh runs: filter and sort of the view,
    ''' header check, value templates, best fit and centring on the at-the-money strike.
    ''' </summary>
    Partial Friend Class OptionSheetGridController
        Implements IDisposable

        Public Delegate Sub MarketListCompleteEventHandler(ByVal poManager As MarketManager)
        Public Delegate Sub DynamicDataHandlerChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs.DynamicDataChangedEventArgs)
        Public Delegate Sub UnderlyingMarketDepthUpdateEventHandler(ByVal poMarket As ReferenceMarket, ByVal poDepth As MarketDepth)
        Public Delegate Sub UnderlyingMarketSettlementEventHandler(ByVal poMarket As ReferenceMarket, ByVal poSettle As MarketSettlement)
        Public Delegate Sub CenterAndBestFitCompleteEventHandler()
        Public Delegate Sub DisplayRefreshedEventHandler()
        Public Delegate Sub BuildSheetCompleteEventHandler()
        Private Delegate Sub DisplayRefreshDelegate(ByVal bestfit As Boolean)

        ''' <summary>The expiry the sheet shows (its underlying and first call/put market).</summary>
        Public ReadOnly Property ExpiryGroup As APIPlus.ContractExpiry
            Get
                Return moContractExpiry
            End Get
        End Property

        Public ReadOnly Property ExpiryDate As Integer?
            Get
                If moContractExpiry Is Nothing Then Return Nothing
                Return moContractExpiry.ExpiryDate
            End Get
        End Property

        Public ReadOnly Property IsBuilt As Boolean
            Get
                Return mbIsBuilt
            End Get
        End Property

        Private Sub moMarkets_MarketListComplete(ByVal poManager As MarketManager) Handles moMarkets.MarketListComplete
            RaiseEvent MarketListComplete(poManager)
        End Sub

        Private Sub moDynamicDataHandler_Changed(ByVal sender As Object, ByVal e As EventArgs.DynamicDataChangedEventArgs)
            If mbIsDisposed Then Return
            RaiseEvent DynamicDataHandlerChanged(sender, e)
            ' The first results after a build centre the sheet on the at-the-money strike.
            If mbFitAndCenterSheet AndAlso mbIsBuilt AndAlso moDynamicDataHandler IsNot Nothing AndAlso moDynamicDataHandler.AtTheMoneyStrikeCash.HasValue Then
                DisplayRefresh(True)
            End If
        End Sub

        Private Sub moDynamicDataHandler_UnderlyingMarketDepthUpdate(ByVal poMarket As ReferenceMarket, ByVal poDepth As MarketDepth)
            If Not mbIsDisposed Then RaiseEvent UnderlyingMarketDepthUpdate(poMarket, poDepth)
        End Sub

        Private Sub moDynamicDataHandler_UnderlyingMarketSettlement(ByVal poMarket As ReferenceMarket, ByVal poSettle As MarketSettlement)
            If Not mbIsDisposed Then RaiseEvent UnderlyingMarketSettlement(poMarket, poSettle)
        End Sub

        ''' <summary>
        ''' Makes the check timer update the cells' calculation state on its next tick (after a
        ''' subscription change).
        ''' </summary>
        Public Sub UpdateCheckTime()
            mdtLastSubscriptionCheckTime = Date.MinValue
        End Sub

        ''' <summary>The view the sheet shows: its own when pinned, else the shared one.</summary>
        Private Function GetCurrentView() As Config.ViewConfig
            Dim sViewID As String = If(moConfig.PinView, moConfig.ViewID, SharedSettingsHost.Instance.SheetViews.ViewID)
            Return SharedSettingsHost.Instance.SheetViews.GetView(sViewID)
        End Function

        ''' <summary>
        ''' Applies the view's field order and filter. Horizontal: each field row takes its place
        ''' in the view's SortOrder in column 1 (fields the order does not name keep their build
        ''' position after them) and the grid filters again through CustomFilterRow. Vertical: the
        ''' columns take the view's order and visibility.
        ''' </summary>
        Private Sub FilterAndSortView()
            If moGrid Is Nothing OrElse Not mbIsBuilt Then Return
            Dim loView As Config.ViewConfig = GetCurrentView()
            If loView Is Nothing Then Return
            Dim lasOrder As String() = If(loView.SortOrder, New String() {})
            Select Case meLayout
                Case OptionSheetLayoutType.Horizontal
                    Dim lnRow As Integer = 0
                    For Each r As GridRow In moGrid.Rows
                        Dim sTag As String = TryCast(r(0), String)
                        Dim lnIndex As Integer = If(sTag Is Nothing, -1, Array.IndexOf(lasOrder, sTag))
                        If lnIndex < 0 Then lnIndex = lasOrder.Length + lnRow
                        Dim sData As IGridDataObject = r.RowData
                        If Not Object.Equals(sData.Item(1), lnIndex) Then
                            sData.Item(1) = lnIndex
                            r.RowData.UpdateData(sData)
                        End If
                        lnRow += 1
                    Next
                    moGrid.SetRowFilter(moGrid.GetRowFilter())
                Case OptionSheetLayoutType.Vertical
                    For Each c As GridColumn In moGrid.Columns
                        Dim lnIndex As Integer = If(c.Tag Is Nothing, -1, Array.IndexOf(lasOrder, CStr(c.Tag)))
                        If lnIndex >= 0 AndAlso c.DisplayIndex <> lnIndex Then c.DisplayIndex = lnIndex
                    Next
                    ColumnHideUnHide()
            End Select
        End Sub

        ''' <summary>
        ''' True when the header description type in the settings is not the one the last best
        ''' fit measured (always so before the first one), so the sheet must be fitted again.
        ''' </summary>
        Private Function SetGridHeaders() As Boolean
            Return meHeaderType <> SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.Descriptions
        End Function

        ''' <summary>
        ''' Gives the value columns a template as wide as the longest strike text, growing only,
        ''' so the best fit leaves room for the widest value.
        ''' </summary>
        Private Sub UpdateColumnsValueTemplate()
            If moContractExpiry Is Nothing Then Return
            For Each loStrike As ContractExpiryStrike In moContractExpiry
                Dim lmkt As Market = loStrike.CallOrPutMarket
                If lmkt IsNot Nothing Then
                    miGrowOnlyCharCount = Math.Max(miGrowOnlyCharCount, Price.ToDisplay(lmkt, loStrike.StrikePrice).Length + 1)
                End If
            Next
            Dim sTemplate As String = New String("8"c, Math.Max(miGrowOnlyCharCount, 1))
            If sTemplate = mstrLastBestFitTemplate Then Return
            mstrLastBestFitTemplate = sTemplate
            For Each c As GridColumn In moGrid.Columns
                ' The hidden key columns (tag, order number, descriptions) keep their own width.
                If meLayout = OptionSheetLayoutType.Horizontal AndAlso c.DataIndex < 3 Then Continue For
                c.ValueTemplate = sTemplate
            Next
        End Sub

        ''' <summary>Fits the sheet and centres it on the at-the-money strike.</summary>
        Private Sub CenterAndBestFit()
            If mbIsDisposed Then Return
            BestFit()
            ' Until the at-the-money strike is known the sheet stays due for centring, and the
            ' first data change that brings it centres the sheet.
            If CenterAtTheMoney() Then mbFitAndCenterSheet = False
            RaiseEvent CenterAndBestFitComplete()
        End Sub

        ''' <summary>
        ''' Scrolls the at-the-money strike to the middle: its column in the horizontal layout, its
        ''' row in the vertical one. False when there is no at-the-money strike (yet).
        ''' </summary>
        Public Function CenterAtTheMoney() As Boolean
            If mbIsDisposed OrElse moGrid Is Nothing OrElse moDynamicDataHandler Is Nothing Then Return False
            Dim loATM As ContractExpiryStrike = Nothing
            If Not moDynamicDataHandler.TryGetATMStrikeGroup(loATM) OrElse loATM Is Nothing Then Return False
            Try
                For Each r As GridRow In moGrid.Rows
                    For Each c As GridColumn In moGrid.Columns
                        Dim loCell As CellItems.CellModelOutputItem = TryCast(r(c.DataIndex), CellItems.CellModelOutputItem)
                        If loCell IsNot Nothing AndAlso loCell.StrikeGroup Is loATM Then
                            If meLayout = OptionSheetLayoutType.Horizontal Then
                                moGrid.ScrollToColumn(c, ScrollToColumnMethod.Center)
                            Else
                                moGrid.ScrollToRow(r, ScrollToRowMethod.Middle)
                            End If
                            Return True
                        End If
                    Next
                Next
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Opens the knots editor of the sheet's profile at the given screen point, for the crux
        ''' volatility (Manual) or the at-the-money straddle (Straddle).
        ''' </summary>
        Public Sub EditProfileKnots(ByVal owner As Form, ByVal location As Point, ByVal size As Size, ByVal mode As KnotsEditorPopupForm.KnotEditorMode)
            If Profile Is Nothing OrElse moDynamicDataHandler Is Nothing Then Return
            Dim loATM As ContractExpiryStrike = Nothing
            If Not moDynamicDataHandler.TryGetATMStrikeGroup(loATM) OrElse loATM Is Nothing Then Return
            Using loForm As New KnotsEditorPopupForm(Profile, loATM.CallOrPutMarket, moDynamicDataHandler.AtTheMoneyCash, loATM.StrikeCash, mode)
                loForm.StartPosition = FormStartPosition.Manual
                loForm.Location = New Point(location.X, location.Y + size.Height)
                If loForm.ShowDialog(owner) = DialogResult.OK Then DisplayRefresh(False)
            End Using
        End Sub

    End Class

End Namespace
