' Builds and maintains an option sheet on a T4Grid for one account and contract expiry, and maps
' mouse points back to sheet cells. InitializeGrid and UpdateGridStyles set a read-only,
' headerless grid look. BuildSheet tears down the previous contract event handlers, MarketManager,
' dynamic data handler and timers, then wires new ones and fills the grid in a horizontal or
' vertical layout. Contract series events and shared settings changes then call DisplayRefresh.
' The shared state is moAccount, moContractExpiry, meLayout, moDynamicDataHandler, moMarkets, the
' check and calculation timers, and mbIsBuilt, which BuildSheet sets only after a build completes.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Controllers
Imports DALLEDEX.T4Grid.Controllers.DragSort
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DALLEDEX.T4Screen2.OptionSheet.Config.Group
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports DALLEDEX.T4Screen2.OptionSheet.V2.Views

Namespace OptionSheet

    Partial Friend Class OptionSheetGridController
        Implements IDisposable

#Region " Properties "

        ''' <summary>
        ''' Maps a client point to a SheetHitInfo describing the sheet cell under it, including its
        ''' strike group, display type, model display and call/put side.
        ''' </summary>
        Public Function GetHitInfo(ByVal x As Integer, ByVal y As Integer) As SheetHitInfo

            ' Default result, with row and column -1, empty rectangles and an Undefined display.
            ' It is returned when the point misses a row or column, when the cell is not one of
            ' the four handled item types, or when an exception is traced.
            Dim oInfo As New SheetHitInfo(New Point(x, y), -1, -1, Rectangle.Empty, Rectangle.Empty, Nothing, modOptions.OptionSheetCellItemDisplayType.Undefined, Nothing, Nothing)

            Try
                Dim oHitInfo As T4Grid.HitInfo

                ' Determine which cell item we clicked on
                oHitInfo = moGrid.ComputeHitInfo(x, y)

                ' Did we hit a gridRow and Field
                If oHitInfo.Row IsNot Nothing AndAlso oHitInfo.Column IsNot Nothing Then

                    ' The item is read from the row at the column's DataIndex. If it is not a
                    ' SheetCellItem, TryCast yields Nothing, none of the TypeOf branches match,
                    ' and the default result is returned.
                    Dim oItem As SheetCellItem = TryCast(oHitInfo.Row.Item(oHitInfo.Column.DataIndex), SheetCellItem)

                    ' We hit a cell and a row
                    ' We hit an at the money field
                    If TypeOf oItem Is CellItems.CellAtTheMoneyStrikeItem Then
                        Dim oCell As CellItems.CellAtTheMoneyStrikeItem = TryCast(oItem, CellItems.CellAtTheMoneyStrikeItem)
                        ' We hit a cell
                        If oCell IsNot Nothing Then
                            ' Only the grid cell rectangle is filled in; the cell-level rectangle
                            ' stays Empty in every branch.
                            Dim oCellRect As Rectangle = Rectangle.Empty
                            Dim oGridCellRect As Rectangle = moGrid.GetCellRect(oHitInfo.Row, oHitInfo.Column)
                            ' At-the-money strike items and model output items pass their
                            ' ModelDisplay. The account and CP inventory branches pass Nothing in
                            ' that position.
                            Return New SheetHitInfo(New Point(x, y), oItem.Row, oItem.Column, oCellRect, oGridCellRect, oCell.StrikeGroup, oCell.Display, oCell.ModelDisplay, oCell.CallPut)
                        End If
                        ' We hit an account field
                    ElseIf TypeOf oItem Is CellItems.CellAccountItem Then
                        Dim oCell As CellItems.CellAccountItem = TryCast(oItem, CellItems.CellAccountItem)
                        ' We hit a cell
                        If oCell IsNot Nothing Then
                            Dim oCellRect As Rectangle = Rectangle.Empty
                            Dim oGridCellRect As Rectangle = moGrid.GetCellRect(oHitInfo.Row, oHitInfo.Column)
                            Return New SheetHitInfo(New Point(x, y), oItem.Row, oItem.Column, oCellRect, oGridCellRect, oCell.StrikeGroup, oCell.Display, Nothing, oCell.CallPut)
                        End If
                        ' We hit an CP account inventory field
                    ElseIf TypeOf oItem Is CellItems.CellAccountCPInventory Then
                        Dim oCell As CellItems.CellAccountCPInventory = TryCast(oItem, CellItems.CellAccountCPInventory)
                        ' We hit a cell
                        If oCell IsNot Nothing Then
                            Dim oCellRect As Rectangle = Rectangle.Empty
                            Dim oGridCellRect As Rectangle = moGrid.GetCellRect(oHitInfo.Row, oHitInfo.Column)
                            Return New SheetHitInfo(New Point(x, y), oItem.Row, oItem.Column, oCellRect, oGridCellRect, oCell.StrikeGroup, oCell.Display, Nothing, oCell.CallPut)
                        End If
                        ' We hit a model cell
                    ElseIf TypeOf oItem Is CellItems.CellModelOutputItem Then
                        Dim oCell As CellItems.CellModelOutputItem = TryCast(oItem, CellItems.CellModelOutputItem)
                        ' We hit a cell
                        If oCell IsNot Nothing Then
                            Dim oCellRect As Rectangle = Rectangle.Empty
                            Dim oGridCellRect As Rectangle = moGrid.GetCellRect(oHitInfo.Row, oHitInfo.Column)
                            Return New SheetHitInfo(New Point(x, y), oItem.Row, oItem.Column, oCellRect, oGridCellRect, oCell.StrikeGroup, oCell.Display, oCell.ModelDisplay, oCell.CallPut)
                        End If

                    End If

                End If

            Catch ex As System.Exception
                ' Any failure in hit testing is traced and the caller still gets the default
                ' "nothing hit" result below.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return oInfo

        End Function

