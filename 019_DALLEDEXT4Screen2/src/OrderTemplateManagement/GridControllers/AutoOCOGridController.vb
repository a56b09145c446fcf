' Two controllers drive an order-template ladder grid with Buy, Level and Sell columns. Each has
' one row per integer price level from 1000 down to -1000, plus a further row for each Buy or Sell
' leg already in the template. Init must run first: it lets the base store the grid, template and
' market, then rebuilds grid settings, columns and default rows, and scrolls to the level-0 row.
' Afterwards the grid calls the overrides to pick each cell's editor and colours and to report
' committed edits, which are written to the template with Template.Update. Both classes key their
' behaviour on the side the base's GetBuySellVol reports, mostly for level 0; the auto-OCO
' controller leaves only the side opposite to it editable, and the batch controller leaves both.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Screen2.OrderTemplateManagement.GridEditors

Namespace OrderTemplateManagement.GridControllers

	''' <summary>
	''' Lets the user set one side at level 0 and then edit only the opposite side at other levels;
	''' committing an edit clears the conflicting cells across the whole ladder.
	''' </summary>
	Public Class AutoOCOmGridController
		Inherits OrderTemplateGridControllerBase

#Region "Initialization"
		''' <summary>
		''' The clear header's callback empties the template's legs and reruns Init with the grid,
		''' template and market stored by an earlier Init, so it only works once Init has been
		''' called.
		''' </summary>
		Public Sub New()
			moHeader = New ClearHeader(Sub()
										   Template.Legs.Clear
										   Init(Grid, Template, OwnerMarket)
									   End Sub)
		End Sub

		''' <summary>
		''' One editor instance is shared by the Buy and Sell columns, and CreateColumns replaces it
		''' on every Init.
		''' </summary>
		Private WithEvents moEditor As OrderTemplateLegEditor
		Private moHeader As ClearHeader

		Public Overrides Function GridHeader() As Control
			Return moHeader
		End Function
#End Region

#Region "Method: Init"
		''' <summary>
		''' Rebuild order matters: InitGrid clears rows and columns, CreateColumns defines the three
		''' data indexes, and SetDefaultData fills levels 1000 to -1000, all before the template's
		''' legs are added.
		''' </summary>
		Friend Overrides Sub Init(grid As T4Grid.T4Grid, template As OrderSubmissionTemplateBase, ownermarket As APIPlus.Market)
			MyBase.Init(grid, template, ownermarket)
			'
			Try
				InitGrid()
				CreateColumns()
				SetDefaultData()
				' Each leg adds a row at its own level, with the leg in its side's column and a
				' new leg for the other side, so row data stays as buy leg, level, sell leg. Legs
				' whose side is neither Buy nor Sell add no row.
				For Each leg In template
					Dim pricelevel = leg.PriceLevel
					If leg.BuySell = BuySell.Buy Then
						grid.AddRow(leg, leg.PriceLevel, New OrderTemplateLeg(BuySell.Sell, pricelevel))
					ElseIf leg.BuySell = BuySell.Sell Then
						grid.AddRow(New OrderTemplateLeg(BuySell.Buy, pricelevel), leg.PriceLevel, leg)
					End If
				Next

			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			Finally
				' Runs even after a failure; FindRow searches data index 1, so this finds the
				' level-0 row and scrolls it to the top.
				Dim row = grid.FindRow(0)
				If row IsNot Nothing Then
					grid.ScrollToRow(row, ScrollToRowMethod.SetTopRow)
				End If
			End Try
			'
		End Sub

		''' <summary>
		''' Sets display and input behaviour and empties the grid; any failure is traced and
		''' swallowed so that Init continues.
		''' </summary>
		Private Sub InitGrid()
			Try
				With Grid
					Try
						.AsyncMode = AsyncMode.ReadOnly
						'
						.SelectionMode = SelectionMode.SingleFullRowSelect
						'
						.AutoSizeOnFontChange = BestFitType.All
						'
						.SetFindDataIndex(1)
						'
						.Font = New Font(.Font.FontFamily, 12)
						'
						.GroupMode = GroupMode.SingleExpandedGroup
						'
						.WrapRowFocus = True
						' Editing starts on double click, and focus moves to the row found through
						' the find index.
						.EditMode = EditMode.DoubleClick
						.FocusMode = FocusMode.FocusToFindRow
						'
						.DefaultGridStyles.Grid.AllMargins = 2
						'
						.HorizontalScrollBarBehavior = ScrollBarBehavior.None
						'
						.AllowUserSorting = False
						'
						.ClearGrouping()
						.ClearRows()
						.ClearColumns()
					Catch ex As Exception
						TraceException(TraceLevel.Error, ex, "", "")
					End Try
				End With
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		''' <summary>
		''' Each Buy and Sell cell holds an OrderTemplateLeg edited through moEditor; the Level cell
		''' holds the integer level that the styling, editing and commit handlers read from data
		''' index 1.
		''' </summary>
		Private Sub CreateColumns()
			Try
				Grid.ClearEditors()
				Grid.ClearColumns()
				'
				Dim column As GridColumn = Nothing
				' The callback receives the popup form and hands it the current market and
				' template; a null form is ignored.
				moEditor = New OrderTemplateLegEditor(Sub(popupform As OrderTemplateLegEditorPopupForm)
														  If popupform IsNot Nothing Then
															  popupform.Market = OwnerMarket
															  popupform.Template = Template
														  End If
													  End Sub)
				'
				Dim intcolwidths As Integer = (Grid.Width - 50 - 22) / 2
				'
				column = Grid.AddColumn("Buy", "Buy")
				column.DataIndex = 0
				column.Editable = True
				column.Style.TextAlignment = TextAlignment.MiddleCenter
				column.ColumnEditor = moEditor
				' The side columns split the width left after the 50-pixel Level column and a
				' further 22 pixels. The division yields a Double that is rounded into the
				' Integer: a width of 473 gives 401 / 2 = 200.5, which is stored as 200 because
				' halves round to even.
				column.Width = intcolwidths
				column.Stretch = 1.0F
				'
				column = Grid.AddColumn("Level", "Level")
				column.DataIndex = 1
				column.Style.TextAlignment = TextAlignment.MiddleRight
				column.Width = 50
				'
				column.SortDirection = SortDirection.Descending
				'
				column = Grid.AddColumn("Sell", "Sell")
				column.DataIndex = 2
				column.Editable = True
				column.Style.TextAlignment = TextAlignment.MiddleCenter
				column.ColumnEditor = moEditor
				column.Width = intcolwidths
				column.Stretch = 1.0F
				'
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		''' <summary>
		''' Builds 2001 rows, levels 1000 down to -1000, each with fresh Buy and Sell legs at that
		''' level; EndUpdate sits in Finally so the update bracket closes even if adding rows fails.
		''' </summary>
		Private Sub SetDefaultData()
			Try
				Grid.BeginUpdate()
				Grid.ClearRows()
				'
				For level = 1000 To -1000 Step -1
					Grid.AddRow(New OrderTemplateLeg(BuySell.Buy, level), level, New OrderTemplateLeg(BuySell.Sell, level))
				Next
				Grid.CommitChanges()
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			Finally
				Grid.EndUpdate()
			End Try
		End Sub
#End Region

#Region "Grid Event Handlers"
		''' <summary>
		''' Leaving e.Editor in place keeps a cell editable, and setting it to Nothing removes the
		''' editor, so the flag named enable is True for cells that become read-only.
		''' </summary>
		Public Overrides Sub OnCustomGridCellEditor(sender As Object, e As T4Grid.CustomGridCellEditorEventArgs)
			Call MyBase.OnCustomGridCellEditor(sender, e)
			If Me.IsDisposed Then Exit Sub
			Dim enable = True
			' The level-0 row always keeps its editors.
			If DirectCast(e.Row.RowData(1), Integer).Equals(0) Then
				enable = False
			Else
				' With Buy at level 0, only Sell cells on other rows keep an editor, and with Sell
				' only Buy cells do; if level 0 has neither side, all other rows lose their
				' editors.
				Dim currentvalue = GetBuySellVol(0)
				If currentvalue.BuySell = BuySell.Buy Then
					enable = If(e.Column.Name = "Sell", False, enable)
				ElseIf currentvalue.BuySell = BuySell.Sell Then
					enable = If(e.Column.Name = "Buy", False, enable)
				End If
			End If
			If enable Then
				e.Editor = Nothing
			End If
		End Sub

		''' <summary>
		''' Colours start as disabled, with the Level column in header colours, and are then
		''' overridden for the level-0 row and for the side column that is still editable.
		''' </summary>
		Public Overrides Sub OnCustomCellStyle(sender As Object, e As T4Grid.CustomCellStyleEventArgs)
			Call MyBase.OnCustomCellStyle(sender, e)
			Try
				If Me.IsDisposed Then Exit Sub
				Dim level = DirectCast(e.Row.RowData(1), Integer)
				Dim currentvalue = GetBuySellVol(0)
				Dim rowvalue = GetBuySellVol(level)
				'
				Dim foreColor = Theme.Instance.Styles.GridDisabledDisplay.FontColor
				Dim backColor = Theme.Instance.Styles.GridDisabledDisplay.BackColor
				If e.Column.Name = "Level" Then
					foreColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
					backColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor
				End If
				' The level-0 row uses the trade background and the font colour of the chosen
				' side, or the header colour when no side is set.
				If level = 0 Then
					If currentvalue.BuySell = BuySell.Buy Then
						foreColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
					ElseIf currentvalue.BuySell = BuySell.Sell Then
						foreColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
					Else
						foreColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
					End If
					backColor = Theme.Instance.Styles.TradeDisplay.BackColor
				Else
					' Only the opposite column takes its side's colours: Buy at level 0 paints
					' Sell cells in sell colours on the normal background, while Buy cells stay
					' disabled.
					If currentvalue.BuySell = BuySell.Buy Then
						If e.Column.Name = "Sell" Then
							foreColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
							backColor = Theme.Instance.Styles.GridDisplay.BackColor
						End If
					ElseIf currentvalue.BuySell = BuySell.Sell Then
						If e.Column.Name = "Buy" Then
							foreColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
							backColor = Theme.Instance.Styles.GridDisplay.BackColor
						End If
					End If
				End If
				e.Style.ForeColor = foreColor
				e.Style.BackColor = backColor
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		''' <summary>
		''' A level-0 edit uses the new leg itself as the reference side; an edit at any other level
		''' reads level 0 from the base instead.
		''' </summary>
		Public Overrides Sub OnEditValueCommitted(sender As Object, e As GridEditorEventArgs)
			Try
				If Me.IsDisposed Then Exit Sub
				Dim leg = TryCast(e.NewValue, OrderTemplateLeg)
				Dim currentvalue As BuySellVol = Nothing
				If leg IsNot Nothing Then
					If leg.PriceLevel = 0 Then
						currentvalue = New BuySellVol(leg.BuySell, leg.Volume, 0)
					Else
						currentvalue = GetBuySellVol(0)
					End If
				End If
				If currentvalue IsNot Nothing Then
					If currentvalue.BuySell = BuySell.Buy Then
						' With Buy at level 0, every other row's Buy cell is replaced by a fresh
						' Buy leg at its level, and the level-0 Sell cell by a fresh Sell leg, so
						' only one side survives in each row. The Sell branch below mirrors this.
						For Each row In Grid.Rows
							Dim level = DirectCast(row.RowData(1), Integer)
							If level <> 0 Then
								row.RowData(0) = New OrderTemplateLeg(BuySell.Buy, level)
							Else
								row.RowData(2) = New OrderTemplateLeg(BuySell.Sell, level)
							End If
						Next
					ElseIf currentvalue.BuySell = BuySell.Sell Then
						For Each row In Grid.Rows
							Dim level = DirectCast(row.RowData(1), Integer)
							If level <> 0 Then
								row.RowData(2) = New OrderTemplateLeg(BuySell.Sell, level)
							Else
								row.RowData(0) = New OrderTemplateLeg(BuySell.Buy, level)
							End If
						Next
					End If
				End If
				' The edited leg's settings are passed to the template whichever side was resolved
				' above.
				Template.Update(leg.Volume, leg.BuySell, leg.PriceLevel, leg.TimeSecondsOffset, leg.PriceType, leg.TimeType, leg.StopLimitLevel, leg.IsTrailing, leg.MaxShow)
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub
#End Region

	End Class

	''' <summary>
	''' Leaves both sides editable at every level once level 0 holds a side, and each commit
	''' resolves conflicts only within its own row.
	''' </summary>
	Public Class BatchGridController
		Inherits OrderTemplateGridControllerBase

#Region "Initialization"
		''' <summary>
		''' Uses the same clear-and-rebuild callback as the auto-OCO controller, so it also needs a
		''' prior Init.
		''' </summary>
		Public Sub New()
			moHeader = New ClearHeader(Sub()
										   Template.Legs.Clear
										   Init(Grid, Template, OwnerMarket)
									   End Sub)
		End Sub

		Private WithEvents moEditor As OrderTemplateLegEditor
		Private moHeader As ClearHeader

		Public Overrides Function GridHeader() As Control
			Return moHeader
		End Function
#End Region

#Region "Method: Init"
		''' <summary>
		''' Follows the same rebuild order as the auto-OCO Init; the leg rows are added after
		''' SetDefaultData has sorted the default rows.
		''' </summary>
		Friend Overrides Sub Init(grid As T4Grid.T4Grid, template As OrderSubmissionTemplateBase, ownermarket As APIPlus.Market)
			MyBase.Init(grid, template, ownermarket)
			'
			Try
				InitGrid()
				CreateColumns()
				SetDefaultData()
				For Each leg In template
					Dim row As GridRow
					Dim pricelevel = leg.PriceLevel
					If leg.BuySell = BuySell.Buy Then
						row = grid.AddRow(leg, leg.PriceLevel, New OrderTemplateLeg(BuySell.Sell, pricelevel))
					ElseIf leg.BuySell = BuySell.Sell Then
						row = grid.AddRow(New OrderTemplateLeg(BuySell.Buy, pricelevel), leg.PriceLevel, leg)
					End If
				Next

			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			Finally
				Dim row = grid.FindRow(0)
				If row IsNot Nothing Then
					grid.ScrollToRow(row, ScrollToRowMethod.SetTopRow)
				End If
				' Logs the grid's vertical scroll limit after the scroll so the outcome of the
				' rebuild can be traced.
				Trace.WriteLine("BatchGridController::Init VerticalScrollLimit=" & grid.VerticalScrollLimit)
			End Try
			'
		End Sub

		Private Sub InitGrid()
			Try
				With Grid
					' The settings changes here are bracketed by BeginUpdate and the EndUpdate in
					' the outer Finally.
					.BeginUpdate()
					Try
						.AsyncMode = AsyncMode.ReadOnly
						'
						.SelectionMode = SelectionMode.SingleFullRowSelect
						'
						.AutoSizeOnFontChange = BestFitType.All
						'
						.SetFindDataIndex(1)
						'
						.Font = New Font(.Font.FontFamily, 12)
						'
						.GroupMode = GroupMode.SingleExpandedGroup
						'
						.WrapRowFocus = True
						.EditMode = EditMode.DoubleClick
						.FocusMode = FocusMode.FocusToFindRow
						'
						.DefaultGridStyles.Grid.AllMargins = 2
						'
						.HorizontalScrollBarBehavior = ScrollBarBehavior.None
						'
						.AllowUserSorting = False
						'
						.ClearGrouping()
						.ClearRows()
						.ClearColumns()
					Catch ex As Exception
						TraceException(TraceLevel.Error, ex, "", "")
					End Try
				End With
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			Finally
				Grid.EndUpdate()
			End Try
		End Sub

		Private Sub CreateColumns()
			Try
				Grid.ClearEditors()
				Grid.ClearColumns()
				'
				Dim column As GridColumn = Nothing
				moEditor = New OrderTemplateLegEditor(Sub(popupform As OrderTemplateLegEditorPopupForm)
														  If popupform IsNot Nothing Then
															  popupform.Market = OwnerMarket
															  popupform.Template = Template
														  End If
													  End Sub)
				'
				Dim intcolwidths As Integer = (Grid.Width - 50 - 22) / 2
				'
				column = Grid.AddColumn("Buy", "Buy")
				column.DataIndex = 0
				column.Editable = True
				column.Style.TextAlignment = TextAlignment.MiddleCenter
				column.ColumnEditor = moEditor
				' The side width comes from the same formula as in the auto-OCO controller: the
				' width left after the 50-pixel Level column and 22 more pixels, halved and
				' rounded to an Integer.
				column.Width = intcolwidths
				column.Stretch = 1.0F
				'
				column = Grid.AddColumn("Level", "Level")
				column.DataIndex = 1
				column.Style.TextAlignment = TextAlignment.MiddleRight
				column.Width = 50
				'
				column = Grid.AddColumn("Sell", "Sell")
				column.DataIndex = 2
				column.Editable = True
				column.Style.TextAlignment = TextAlignment.MiddleCenter
				column.ColumnEditor = moEditor
				column.Width = intcolwidths
				column.Stretch = 1.0F
				'
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		Private Sub SetDefaultData()
			Try
				Grid.BeginUpdate()
				Grid.ClearRows()
				'
				For level = 1000 To -1000 Step -1
					Grid.AddRow(New OrderTemplateLeg(BuySell.Buy, level), level, New OrderTemplateLeg(BuySell.Sell, level))
				Next
				Grid.CommitChanges()
				' An explicit descending sort on Level puts level 1000 first among the default
				' rows.
				Grid.SortColumn(Grid.Columns("Level"), SortDirection.Descending, False)
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			Finally
				Grid.EndUpdate()
			End Try
		End Sub
#End Region

#Region "Grid Event Handlers"
		''' <summary>
		''' As in the auto-OCO controller, clearing e.Editor makes a cell read-only; level 0 keeps
		''' its editors.
		''' </summary>
		Public Overrides Sub OnCustomGridCellEditor(sender As Object, e As T4Grid.CustomGridCellEditorEventArgs)
			Call MyBase.OnCustomGridCellEditor(sender, e)
			If Me.IsDisposed Then Exit Sub
			Dim enable = True
			If DirectCast(e.Row.RowData(1), Integer).Equals(0) Then
				enable = False
			Else
				Dim currentvalue = GetBuySellVol(0)
				' Other rows keep both their Buy and Sell editors only when level 0 holds a side.
				If currentvalue.BuySell <> BuySell.None Then
					enable = False
				End If
			End If
			If enable Then
				e.Editor = Nothing
			End If
		End Sub

		Public Overrides Sub OnCustomCellStyle(sender As Object, e As T4Grid.CustomCellStyleEventArgs)
			Call MyBase.OnCustomCellStyle(sender, e)
			Try
				If Me.IsDisposed Then Exit Sub
				Dim level = DirectCast(e.Row.RowData(1), Integer)
				Dim currentvalue = GetBuySellVol(0)
				Dim rowvalue = GetBuySellVol(level)
				'
				Dim foreColor = Theme.Instance.Styles.GridDisabledDisplay.FontColor
				Dim backColor = Theme.Instance.Styles.GridDisabledDisplay.BackColor
				If e.Column.Name = "Level" Then
					foreColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
					backColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor
				End If
				If level = 0 Then
					If currentvalue.BuySell = BuySell.Buy Then
						foreColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
					ElseIf currentvalue.BuySell = BuySell.Sell Then
						foreColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
					Else
						foreColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
					End If
					backColor = Theme.Instance.Styles.TradeDisplay.BackColor
				Else
					' Once level 0 holds a side, both side columns on every other row take their
					' side's colours on the normal background.
					If currentvalue.BuySell <> BuySell.None Then
						If e.Column.Name = "Buy" Then
							foreColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
							backColor = Theme.Instance.Styles.GridDisplay.BackColor
						ElseIf e.Column.Name = "Sell" Then
							foreColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
							backColor = Theme.Instance.Styles.GridDisplay.BackColor
						End If
					End If
				End If
				'
				e.Style.ForeColor = foreColor
				e.Style.BackColor = backColor
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		Public Overrides Sub OnEditValueCommitted(sender As Object, e As GridEditorEventArgs)
			Try
				If Me.IsDisposed Then Exit Sub
				Dim level = DirectCast(e.Row.RowData(1), Integer)
				' The reference here is the edited row's own level, not level 0; when it reports
				' no side, nothing is written to the template.
				Dim currentvalue = GetBuySellVol(level)
				If currentvalue.BuySell <> BuySell.None Then
					Dim leg = TryCast(e.NewValue, OrderTemplateLeg)
					' Committing a Buy where the row reports Sell replaces the Sell cell with a
					' fresh leg, and the reverse for Sell, so the row keeps only the edited side.
					If e.Column.Name = "Buy" AndAlso currentvalue.BuySell = BuySell.Sell Then
						e.Row.RowData(2) = New OrderTemplateLeg(BuySell.Sell, level)
					ElseIf e.Column.Name = "Sell" AndAlso currentvalue.BuySell = BuySell.Buy Then
						e.Row.RowData(0) = New OrderTemplateLeg(BuySell.Buy, level)
					End If
					Template.Update(leg.Volume, leg.BuySell, leg.PriceLevel, leg.TimeSecondsOffset, leg.PriceType, leg.TimeType, leg.StopLimitLevel, leg.IsTrailing, leg.MaxShow)
				End If
				' Refresh runs on every commit so the cells are redrawn with their new values.
				Grid.Refresh()
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub
#End Region

	End Class

End Namespace
