' Shows a read-only grid of economic indicators from the host's NewsData, one row per indicator,
' grouped under its update date and ordered by a composite sort key. LoadSettings restores
' configuration, expand state and the category and country filters, subscribes to NewsData, then
' calls SetView, which clears the grid, applies the layout and reloads the whole calendar.
' Calendar updates reach moNewsData_NewsIndicator, which moves to the grid's thread and replaces
' either every row or just one report's rows before UpdateIndicators adds new rows and starts a
' short highlight timer. Rows are hidden through the grid's CustomFilterRow event, which asks
' IsRowFiltered about the high-impact setting and the two filter sets; changing a filter calls
' SetRowFilter(Nothing). Cell events format values with each indicator's divisor, decimals and
' flags, color them by sign, and draw a link icon that opens http or https links on click.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Messages
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.News.Config
Imports Newtonsoft.Json

Namespace News
''' <summary>
''' An empty category set or an empty country table means that filter is off; both are persisted as
''' comma-separated attributes and edited through one shared frmSelectItems picker.
''' </summary>
Public Class IndicatorCalendarGrid
    Inherits ctlCoreBase
    Implements ISettings

#Region "Constructor"
    ''' <summary>
    ''' InitializeComponent must run before the init calls because each of them touches designer
    ''' controls. One Try covers all four calls, so an exception escaping one of them skips the rest
    ''' and is only traced.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SuspendLayout()
        Try
            InitializeScreenText()
            InitGrid()
            InitTools()
            CreateColumns()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        ResumeLayout(False)
    End Sub
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' A row counts as highlighted while its HighlightTime plus this many seconds is still later
    ''' than now (see pgNews_CustomRowStyle).
    ''' </summary>
    Private Const HIGHLIGHTSECONDS As Integer = 1
    ''' <summary>
    ''' The same name is used by AddColumn, by pgNews(LAYOUT_NAME) in CreateColumns and by
    ''' SetGridLayout in SetView, so all three must agree.
    ''' </summary>
    Private Const LAYOUT_NAME As String = "Indicators"

    ''' <summary>
    ''' Set in LoadSettings. Until then it is Nothing, and SetView and the filter pickers cannot
    ''' read IndicatorCalendar. The WithEvents assignment is what wires NewsIndicatorCalendarUpdated
    ''' to moNewsData_NewsIndicator.
    ''' </summary>
    Private WithEvents moNewsData As DALLEDEX.APIPlus.NewsData
    ''' <summary>
    ''' These group fonts and heights are filled by UpdateGroupFont. Only the summed height is
    ''' pushed to the grid, as GroupRowHeight.
    ''' </summary>
    Private moGroupTitleFont As Font
    Private moGroupSubHeaderFont As Font
    Private msngGroupTitleHeight As Single
    Private msngGroupSubHeaderHeight As Single
    ''' <summary>
    ''' One picker instance serves both filters. Its Tag holds a DropdownFilterType, which tells
    ''' mfrmSelectItems_CheckedItemsChanged which set to rebuild.
    ''' </summary>
    Private WithEvents mfrmSelectItems As frmSelectItems
    Private mhashCategories As New HashSet(Of NewsIndicatorCategory)
    ''' <summary>
    ''' Each country name is stored as both key and value. Keys are compared with the trimmed
    ''' Country cell of each row.
    ''' </summary>
    Private mhashCountries As New Hashtable
    ''' <summary>
    ''' Decides whether group rows added later start expanded or collapsed (pgNews_EndAddRow). It is
    ''' saved as the "IT" attribute only when False.
    ''' </summary>
    Private mblnIndicatorExpand As Boolean = True
    Private moDisplayConfig As New DisplayConfig(Me, False)
    Private moColumnConfig As New IndicatorColumnConfig
    Private moNewsConfig As New NewsConfig
    ''' <summary>
    ''' The highlight timer stops itself once the clock passes this moment. UpdateIndicators pushes
    ''' it two seconds ahead after every batch.
    ''' </summary>
    Private mdtTimerExpired As Date = Nothing
#End Region

#Region "Enums"
    Public Enum ToggleState
        Collapsed
        Expanded
        GroupCollapsed
        GroupExpanded
    End Enum

    ''' <summary>
    ''' Each member is both a column data index and a position in the object array built in
    ''' UpdateIndicators, so the enum order and that array's order must stay identical
    ''' (HighlightTime is element 16).
    ''' </summary>
    Public Enum IColDataIndex
        IndicatorID
        Indicator
        SortKey
        UpdateDate
        UpdateTime
        Country
        Name
        Unit
        CurrentValue
        PreviousValue
        Net
        ConsensusValue
        ProjectedValue
        ProirYearValue
        Links
        IndicatorDetails

        ''' <summary>
        ''' No column shows this value. It holds the time the row was added and is read only by
        ''' pgNews_CustomRowStyle.
        ''' </summary>
        HighlightTime
    End Enum

#End Region

#Region "Classes"
    Private Class DropdownFilterItem(Of T)
        Public ReadOnly Property Value As T
        Public ReadOnly Property Description As String

        Public Sub New(penValue As T, psDescription As String)
            Me.Value = penValue
            Me.Description = psDescription
        End Sub

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    ''' <summary>
    ''' Filled from the indicator's DetailsJSON. The URL properties map to lower-case JSON keys,
    ''' while the rectangles are runtime-only and are ignored by the serializer.
    ''' </summary>
    Private Class IndicatorDetails
        <JsonProperty(PropertyName:="url_pdf")>
        Public Property URL_PDF As String = ""
        <JsonProperty(PropertyName:="url_text")>
        Public Property URL_Text As String = ""
        <JsonProperty(PropertyName:="url_html")>
        Public Property URL_Html As String = ""
        <JsonIgnore>
        Public Property LinkRect As RectangleF = RectangleF.Empty
        <JsonIgnore>
        Public Property AlertLinkRect As RectangleF = RectangleF.Empty

        ''' <summary>
        ''' Picks the first non-empty URL in the order PDF, text, HTML. For example, with only
        ''' URL_Html set it returns that URL; with none set it returns "", which suppresses the icon
        ''' and the click.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property PreferredLink As String
            Get
                If Not String.IsNullOrEmpty(URL_PDF) Then
                    Return URL_PDF
                End If

                If Not String.IsNullOrEmpty(URL_Text) Then
                    Return URL_Text
                End If

                If Not String.IsNullOrEmpty(URL_Html) Then
                    Return URL_Html
                End If

                Return ""
            End Get
        End Property

    End Class