#End Region

#Region " Build Sheet "

        ''' <summary>
        ''' Sets the grid up as a display-only surface: no selection, grouping, editing, user
        ''' sorting, column sizing, column dragging or column headers.
        ''' </summary>
        Private Sub InitializeGrid()

            moGrid.AsyncMode = T4Grid.AsyncMode.Enabled

            moGrid.SelectionMode = T4Grid.SelectionMode.None
            moGrid.FocusMode = T4Grid.FocusMode.CellText
            moGrid.GroupMode = T4Grid.GroupMode.None
            moGrid.EditMode = T4Grid.EditMode.None

            moGrid.AllowUserSorting = False

            moGrid.GridLines = T4Grid.GridLines.None
            moGrid.ColumnDragEnabled = False
            moGrid.ColumnHeaderVisisble = False
            moGrid.AutoSizeOnFontChange = T4Grid.BestFitType.None
            moGrid.DefaultGridStyles.Grid.AllMargins = 0
            moGrid.ColumnSizingEnabled = False
            ' The grid's default background follows the control's own BackColor.
            moGrid.DefaultGridStyles.Grid.BackColor = moGrid.BackColor

            ' seems to be something shared across the whole sheet
            moGrid.DefaultGridStyles.Row.TextAlignment = T4Grid.TextAlignment.MiddleCenter
            moGrid.DefaultGridStyles.ColumnHeader.FontStyle = System.Drawing.FontStyle.Bold
            moGrid.DefaultGridStyles.ColumnHeader.TextAlignment = T4Grid.TextAlignment.MiddleCenter
            moGrid.DefaultGridStyles.ColumnHeader.BackColor = Color.Black

            ' Applies margins from the shared sheet format settings and the theme workspace colour
            ' before any column exists.
            UpdateGridStyles()

            ' Adds a hidden column named "x" bound to data index 0.
            Dim oColumn As T4Grid.GridColumn = moGrid.AddColumn("x", "x")
            oColumn.DataIndex = 0
            oColumn.Visible = False

        End Sub

        ''' <summary>
        ''' Re-reads margins and the workspace colour, so it can be called again when settings or
        ''' theme change.
        ''' </summary>
        Private Sub UpdateGridStyles()

            ' Same reason, accross the whole sheet
            With moGrid.DefaultGridStyles.Grid

                ' Top and bottom each get half of AllMargins, rounded away from zero; left and
                ' right get the full value. For example, AllMargins 5 gives 5 / 2 = 2.5, which
                ' rounds to 3 for top and 3 for bottom, and 5 for left and right.
                .MarginTop = Math.Round(Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllMargins / 2, 0, MidpointRounding.AwayFromZero)
                .MarginBottom = Math.Round(Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllMargins / 2, 0, MidpointRounding.AwayFromZero)
                .MarginLeft = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllMargins
                .MarginRight = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllMargins

            End With

            moGrid.GridAppWorkspace = Theme.Instance.Styles.GridAppWorkspace.BackColor

        End Sub

        ''' <summary>
        ''' Releases every disposable SheetCellItem held in the grid's rows through
        ''' GlobalCore.DelayedDispose instead of disposing it immediately; the rows themselves are
        ''' left in the grid.
        ''' </summary>
        Private Sub ClearCells()

            Try

                For Each oRow As T4Grid.GridRow In moGrid.Rows

                    For nField As Integer = 0 To oRow.FieldCount - 1

                        ' Fields that are not SheetCellItem, including Nothing, are skipped.
                        Dim oCell As OptionSheet.SheetCellItem = TryCast(oRow.Item(nField), OptionSheet.SheetCellItem)
                        If oCell IsNot Nothing Then

                            Dim oDisposable As IDisposable = TryCast(oCell, IDisposable)
                            If oDisposable IsNot Nothing Then
                                GlobalCore.DelayedDispose(oDisposable)
                            End If

                        End If

                    Next

                Next

            Catch ex As System.Exception
                ' An exception stops the walk, so cells after the failing one are not released.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        ''' <summary>
        ''' Commits pending grid changes and releases cell items inside a single
        ''' BeginUpdate/EndUpdate pair. Finally keeps EndUpdate balanced with BeginUpdate even if
        ''' either step throws.
        ''' </summary>
        Private Sub ClearGrid()

            If moGrid IsNot Nothing Then
                moGrid.BeginUpdate()
                Try
                    moGrid.CommitChanges()
                    ClearCells()
                Catch ex As System.Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    moGrid.EndUpdate()
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds the sheet and returns True only when a build finishes without an exception. It
        ''' returns False when nothing needed rebuilding, when either argument is Nothing, or when
        ''' the build throws.
        ''' </summary>
        Public Function BuildSheet(ByVal account As APIPlus.Account, ByVal contractexpiry As APIPlus.ContractExpiry) As Boolean

            Dim bResult As Boolean = False

            Dim loProfile As APIPlus.VolatilityProfileBase = Nothing

            ' A rebuild happens when the account or expiry is a different object from the stored
            ' one, or when the configured layout differs from the last built layout. For example,
            ' the same account and expiry with the config switched from Horizontal to Vertical
            ' still rebuilds; the same objects and the same layout return False immediately.
            If Not (moAccount Is account _
                AndAlso moContractExpiry Is contractexpiry) _
                OrElse Not meLayout.Equals(moConfig.Layout) Then
                'ok rebuild
                mbIsBuilt = False

                ' Existing cells are released and the old contract's events unhooked before the
                ' stored references are replaced, so the old contract can no longer call into this
                ' controller.
                ClearCells()
                If Not moContractExpiry Is Nothing Then
                    RemoveHandler moContractExpiry.Contract.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
                    RemoveHandler moContractExpiry.Contract.ContractSeriesChanged, AddressOf ContractSeriesChanged
                End If

                If Not moMarkets Is Nothing Then
                    GlobalCore.DelayedDispose(moMarkets)
                    moMarkets = Nothing
                End If

                ' The check timer stays stopped for the whole rebuild and is restarted only on the
                ' success path.
                moCheckTimer.Stop()

                ' If either argument is Nothing, the old state has already been torn down. In that
                ' case mbIsBuilt stays False and the previous account and expiry references are
                ' kept.
                If Not account Is Nothing AndAlso Not contractexpiry Is Nothing Then

                    moAccount = account
                    moContractExpiry = contractexpiry

                    AddHandler moContractExpiry.Contract.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
                    AddHandler moContractExpiry.Contract.ContractSeriesChanged, AddressOf ContractSeriesChanged

                    ' Set the Profile on Load
                    moContractExpiry.Contract.TradeSeries.TryGetProfile(moContractExpiry.ExpiryDate, loProfile)

                    ' TryGetProfile can leave loProfile as Nothing when the trade series has no
                    ' profile for this expiry date.
                    If loProfile IsNot Nothing Then
                        System.Diagnostics.Trace.WriteLine($"Profile Set {loProfile.ToString}")
                    End If

                    ' A fresh MarketManager is created for the new contract and must be
                    ' initialised before the layout is built.
                    moMarkets = New MarketManager(moContractExpiry.Contract)
                    moMarkets.Init()

                    meLayout = moConfig.Layout

                    ' An Undefined layout in the config falls back to Horizontal.
                    If meLayout = modOptions.OptionSheetLayoutType.Undefined Then
                        meLayout = modOptions.OptionSheetLayoutType.Horizontal
                    End If

                    miGrowOnlyCharCount = 0

                    Tracing.InfoTrace("OptionSheetGridController.BuildSheet(), DisplayMode: {0}", "Not Defined Yet")

                    ' Started here, so the build time traced below covers the handler setup, the
                    ' layout build, the commit and the first refresh.
                    Dim oPerfTimer As New PerformanceTimer(True)

                    Try

                        ' Paired with EndUpdate in Finally, so the grid is released even when the
                        ' build throws.
                        moGrid.BeginUpdate()

                        ' Calculations are paused while the grid is rebuilt and restarted only
                        ' after a successful build.
                        moCalculationTimer.Stop()

                        Dim oDepth As MarketDepth = moContractExpiry.GetFirstStrike.CallOrPutMarket.GetDepth

                        ' The previous data handler is unhooked before being disposed, so it
                        ' cannot raise events into this controller or the new sheet.
                        If moDynamicDataHandler IsNot Nothing Then
                            RemoveHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
                            RemoveHandler moDynamicDataHandler.UnderlyingMarketDepthUpdate, AddressOf moDynamicDataHandler_UnderlyingMarketDepthUpdate
                            RemoveHandler moDynamicDataHandler.UnderlyingMarketSettlement, AddressOf moDynamicDataHandler_UnderlyingMarketSettlement

                            moDynamicDataHandler.Dispose()
                            moDynamicDataHandler = Nothing
                        End If

                        moDynamicDataHandler = New DynamicDataHandler()

                        AddHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
                        AddHandler moDynamicDataHandler.UnderlyingMarketDepthUpdate, AddressOf moDynamicDataHandler_UnderlyingMarketDepthUpdate
                        AddHandler moDynamicDataHandler.UnderlyingMarketSettlement, AddressOf moDynamicDataHandler_UnderlyingMarketSettlement


                        ' The new handler is initialised only when a trade profile was found;
                        ' otherwise it is created and subscribed with no profile.
                        If Not loProfile Is Nothing Then

                            moDynamicDataHandler.Init(loProfile, FuturesPriceCalculationScopeType.Expiry, moCalculationTimer)

                        End If

                        'set the layout
                        Select Case meLayout

                            ' The horizontal layout re-registers the drag-sort controller,
                            ' unregistering it first, and keeps grid column dragging off. The
                            ' vertical layout removes the drag-sort controller and turns column
                            ' dragging on instead.
                            Case modOptions.OptionSheetLayoutType.Horizontal

                                moGrid.UnregisterController(moDragSortGridController)
                                moGrid.RegisterController(moDragSortGridController)

                                moGrid.ColumnDragEnabled = False

                                BuildHorizontalSheet()
                            Case modOptions.OptionSheetLayoutType.Vertical

                                moGrid.UnregisterController(moDragSortGridController)

                                moGrid.ColumnDragEnabled = True

                                BuildVerticalSheet()
                        End Select

                        ' Changes are committed before DisplayRefresh(False) fills in values
                        ' without sizing the sheet to fit.
                        moGrid.CommitChanges()

                        DisplayRefresh(False)

                        Dim nMilliseconds As Decimal = oPerfTimer.StopMilliseconds

                        'trace for performance
                        Tracing.InfoTrace("OptionSheetGridController.BuildSheet(), DisplayMode: {0}, Build Time: {1}ms",
                            "?", nMilliseconds)

                        ' Marks the sheet to be fitted and centred later.
                        mbFitAndCenterSheet = True

                        bResult = True
                        mbIsBuilt = True

                        ' Timers and the data subscription start only on this success path. After
                        ' an exception they stay stopped, mbIsBuilt stays False and
                        ' BuildSheetComplete is not raised.
                        moCheckTimer.Start()
                        moCalculationTimer.Start()
                        If moDynamicDataHandler IsNot Nothing Then
                            moDynamicDataHandler.Subscribe()
                        End If

                    Catch ex As System.Exception
                        modTrace.TraceException(TraceLevel.Error, ex, "", "")
                    Finally
                        moGrid.EndUpdate()
                        ' BuildSheetComplete is raised only after EndUpdate, so handlers see the
                        ' grid out of its update block.
                        If mbIsBuilt Then
                            RaiseEvent BuildSheetComplete()
                        End If

                    End Try

                End If

            End If

            Return bResult

        End Function

        ''' <summary>
        ''' Returns the profile held by the current data handler, or Nothing before the first build
        ''' creates one.
        ''' </summary>
        Public ReadOnly Property Profile() As APIPlus.VolatilityProfileBase
            Get
                If moDynamicDataHandler IsNot Nothing Then
                    Return moDynamicDataHandler.Profile
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reacts only to changes on this sheet's own contract where the profile use is Trade. It
        ''' unsubscribes the handler, re-reads the profile for this expiry, refreshes, and
        ''' subscribes again.
        ''' </summary>
        Private Sub ContractSeriesChanged(ByVal contract As APIPlus.Contract, ByVal e As APIPlus.ContractSeriesChangedEventArgs)
            Try
                If Not mbIsDisposed Then
                    If Not moContractExpiry.Contract Is contract Then
                        Return
                    End If

                    If e.ProfileUse = ProfileUseType.Trade Then

                        moDynamicDataHandler.Unsubscribe()
                        Dim loProfile As APIPlus.VolatilityProfileBase = Nothing
                        contract.TradeSeries.TryGetProfile(moContractExpiry.ExpiryDate, loProfile)
                        ' If no profile is found, the handler is not re-initialised and keeps
                        ' whatever profile it had before.
                        If loProfile IsNot Nothing Then
                            System.Diagnostics.Trace.WriteLine($"Profile Set {loProfile.ToString}")
                            moDynamicDataHandler.Init(loProfile, FuturesPriceCalculationScopeType.Expiry, moCalculationTimer)
                        End If
                        DisplayRefresh(False)
                        moDynamicDataHandler.Subscribe()
                    End If
                End If
            Catch ex As System.Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Refreshes the display only when the updated series is the one behind the current
        ''' profile; updates to any other series of the contract are ignored.
        ''' </summary>
        Private Sub ContractSeriesUpdateHandler(ByVal contract As APIPlus.Contract, ByVal series As APIPlus.ModelSeriesBase)
            Try
                If Not mbIsDisposed Then
                    If moDynamicDataHandler IsNot Nothing Then
                        If moDynamicDataHandler.Profile IsNot Nothing Then
                            If moDynamicDataHandler.Profile.Series Is series Then
                                DisplayRefresh(False)
                            End If
                        End If
                    End If
                End If
            Catch ex As System.Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        ''' <summary>
        ''' Every settings change refreshes the sheet. Only the OptionsGlobalGeneral and SheetViews
        ''' categories also ask the refresh to size the sheet to fit.
        ''' </summary>
        Public Sub SharedSettingsHost_SettingsChanged(ByVal sender As Object, ByVal e As SharedSettingsChangedEventArgs)
            Try
                Dim bSizeToFit As Boolean = False
                Select Case e.Category

                    Case Settings.SharedSettingsChangedCategory.OptionsGlobalGeneral
                        bSizeToFit = True
                    Case Settings.SharedSettingsChangedCategory.SheetViews
                        bSizeToFit = True

                End Select

                DisplayRefresh(bSizeToFit)

            Catch ex As System.Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


#End Region

    End Class

End Namespace