#End Region

#Region "Properties"
    Private Shared ReadOnly Property ThisWeek As T4Chart.DateRange
        Get
            Dim dtNow As Date = HighResolutionDateTime.Now
            Dim dtStartdate As Date = dtNow.Date.AddDays(0 - dtNow.DayOfWeek)
            Dim dtEndDate As Date = dtStartdate.AddDays(7).AddMilliseconds(-1)
            Return New T4Chart.DateRange(dtStartdate, dtEndDate)
        End Get
    End Property
#End Region

#Region "Inherited"
    ''' <summary>
    ''' The order matters. Configuration and filter sets are restored first, so InitTools can tint
    ''' the filter buttons and SetView's reload already sees the filters. Subscribing before SetView
    ''' ensures moNewsData is set when the calendar is read.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        Try
            pgNews.LoadSettings(poNode)
            ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)
            ConfigUtil.RestoreConfigSettings(moNewsConfig, poNode, False, ConfigContext.Default)

            ' Only the exact text "False" collapses groups. A missing or any other value keeps the
            ' default of expanded.
            Dim lsTmp As String = GetAttribute(poNode, "IT", "")
            If lsTmp = "False" Then
                mblnIndicatorExpand = False
            End If

            'Categories
            Dim lsCats As String = GetAttribute(poNode, "Categories", "")
            ' Names that do not parse as a NewsIndicatorCategory are skipped silently, and the
            ' HashSet drops repeats. For example, "A,A,Unknown" adds at most one value.
            If Trim(lsCats) <> "" Then
                Dim lsItems() As String = Split(lsCats, ",")
                For idx As Integer = 0 To lsItems.Length - 1
                    Dim penCat As NewsIndicatorCategory = Nothing
                    If [Enum].TryParse(Of NewsIndicatorCategory)(lsItems(idx), penCat) Then
                        mhashCategories.Add(penCat)
                    End If
                Next

            End If

            'Countries
            Dim lsCountries As String = GetAttribute(poNode, "Countries", "")
            If Trim(lsCountries) <> "" Then
                Dim lsItems() As String = Split(lsCountries, ",")
                For idx As Integer = 0 To lsItems.Length - 1
                    mhashCountries.Add(lsItems(idx), lsItems(idx))
                Next
            End If

            ' Called again here because the filter sets were empty when the constructor first
            ' tinted the buttons.
            InitTools()

            moNewsData = GlobalCore.Host.NewsData
            moNewsData.Subscribe2()

            SetView()


            ' Applies the current display fonts and widths as though display settings had just
            ' changed.
            OnCoreSettingsChanged(DefaultSettings.SettingType.Display)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors LoadSettings attribute by attribute. Expand state and filters are written only when
    ''' they differ from the defaults, and a missing attribute loads back as the default.
    ''' </summary>
    Public Sub SaveSettings(poNode As Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Try
            pgNews.SaveSettings(poNode, False)
            ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, ConfigContext.Default, True)
            ConfigUtil.SaveConfigSettings(moNewsConfig, poNode, False, False, ConfigContext.Default, True)

            If Not mblnIndicatorExpand Then
                SaveAttribute(poNode, "IT", "False")
            End If

            'Categories
            If mhashCategories.Count > 0 Then
                ' Formatting an enum with "{0}" writes its member name, which is the form the
                ' Enum.TryParse in LoadSettings reads back.
                Dim lsCats() As String = mhashCategories.Select(Function(selCat As NewsIndicatorCategory) String.Format("{0}", selCat)).ToArray()
                SaveAttribute(poNode, "Categories", Join(lsCats, ","))
            End If

            'Countries
            If mhashCountries.Count > 0 Then
                ' The array is sized to the entry count, and the values are copied into it. Values
                ' equal keys, so the saved list is the set of country names.
                Dim lsCountries(mhashCountries.Count - 1) As String
                mhashCountries.Values.CopyTo(lsCountries, 0)
                SaveAttribute(poNode, "Countries", Join(lsCountries, ","))
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' SettingType is a flag set, so the And test reacts whenever the Display bit is present, even
    ''' alongside other bits.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DefaultSettings.SettingType)
        If ((SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display) Then
            Dim poFont As New System.Drawing.Font(ddTabs.Font.FontFamily, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
            ddTabs.Font = poFont
            bbCountryFilter.Font = poFont

            ' Both filter buttons get the width of the word "Categories" in the tab font plus 20,
            ' so they match. The tools panel then ends 10 pixels past the category button.
            Dim poGrax As Graphics = CreateGraphics()
            Dim poTextSize As SizeF = poGrax.MeasureString("Categories", poFont)
            poGrax.Dispose()

            bbCountryFilter.Width = poTextSize.Width + 20
            bbCategoryFilter.Width = poTextSize.Width + 20
            pnlTools.Width = bbCategoryFilter.Left + bbCategoryFilter.Width + 10

            pgNews.DefaultGridStyles.SelectedRow.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor

            ThemeController.ApplyThemeToTip(ttTips)

        End If
    End Sub
#End Region

#Region "Events Handlers"
    ''' <summary>
    ''' For example, 1234 visible rows shows as "1,234", and zero shows as "0" because of the
    ''' trailing "0" in the pattern.
    ''' </summary>
    Private Sub pgNews_RowCountChanged(ByVal sender As System.Object, ByVal e As DALLEDEX.T4Grid.RowCountChangedEventArgs) Handles pgNews.RowCountChanged
        lblCount.Text = Format(pgNews.Rows.VisibleRows.Count, "#,###,##0")
    End Sub

    ''' <summary>
    ''' The grid raises this for every row it filters; setting Filtered to True hides the row.
    ''' </summary>
    Private Sub pgnews_CustomFilterRow(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomFilterEventArgs) Handles pgNews.CustomFilterRow
        Dim filtered As Boolean = IsRowFiltered(e.Row)
        e.Filtered = filtered
    End Sub

    ''' <summary>
    ''' Current, net, prior-year and projected values are colored by sign, while consensus is not.
    ''' The previous column stores a (value, revised) tuple, so it is unpacked separately.
    ''' </summary>
    Private Sub pgNews_CustomCellStyle(sender As Object, e As CustomCellStyleEventArgs) Handles pgNews.CustomCellStyle

        If e.Column.DataIndex = IColDataIndex.CurrentValue OrElse e.Column.DataIndex = IColDataIndex.Net OrElse e.Column.DataIndex = IColDataIndex.ProirYearValue OrElse e.Column.DataIndex = IColDataIndex.ProjectedValue Then
            Dim poValue As Decimal? = e.Row.RowData(e.Column.DataIndex)
            If poValue IsNot Nothing AndAlso poValue.HasValue Then
                e.Style.ForeColor = GetPNZColor(poValue.Value)
            End If
        ElseIf e.Column.DataIndex = IColDataIndex.PreviousValue Then
            Dim fV As (value As Decimal?, revised As Boolean) = e.Row.RowData(e.Column.DataIndex)
            If fV.value IsNot Nothing AndAlso fV.value.HasValue Then
                e.Style.ForeColor = GetPNZColor(fV.value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The icon is drawn only when the details carry a link; otherwise Handled stays False and the
    ''' grid draws the cell itself. The icon is a square the size of the shorter cell side,
    ''' centered. For a 110 by 20 content rectangle at (0,0), the center is (55,10) and the icon is
    ''' (45,0,20,20).
    ''' </summary>
    Private Sub pgNews_CustomDrawGridCell(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomDrawGridCellEventArgs) Handles pgNews.CustomDrawGridCell
        If e.Column.DataIndex = IColDataIndex.Links Then
            Dim podetails As IndicatorDetails = e.Row.RowData(IColDataIndex.IndicatorDetails)
            If Not String.IsNullOrEmpty(podetails.PreferredLink) Then
                Dim poImage As System.Drawing.Image = Resources.GetMonocromeImage(PngResource.Add_16x16, Theme.Instance.Styles.GridDisplay.FontColor, False)

                e.DrawCellBackground()

                Dim rectSize As Integer
                Dim rectIconCenter As New System.Drawing.Point(e.ContentRect.X + e.ContentRect.Width / 2, e.ContentRect.Y + e.ContentRect.Height / 2)
                rectSize = CInt(Math.Min(e.ContentRect.Width, e.ContentRect.Height))
                Dim halfRectSize As Integer = CInt(rectSize / 2)
                Dim rectIcon As New System.Drawing.Rectangle(rectIconCenter.X - halfRectSize, rectIconCenter.Y - halfRectSize, rectSize, rectSize)

                e.Graphics.DrawImage(poImage, rectIcon)

                ' Kept so MouseMove and MouseAction can hit-test the icon in the same grid
                ' coordinates as the last paint.
                podetails.LinkRect = rectIcon
                e.DrawCellBorder()
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The hand cursor appears only while the pointer is inside the icon rectangle of a Links cell;
    ''' everywhere else the default cursor is restored.
    ''' </summary>
    Private Sub pgNews_MouseMove(sender As Object, e As MouseEventArgs) Handles pgNews.MouseMove
        Dim pogridHitInfo As HitInfo = pgNews.ComputeHitInfo(e.Location)
        If pogridHitInfo.Row IsNot Nothing AndAlso pogridHitInfo.Column IsNot Nothing AndAlso pogridHitInfo.Column.DataIndex = IColDataIndex.Links Then
            Dim podetails As IndicatorDetails = pogridHitInfo.Row.RowData(IColDataIndex.IndicatorDetails)
            If podetails.LinkRect.Contains(e.Location) Then
                Cursor.Current = Cursors.Hand
                pgNews.ActiveCursor = Cursors.Hand
            Else
                Cursor.Current = Cursors.Default
                pgNews.ActiveCursor = Nothing
            End If
        Else
            Cursor.Current = Cursors.Default
            pgNews.ActiveCursor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Acts only on mouse-up inside the icon rectangle. The link must parse as an absolute URI with
    ''' an http or https scheme, so relative links or any other scheme are ignored.
    ''' </summary>
    Private Sub pgNews_MouseAction(poRow As GridRow, poCol As GridColumn, pblnMouseUp As Boolean, pMouseButton As MouseButtons, poHitInfo As HitInfo) Handles pgNews.MouseAction
        If pblnMouseUp AndAlso poHitInfo.Row IsNot Nothing AndAlso poHitInfo.Column IsNot Nothing AndAlso poHitInfo.Column.DataIndex = IColDataIndex.Links Then
            Try
                Dim podetails As IndicatorDetails = poHitInfo.Row.RowData(IColDataIndex.IndicatorDetails)
                If podetails IsNot Nothing AndAlso podetails.LinkRect.Contains(poHitInfo.Point) Then
                    If Not String.IsNullOrEmpty(podetails.PreferredLink) Then
                        Dim poUri As Uri = Nothing
                        If Uri.TryCreate(podetails.PreferredLink, UriKind.Absolute, poUri) AndAlso (poUri.Scheme = Uri.UriSchemeHttp OrElse poUri.Scheme = Uri.UriSchemeHttps) Then
                            Tracing.InfoTrace("NewsGrid.pgNews_MouseAction(), Opening: {0}", podetails.PreferredLink)
                            Process.Start(podetails.PreferredLink)
                        End If
                    End If
                End If
            Catch ex As Exception
                Tracing.ErrorTrace("NewsGrid.pgNews_MouseAction(), Error: {0}", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Value columns use the indicator's divisor, decimals and format flags through
    ''' FormatIndicatorValue. The previous value gets " r" when it came from Revised. For example,
    ''' with no DisplayDecimals set, a revised 1.5 shows "1.50 r".
    ''' </summary>
    Private Sub pgNews_CustomFormatCellDisplayText(sender As Object, e As CustomFormatTextEventArgs) Handles pgNews.CustomFormatCellDisplayText
        If e.Column.DataIndex = IColDataIndex.CurrentValue OrElse e.Column.DataIndex = IColDataIndex.ConsensusValue OrElse e.Column.DataIndex = IColDataIndex.ProirYearValue OrElse e.Column.DataIndex = IColDataIndex.ProjectedValue Then
            Dim poIndicator As MsgNewsIndicatorList.Indicator = e.Row.RowData(IColDataIndex.Indicator)
            e.FormattedValue = FormatIndicatorValue(e.Value, poIndicator)
        ElseIf e.Column.DataIndex = IColDataIndex.PreviousValue Then
            Dim poIndicator As MsgNewsIndicatorList.Indicator = e.Row.RowData(IColDataIndex.Indicator)
            Dim fInfo As (value As Decimal?, revised As Boolean) = e.Value

            e.FormattedValue = FormatIndicatorValue(fInfo.value, poIndicator)
            If Not String.IsNullOrEmpty(e.FormattedValue) AndAlso fInfo.revised Then
                e.FormattedValue &= " r"
            End If
        ElseIf e.Column.DataIndex = IColDataIndex.Net Then
            ' Net is divided by the indicator's Divisor, then formatted with its DisplayDecimals,
            ' and positive values get "+". For example, net 2500 with divisor 1000 and one decimal
            ' shows "+2.5". A DisplayDecimals with no value renders as an empty precision, so "N"
            ' falls back to the culture's default digits.
            Dim poNet As Decimal? = e.Value
            Dim poIndicator As MsgNewsIndicatorList.Indicator = e.Row.RowData(IColDataIndex.Indicator)
            If poNet IsNot Nothing AndAlso poNet.HasValue AndAlso poIndicator.Divisor IsNot Nothing AndAlso poIndicator.Divisor.HasValue Then
                poNet = poNet.Value / CDec(poIndicator.Divisor.Value)
            End If

            If poNet IsNot Nothing AndAlso poNet.HasValue Then
                If poNet.Value > 0 Then
                    e.FormattedValue = String.Format("+{0:N" & poIndicator.DisplayDecimals.ToString & "}", poNet.Value)
                ElseIf poNet.Value < 0 Then
                    e.FormattedValue = String.Format("{0:N" & poIndicator.DisplayDecimals.ToString & "}", poNet.Value)
                Else
                    e.FormattedValue = String.Format("{0:N" & poIndicator.DisplayDecimals.ToString & "}", poNet.Value)
                End If
            Else
                e.FormattedValue = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' For example, a row added at 10:00:00.2 is painted with the highlight color until 10:00:01.2.
    ''' The repaints that clear it come from tmrHighlight_Tick. Any exception leaves the style
    ''' untouched.
    ''' </summary>
    Private Sub pgNews_CustomRowStyle(sender As Object, e As CustomRowStyleEventArgs) Handles pgNews.CustomRowStyle
        Try
            Dim blnHighlight As Boolean = False
            If CDate(e.Row(IColDataIndex.HighlightTime)).AddSeconds(HIGHLIGHTSECONDS).CompareTo(HighResolutionDateTime.Now) > 0 Then
                blnHighlight = True
            End If

            If blnHighlight Then
                e.Style.BackColor = Theme.Instance.Styles.GridRowHighlightDisplay.BackColor
            Else
                e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Group row heights depend on the grid font, so they are measured again before the repaint.
    ''' </summary>
    Private Sub pgNews_FontChanged(sender As Object, e As EventArgs) Handles pgNews.FontChanged
        UpdateGroupFont()
        pgNews.Refresh()
    End Sub

    ''' <summary>
    ''' Fires for each row added. The group at level 0, which is the date grouping set up in
    ''' CreateColumns, follows the stored expand preference.
    ''' </summary>
    Private Sub pgNews_EndAddRow(sender As Object, e As DALLEDEX.T4Grid.AsyncCompletionEventArgs) Handles pgNews.EndAddRow
        Try
            If mblnIndicatorExpand Then
                pgNews.ExpandGroup(e.Row, 0)
            Else
                pgNews.CollapseGroup(e.Row, 0)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' An empty report ID means a full calendar, so every row is replaced. Otherwise, only rows
    ''' whose indicator has that ReportID are removed before the new indicators are added.
    ''' </summary>
    Private Sub moNewsData_NewsIndicator(psReportID As String, poIndicators As IEnumerable(Of MsgNewsIndicatorList.Indicator)) Handles moNewsData.NewsIndicatorCalendarUpdated
        ' The update arrives on the host's receive thread; the grid is changed on its own thread.
        If pgNews.InvokeRequired Then
            ' Re-enters this same handler on the grid's thread with the original arguments, then
            ' returns so the work is not done twice.
            GUIInvoke(pgNews, New Action(Of String, IEnumerable(Of MsgNewsIndicatorList.Indicator))(AddressOf moNewsData_NewsIndicator), New Object() {psReportID, poIndicators}, False)
            Exit Sub
        End If
        If String.IsNullOrEmpty(psReportID) Then
            pgNews.ClearRows()
            UpdateIndicators(poIndicators)
        Else
            ' Rows are collected first and removed afterwards, so the Rows collection is not
            ' changed while it is being enumerated.
            Dim hashRecordsToDelete As New List(Of GridRow)
            For Each poRow As GridRow In pgNews.Rows
                Dim poIndicator As MsgNewsIndicatorList.Indicator = poRow.RowData(IColDataIndex.Indicator)
                If poIndicator.ReportID = psReportID Then
                    hashRecordsToDelete.Add(poRow)
                End If
            Next
            For Each poRow As GridRow In hashRecordsToDelete
                pgNews.RemoveRow(poRow, False)
            Next
            UpdateIndicators(poIndicators)
        End If
    End Sub

    ''' <summary>
    ''' UpdateIndicators sets the expiry two seconds after a batch, while the highlight lasts one
    ''' second. The timer therefore keeps repainting past the highlight's end. Refresh still runs on
    ''' the tick that stops it, so the last highlighted rows return to the normal color.
    ''' </summary>
    Private Sub tmrHighlight_Tick(sender As Object, e As EventArgs) Handles tmrHighlight.Tick
        Try
            If HighResolutionDateTime.Now > mdtTimerExpired Then
                tmrHighlight.Stop()
            End If

            pgNews.Refresh()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Works only when the control is hosted in a frmCore. The callback rebuilds the view after a
    ''' shared-layout change. After an IndicatorDisplay change it re-filters, because IsRowFiltered
    ''' reads moNewsConfig.IndicatorDisplay.
    ''' </summary>
    Private Sub bbProperties_Click(sender As Object, e As EventArgs) Handles bbProperties.Click
        Dim frm As frmCore = TryCast(ParentForm, frmCore)
        If frm IsNot Nothing Then
            frm.DisplayProperties(Sub(args As PostConfigArgs)
                                      If args.Parameter.ParamId = "SharedLayout" Then
                                          SetView()
                                      ElseIf args.Parameter.ParamId = "IndicatorDisplay" Then
                                          pgNews.SetRowFilter(Nothing)
                                      End If
                                  End Sub, PointToScreen(bbProperties.Location), bbProperties.Size, pgNews,
                         moDisplayConfig, moNewsConfig, moColumnConfig)
        End If
    End Sub

    Private Sub bbPrint_Click(sender As Object, e As EventArgs) Handles bbPrint.Click
        ' The print dialog opens just below the print button, in screen coordinates.
        pgNews.PrintDialog(ParentForm, PointToScreen(New Point(bbPrint.Location.X, bbPrint.Location.Y + bbPrint.Height)))
    End Sub

    Private Sub ddTabs_CheckedChanged(sender As Object, poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
        TabChanged(poDropDownItem)
    End Sub

    ''' <summary>
    ''' The header panel's height tracks the tab strip's height, for example after a font change
    ''' resizes the tabs.
    ''' </summary>
    Private Sub ddTabs_SizeChanged(sender As Object, e As EventArgs) Handles ddTabs.SizeChanged
        If pnlHeader.Height <> ddTabs.Height Then
            pnlHeader.Height = ddTabs.Height
        End If
    End Sub

    ''' <summary>
    ''' The stored flag mirrors optExpand's checked state rather than being set directly. That flag
    ''' decides how groups added later (pgNews_EndAddRow) and after SetView start out.
    ''' </summary>
    Private Sub optCollapse_Click(sender As Object, e As EventArgs) Handles optCollapse.Click
        mblnIndicatorExpand = optExpand.Checked
        pgNews.CollapseAllGroups()
    End Sub

    Private Sub optExpand_Click(sender As Object, e As EventArgs) Handles optExpand.Click
        mblnIndicatorExpand = optExpand.Checked
        pgNews.ExpandAllGroups()
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Each text is looked up as a resource string keyed by this control's type and the English
    ''' text shown.
    ''' </summary>
    Protected Sub InitializeScreenText()
        Me.bbCategoryFilter.Text = ResourceManager.GetResourceString(Me.GetType(), "Categories")
        Me.lblTimes.Text = ResourceManager.GetResourceString(Me.GetType(), "All times in CT", ResourceStringFormatType.Parentheses)
        Me.ttTips.SetToolTip(Me.lblCount, ResourceManager.GetResourceString(Me.GetType(), "Number of items displayed in this view"))
        Me.ttTips.SetToolTip(Me.bbPrint, ResourceManager.GetResourceString(Me.GetType(), "Print"))
        Me.ttTips.SetToolTip(Me.bbProperties, ResourceManager.GetResourceString(Me.GetType(), "Properties"))

    End Sub

    ''' <summary>
    ''' The grid is read-only, with no selection, focus or user sorting; row order comes only from
    ''' the SortKey column set in CreateColumns. Custom group mode lets
    ''' pgNews_CustomFormatGroupRowText supply the group captions.
    ''' </summary>
    Private Sub InitGrid()
        Try
            With Me.pgNews
                .AsyncMode = AsyncMode.NoAsync
                .SelectionMode = SelectionMode.NoSelection
                .EditMode = EditMode.ReadOnly
                .FocusMode = FocusMode.None
                .AllowUserSorting = False
                .AutoSizeOnFontChange = BestFitType.All
                .AutoSizeRowHeights = True

                .GroupMode = GroupMode.Custom
                .GroupCollapseMode = GroupCollapseMode.Default

                ' Xor flips the BackColor bit of the selected-row style flags, so running this
                ' line a second time would flip it back.
                .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor StyleFlags.BackColor
                .DefaultGridStyles.Grid.AllMargins = 2
                .DefaultGridStyles.Grid.MarginLeft = 4
                .DefaultGridStyles.Grid.MarginRight = 4
                .BestFitMaxRows = 10
                Me.pgNews.SetFindDataIndex(0)
                .UpdateStyle()

            End With

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Public and called from both the constructor and LoadSettings. The tint rule here must match
    ''' the one in mfrmSelectItems_CheckedItemsChanged, so a button is tinted exactly when its
    ''' filter set is non-empty.
    ''' </summary>
    Public Sub InitTools()
        Try
            Me.bbProperties.ImageResource = PngResource.Open_Document_16x16
            Me.bbPrint.ImageResource = PngResource.Print_16x16
            Me.optExpand.ImageResource = PngResource.Insert_Table_Row_Below_16x16
            Me.optCollapse.ImageResource = PngResource.Insert_Table_Row_Above_16x16

            If mhashCategories.Count > 0 Then
                Me.bbCategoryFilter.BackColor = Color.FromArgb(221, 221, 248)
            Else
                Me.bbCategoryFilter.BackColor = SystemColors.Control
            End If

            If mhashCountries.Count > 0 Then
                Me.bbCountryFilter.BackColor = Color.FromArgb(221, 221, 248)
            Else
                Me.bbCountryFilter.BackColor = SystemColors.Control
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Column names come from IColDataIndex member names, and their data indexes must match the row
    ''' array built in UpdateIndicators. Any exception aborts the remaining columns and is traced.
    ''' </summary>
    Private Sub CreateColumns()
        Try
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.IndicatorID.ToString(), 0, ResourceManager.GetResourceString(Me.GetType(), "Indicator ID"), False, TextAlignment.MiddleCenter, FormatType.String, "", 80, True, False, "", Nothing, "")
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.Indicator.ToString(), 1, ResourceManager.GetResourceString(Me.GetType(), "Indicator"), False, TextAlignment.MiddleCenter, FormatType.String, "", 80, True, False, "", Nothing, "")
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.SortKey.ToString(), 2, ResourceManager.GetResourceString(Me.GetType(), "Sort Key"), False, TextAlignment.MiddleCenter, FormatType.String, "", 80, True, False, "", Nothing, "").SortDirection = SortDirection.Ascending
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.UpdateDate.ToString(), 3, ResourceManager.GetResourceString(Me.GetType(), "Date"), False, TextAlignment.MiddleCenter, FormatType.ToString, "{0:D}", 220, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleCenter
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.UpdateTime.ToString(), 4, ResourceManager.GetResourceString(Me.GetType(), "Time"), True, TextAlignment.MiddleRight, FormatType.ToString, "{0:t}", 80, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.Country.ToString(), 5, ResourceManager.GetResourceString(Me.GetType(), "Country"), True, TextAlignment.MiddleLeft, FormatType.String, "", 90, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleLeft
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.Name.ToString(), 6, ResourceManager.GetResourceString(Me.GetType(), "Indicator"), True, TextAlignment.MiddleCenter, FormatType.String, "", 440, False, False, "", Nothing, "")
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.Unit.ToString(), 7, ResourceManager.GetResourceString(Me.GetType(), "Unit"), False, TextAlignment.MiddleCenter, FormatType.String, "", 90, False, False, "", Nothing, "")
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.CurrentValue.ToString(), 8, ResourceManager.GetResourceString(Me.GetType(), "Current"), True, TextAlignment.MiddleRight, FormatType.Numeric, "{0:N4}", 105, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.PreviousValue.ToString(), 9, ResourceManager.GetResourceString(Me.GetType(), "Previous"), True, TextAlignment.MiddleRight, FormatType.Numeric, "{0:N4}", 105, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.ConsensusValue.ToString(), 11, ResourceManager.GetResourceString(Me.GetType(), "ConsensusValue"), False, TextAlignment.MiddleRight, FormatType.Numeric, "{0:N4}", 105, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.Net.ToString(), 10, ResourceManager.GetResourceString(Me.GetType(), "Net"), False, TextAlignment.MiddleRight, FormatType.Numeric, "{0:N4}", 105, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.ProirYearValue.ToString(), 13, ResourceManager.GetResourceString(Me.GetType(), "Prior Year"), False, TextAlignment.MiddleRight, FormatType.Numeric, "{0:N4}", 105, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.ProjectedValue.ToString(), 12, ResourceManager.GetResourceString(Me.GetType(), "Projected"), False, TextAlignment.MiddleRight, FormatType.Numeric, "{0:N4}", 105, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleRight
            Me.pgNews.AddColumn(LAYOUT_NAME, IColDataIndex.Links.ToString(), 14, ResourceManager.GetResourceString(Me.GetType(), "Links"), True, TextAlignment.MiddleCenter, FormatType.String, "", 110, False, False, "", Nothing, "").HeaderStyle.TextAlignment = TextAlignment.MiddleLeft

            ' The layout is grouped by update date, so each day becomes a group row, and sorted by
            ' the SortKey tuple inside each group. SaveGrouped is False, so the grouping is not
            ' part of what the layout saves.
            Dim poLayout As PerfGridLayout = Me.pgNews(LAYOUT_NAME)
            poLayout.SaveGrouped = False
            poLayout.GroupedColumns.Add(poLayout.Columns(IColDataIndex.UpdateDate.ToString))
            poLayout.SortedColumns.Add(poLayout.Columns(IColDataIndex.SortKey.ToString))

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the rows and measures the group fonts before adding, so the new group rows get the
    ''' current height.
    ''' </summary>
    Private Sub LoadIndicatorData(poIndicators As IEnumerable(Of MsgNewsIndicatorList.Indicator))
        Try
            Me.pgNews.ClearRows()
            UpdateGroupFont()
            UpdateIndicators(poIndicators)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The previous value comes from Revised when present, marked as revised; otherwise it comes
    ''' from Previous, marked as not revised. Net is Current minus that value, and Nothing if either
    ''' side is missing. For example, Current 3.2, Revised Nothing and Previous 2.9 store (2.9,
    ''' False) and a net of 0.3.
    ''' </summary>
    Private Sub UpdateIndicators(poIndicators As IEnumerable(Of MsgNewsIndicatorList.Indicator))
        Dim jsonSettings As New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore}

        For Each poIndicator As MsgNewsIndicatorList.Indicator In poIndicators
            Dim penCur As Decimal? = poIndicator.Revised
            Dim blnRevised As Boolean = True
            'default the previous in case this indicator has not been revised yet
            If penCur Is Nothing Then
                penCur = poIndicator.Previous
                blnRevised = False
            End If
            Dim penNet As Decimal? = Nothing
            If poIndicator.Current IsNot Nothing AndAlso poIndicator.Current.HasValue AndAlso penCur IsNot Nothing AndAlso penCur.HasValue Then
                penNet = poIndicator.Current.Value - penCur.Value
            End If
            Dim fSortValues As New ValueTuple(Of Integer, Integer)(0, 0)
            ' A key of the form "major.minor" becomes an integer pair, so "3.12" gives (3,12). A
            ' key without exactly two parts keeps (0,0). Two parts that are not integers are
            ' traced and become a pair of MaxValue, which under tuple ordering comes after valid
            ' keys with the same time and report.
            Dim poSortKey As String() = poIndicator.SortKey.Split("."c)
            If poSortKey.Length = 2 Then
                Try
                    fSortValues = New ValueTuple(Of Integer, Integer)(Integer.Parse(poSortKey(0)), Integer.Parse(poSortKey(1)))
                Catch
                    Tracing.ErrorTrace("NewsGrid.UpdateIndicators(), SortKey: {0} not valid.", poIndicator.SortKey)
                    fSortValues = New ValueTuple(Of Integer, Integer)(Integer.MaxValue, Integer.MaxValue)
                End Try
            End If


            Dim psDetailsJson As String = poIndicator.DetailsJSON
            ' An empty details string becomes "{}", so deserialization yields an IndicatorDetails
            ' object with empty URLs rather than Nothing. The draw and mouse-move handlers read
            ' its properties without checking for Nothing.
            If String.IsNullOrEmpty(psDetailsJson) Then psDetailsJson = "{}"

            ' Element order here is the IColDataIndex order. The Links slot holds Nothing because
            ' the icon is drawn from the IndicatorDetails element, and the last element stamps the
            ' highlight time.
            Me.pgNews.AddRow(New Object() {New ValueTuple(Of String, Date)(poIndicator.UID, poIndicator.UpdateDateTime), poIndicator,
                              New ValueTuple(Of Date, String, ValueTuple(Of Integer, Integer))(poIndicator.UpdateDateTime, poIndicator.ReportID, fSortValues),
                              poIndicator.UpdateDateTime.Date, poIndicator.UpdateDateTime, poIndicator.Country, poIndicator.Name, poIndicator.Unit, poIndicator.Current,
                              New ValueTuple(Of Decimal?, Boolean)(penCur, blnRevised), penNet, poIndicator.Consensus,
                              poIndicator.Projected, poIndicator.PriorYear, Nothing, JsonConvert.DeserializeObject(Of IndicatorDetails)(psDetailsJson, jsonSettings), DateTime.Now})
        Next

        ' Posted to the control's thread so it runs after the current adds return. It moves the
        ' timer expiry two seconds ahead and starts the highlight repaints.
        BeginInvoke(CType(Sub()
                              mdtTimerExpired = HighResolutionDateTime.Now.AddSeconds(2)
                              tmrHighlight.Start()
                          End Sub, MethodInvoker))
    End Sub

    ''' <summary>
    ''' The sub-header font is 1.5 points smaller than the grid font. Group row height is the title
    ''' text height plus the sub-header text height plus 4; for example, 15 + 13 + 4 gives 32.
    ''' EndUpdate sits in Finally so the grid is released even if measuring fails.
    ''' </summary>
    Private Sub UpdateGroupFont()
        pgNews.BeginUpdate()
        Try
            Try
                moGroupTitleFont = pgNews.Font
                moGroupSubHeaderFont = New System.Drawing.Font(moGroupTitleFont.FontFamily, moGroupTitleFont.Size - 1.5F, moGroupTitleFont.Style)
                Using poGrax = CreateGraphics()
                    msngGroupTitleHeight = poGrax.MeasureString("T", moGroupTitleFont).Height
                    msngGroupSubHeaderHeight = poGrax.MeasureString("S", moGroupSubHeaderFont).Height

                End Using
                pgNews.GroupRowHeight = msngGroupTitleHeight + msngGroupSubHeaderHeight + 4

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        Finally
            pgNews.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for a missing value. The value is divided by Divisor when one is set, with 2
    ''' decimals unless DisplayDecimals is given. Percentage takes precedence over Currency, and the
    ''' value is divided by 100 because the P format multiplies by 100: 5.25 with two decimals
    ''' prints as 5.25 percent in culture form. A "+" is prefixed whenever SignForPositive is set.
    ''' </summary>
    Private Function FormatIndicatorValue(poValue As Decimal?, poIndicator As MsgNewsIndicatorList.Indicator) As String
        If poValue Is Nothing OrElse Not poValue.HasValue Then
            Return ""
        End If
        Dim pnVal As Decimal = poValue.Value
        If poIndicator.Divisor IsNot Nothing AndAlso poIndicator.Divisor.HasValue Then
            pnVal = poValue.Value / CDec(poIndicator.Divisor.Value)
        End If
        Dim idx As Integer = 2
        If poIndicator.DisplayDecimals IsNot Nothing AndAlso poIndicator.DisplayDecimals.HasValue Then
            idx = poIndicator.DisplayDecimals.Value
        End If
        Dim lsValue As String = ""
        If (poIndicator.DisplayFormatFlags And IndicatorFormat.Percentage) = IndicatorFormat.Percentage Then
            lsValue = String.Format("{0:P" & idx & "}", pnVal / 100)
        ElseIf (poIndicator.DisplayFormatFlags And IndicatorFormat.Currency) = IndicatorFormat.Currency Then
            lsValue = String.Format("{0:C" & idx & "}", pnVal)
        Else
            lsValue = String.Format("{0:N" & idx & "}", pnVal)
        End If
        If (poIndicator.DisplayFormatFlags And IndicatorFormat.SignForPositive) = IndicatorFormat.SignForPositive Then
            lsValue = "+" & lsValue
        End If
        Return lsValue
    End Function
#End Region

#Region "Tabs"
    ''' <summary>
    ''' Any non-null tab item rebuilds the whole view; a Nothing item changes nothing.
    ''' </summary>
    Private Sub TabChanged(poDropDownItem As DropDownItem)
        Try
            If poDropDownItem IsNot Nothing Then

                SetView()
            End If

        Catch ex As Exception
            Trace.WriteLine("NewsGrid::TabChanged Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Full rebuild: clear rows, select the named layout, apply the column configuration, sync the
    ''' expand and collapse buttons with the stored flag, then reload the calendar. BeginUpdate and
    ''' SuspendLayout are undone in Finally even if a step throws.
    ''' </summary>
    Private Sub SetView()
        Me.SuspendLayout()
        pgNews.BeginUpdate()
        Try
            pgNews.ClearRows()
            pgNews.SetGridLayout(LAYOUT_NAME)
            moColumnConfig.SetLayoutColumns(pgNews.SelectedGridLayout.Columns)

            Dim Text As String = "Country"
            Dim expand As Boolean = mblnIndicatorExpand
            bbCountryFilter.Text = Text
            If optExpand.Checked <> expand Then
                If expand Then
                    optExpand.Checked = True
                Else
                    optCollapse.Checked = True
                End If

            End If

            ' Reloads from the complete calendar held by NewsData; filtering happens later, row by
            ' row, in IsRowFiltered.
            LoadIndicatorData(moNewsData.IndicatorCalendar)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally
            pgNews.EndUpdate()
            Me.ResumeLayout()
        End Try
    End Sub
#End Region

#Region "Filters"
    Private Enum DropdownFilterType
        Categories
        Countries
    End Enum

    ''' <summary>
    ''' The checks run in order: high-impact setting, then countries, then categories; the first
    ''' failed check hides the row. With the category filter on, a row whose Category text does not
    ''' parse as a NewsIndicatorCategory is hidden. On an exception the error is traced and the
    ''' function returns its default of False, so the row stays visible.
    ''' </summary>
    Private Function IsRowFiltered(poRow As GridRow) As Boolean
        Try
            If moNewsConfig.IndicatorDisplay = NewsConfig.IndicatorsToDisplay.HighImpact Then
                Dim poIndicator As MsgNewsIndicatorList.Indicator = poRow.RowData(IColDataIndex.Indicator)
                ' Comparison binds tighter than Not here, so the row is hidden when the HighImpact
                ' bit is missing from DisplayLevelFlags.
                If Not (poIndicator.DisplayLevelFlags And DisplayLevels.HighImpact) = DisplayLevels.HighImpact Then
                    Return True
                End If
            End If

            If mhashCountries.Count > 0 Then
                Dim psPoint As String = Trim(poRow(IColDataIndex.Country))
                If Not mhashCountries.Contains(psPoint) Then
                    Return True
                End If
            End If

            If mhashCategories.Count > 0 Then
                Dim poIndicator As MsgNewsIndicatorList.Indicator = poRow.RowData(IColDataIndex.Indicator)
                Dim penCategory As NewsIndicatorCategory = Nothing
                If Not [Enum].TryParse(Of NewsIndicatorCategory)(poIndicator.Category, penCategory) OrElse Not mhashCategories.Contains(penCategory) Then
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Lists every category enum value from ConfigUtil and pre-checks those already in the set.
    ''' Nothing opens until NewsData has been assigned.
    ''' </summary>
    Private Sub FilterCategories()
        Dim poCategories As Generic.List(Of EnumValue(Of NewsIndicatorCategory)) = ConfigUtil.GetEnumValues(Of NewsIndicatorCategory)(ConfigContext.Default).ToList
        If moNewsData IsNot Nothing AndAlso poCategories.Count > 0 Then

            mfrmSelectItems = New frmSelectItems
            mfrmSelectItems.Tag = DropdownFilterType.Categories
            Dim CheckedItemList(poCategories.Count - 1) As Object
            Dim CheckedItemFlags(poCategories.Count - 1) As Boolean
            For x As Integer = 0 To poCategories.Count - 1
                CheckedItemList(x) = poCategories(x)
                CheckedItemFlags(x) = mhashCategories.Contains(poCategories(x).Value)
            Next
            mfrmSelectItems.Display(ParentForm, PointToScreen(New Point(bbCategoryFilter.Location.X, bbCategoryFilter.Location.Y + bbCategoryFilter.Height)),
                                         CheckedItemList, CheckedItemFlags)

        End If
    End Sub

    ''' <summary>
    ''' Countries are collected from the current calendar and deduplicated by trimmed name. A saved
    ''' country that does not appear in today's calendar is therefore not listed in the picker.
    ''' </summary>
    Private Sub FilterCountries()
        If moNewsData IsNot Nothing Then
            Dim poCountries As New Hashtable
            For Each poIndicator As MsgNewsIndicatorList.Indicator In moNewsData.IndicatorCalendar
                Dim psPoint As String = Trim(poIndicator.Country)
                poCountries(psPoint) = psPoint
            Next

            If poCountries.Count > 0 Then

                mfrmSelectItems = New frmSelectItems
                mfrmSelectItems.Tag = DropdownFilterType.Countries
                Dim CheckedItemList(poCountries.Count - 1) As Object
                Dim CheckedItemFlags(poCountries.Count - 1) As Boolean
                Dim idx As Integer = 0
                For Each psPoint As String In poCountries.Values
                    CheckedItemList(idx) = psPoint
                    CheckedItemFlags(idx) = mhashCountries.Contains(psPoint)
                    idx += 1
                Next
                mfrmSelectItems.Display(ParentForm, PointToScreen(New Point(bbCountryFilter.Location.X, bbCountryFilter.Location.Y + bbCountryFilter.Height)),
                                         CheckedItemList, CheckedItemFlags)

            End If
        End If
    End Sub

    Private Sub bbCountryFilter_Click(sender As Object, e As EventArgs) Handles bbCountryFilter.Click
        FilterCountries()
    End Sub

    Private Sub bbCategoryFilter_Click(sender As Object, e As EventArgs) Handles bbCategoryFilter.Click
        FilterCategories()
    End Sub

    ''' <summary>
    ''' The picker's Tag says which set to replace. The chosen set is cleared and refilled from the
    ''' checked items: EnumValue objects for categories and strings for countries. Button tints are
    ''' then updated and the grid is asked to filter again.
    ''' </summary>
    Private Sub mfrmSelectItems_CheckedItemsChanged(ByVal poItemsSelected() As Object) Handles mfrmSelectItems.CheckedItemsChanged
        Try
            If DropdownFilterType.Categories.Equals(mfrmSelectItems.Tag) Then
                'Categories
                mhashCategories.Clear()
                If poItemsSelected.Length > 0 Then
                    Dim poItem As EnumValue(Of NewsIndicatorCategory)
                    For x As Integer = 0 To poItemsSelected.Length - 1
                        poItem = poItemsSelected(x)
                        mhashCategories.Add(poItem.Value)
                    Next
                End If

            ElseIf DropdownFilterType.Countries.Equals(mfrmSelectItems.Tag) Then
                'Countries
                mhashCountries.Clear()
                If poItemsSelected.Length > 0 Then
                    Dim psPoint As String
                    For x As Integer = 0 To poItemsSelected.Length - 1
                        psPoint = poItemsSelected(x)
                        mhashCountries.Add(psPoint, psPoint)
                    Next

                End If

            End If

            If mhashCategories.Count > 0 Then
                Me.bbCategoryFilter.BackColor = Color.FromArgb(221, 221, 248)
            Else
                Me.bbCategoryFilter.BackColor = SystemColors.Control
            End If

            If mhashCountries.Count > 0 Then
                Me.bbCountryFilter.BackColor = Color.FromArgb(221, 221, 248)
            Else
                Me.bbCountryFilter.BackColor = SystemColors.Control
            End If

            ' Calling SetRowFilter(Nothing) has the grid raise CustomFilterRow again, so
            ' IsRowFiltered re-evaluates each row against the new sets.
            pgNews.SetRowFilter(Nothing)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Group rows come from the UpdateDate column, and "F" renders that date with the culture's
    ''' full date and time pattern.
    ''' </summary>
    Private Sub pgNews_CustomFormatGroupRowText(sender As Object, e As CustomFormatGroupRowTextEventArgs) Handles pgNews.CustomFormatGroupRowText
        e.FormattedValue = String.Format("{0:F}", e.Value)
    End Sub

End Class
End Namespace
