' Wraps a themed stacked grid that keeps a list of named column layouts, applies one of them level
' by level, and saves and restores font size and layouts as XML. StackedPerfGrid holds the layout
' list and the optional local font size. SetColumnLayout selects a layout and pushes each level's
' columns, ordered by DisplayIndex, into the grid between BeginSort and EndSort.
' StackedPerfGridLayout keeps each level's columns both as an ordered list and as a name
' dictionary, which SetColumns fills together. Its LoadSettings only changes columns that
' SetColumns has already created. Display setting changes from GlobalCore, font changes and
' OverrideGlobalFlatStyle all end in UpdateStyle, which restyles and repaints.
Imports DALLEDEX.T4Grid
Imports System.Drawing
Imports DALLEDEX.T4Grid.StackedGrid
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class StackedPerfGrid
    Inherits StackedGridView
    Implements APIPlus.ISettings
    ''' <summary>
    ''' Named layouts for this grid; SetColumnLayout reads its selection, looks layouts up by name
    ''' and by position, and changes the selection.
    ''' </summary>
    Private moLayouts As New StackedPerfGridLayoutList()
    ''' <summary>
    ''' Nothing means the theme's font size applies; a value is passed to ApplyThemeToGrid as an
    ''' override. SetFontSize keeps it in 2 to 20, LoadSettings in 6 to 20.
    ''' </summary>
    Private msngLocalFontSize As Single? = Nothing
    Private mblnGroupedColumnAutoHide As Boolean = False

    Public Sub New()
        MyBase.New()

        ' Make the column headers a bit more distinct
        Me.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.FocusMode = T4Grid.FocusMode.RowHighlight

        ' The handler is attached only when GlobalCore exists during construction, and Dispose
        ' checks the same condition before detaching it.
        If GlobalCore IsNot Nothing Then
            AddHandler GlobalCore.Settings.SettingsChanged, AddressOf Settings_SettingsChanged
        End If
    End Sub

#Region "Event Handlers"
    ''' <summary>
    ''' Detaching here means the global settings event no longer holds a reference to this grid
    ''' after disposal, so it can no longer call into the disposed control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If GlobalCore IsNot Nothing Then
                RemoveHandler GlobalCore.Settings.SettingsChanged, AddressOf Settings_SettingsChanged
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Ignores changes while the core is closing. Otherwise it sends the change through GUIInvoke
    ''' against this control with the setting type as the single argument, instead of calling
    ''' OnCoreSettingsChanged directly.
    ''' </summary>
    Private Sub Settings_SettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        If GlobalCore.IsClosing Then Exit Sub
        GUIInvoke(Me, New Settings.Settings.SettingsChangedEventHandler(AddressOf OnCoreSettingsChanged), New Object() {SettingType}, False)
    End Sub

#End Region

    ''' <summary>
    ''' When true, UpdateStyle skips the theme so the grid keeps its own styling. The gridline color
    ''' is still taken from the theme.
    ''' </summary>
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    Private mstrTip As StrategyType
    <DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            UpdateStyle()
        End Set
    End Property

    ''' <summary>
    ''' Applies the theme with the local font size unless the override flag is set, copies the theme
    ''' border color to the gridlines, then repaints. If GlobalCore is Nothing, it only repaints.
    ''' Exceptions are traced and not rethrown, so callers such as property setters never fail
    ''' because of styling.
    ''' </summary>
    Public Sub UpdateStyle()
        Try
            If GlobalCore IsNot Nothing Then

                ' Check if OverrideGlobalFlatStyle flag is set
                If Not OverrideGlobalFlatStyle Then
                    DALLEDEX.APIPlus.ThemeController.ApplyThemeToGrid(Me, msngLocalFontSize)
                End If
                Me.GridlineColor = APIPlus.Theme.Instance.Styles.GridDisplay.BorderColor
            End If
            Me.Invalidate()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Protected Overridable Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        ' SettingType is treated as a bit set, so a combined value that includes Display still
        ' restyles the grid, while any value without that bit is ignored.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            UpdateStyle()
        End If
    End Sub

    Public ReadOnly Property IsLocalFont As Boolean
        Get
            Return msngLocalFontSize.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing when the layout list has no selected layout, so SelectedGridLayoutName is
    ''' Nothing as well.
    ''' </summary>
    Public ReadOnly Property SelectedGridLayout() As StackedPerfGridLayout
        Get
            If moLayouts IsNot Nothing Then
                Return moLayouts.SelectedLayout
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SelectedGridLayoutName As String
        Get
            If SelectedGridLayout IsNot Nothing Then Return SelectedGridLayout.Name
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Default property, so grid("name") works. An empty list gives Nothing without indexing it;
    ''' for a name that isn't found, the result is whatever the list's indexer returns.
    ''' </summary>
    Default Public ReadOnly Property GetGridLayout(pstrLayoutName As String) As StackedPerfGridLayout
        Get
            If moLayouts IsNot Nothing AndAlso moLayouts.Count > 0 Then
                Return moLayouts(pstrLayoutName)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The value is clamped before it is stored, e.g. 25 becomes 20, 0 becomes 2 and 12 stays 12,
    ''' and the grid is then restyled.
    ''' </summary>
    Public Sub SetFontSize(value As Integer)
        'bounded font sizes between 2 and 20
        value = Math.Min(20, Math.Max(2, value))

        'set custom font
        msngLocalFontSize = CSng(value)

        'apply style
        UpdateStyle()

    End Sub


    ''' <summary>
    ''' Without a local font it reports 10. Otherwise Int drops the fraction of a loaded value, so
    ''' 10.7 reports 10.
    ''' </summary>
    Public Function GetFontSize() As Integer
        Return If(msngLocalFontSize.HasValue, Int(msngLocalFontSize), 10)
    End Function


    ''' <summary>
    ''' Clearing the field lets the next UpdateStyle use the theme's own font size again.
    ''' </summary>
    Public Sub ClearFontSize()
        ' clear the local font
        msngLocalFontSize = Nothing

        ' re-apply theme to grid control
        UpdateStyle()

    End Sub

    ''' <summary>
    ''' Adds the layout with no name or duplicate check at this level.
    ''' </summary>
    Public Sub AddColumnLayout(ByVal poLayout As StackedPerfGridLayout)
        moLayouts.Add(poLayout)
    End Sub

    ''' <summary>
    ''' Resolves which layout to apply. An empty name reuses the selected layout. When nothing is
    ''' selected and the list isn't empty, the first layout's name replaces whatever was passed:
    ''' with layouts "A" and "B" and no selection, passing "B" applies "A". The name actually
    ''' applied is returned.
    ''' </summary>
    Public Function SetColumnLayout(ByVal psLayoutName As String) As String
        ' Default to whatever was passed in
        Dim lstrLayoutName = psLayoutName

        ' Make sure we have something to do
        Me.BeginSort()
        ' The Finally block makes EndSort run even if SelectLayout or SetColumns throws, so the
        ' grid never stays between BeginSort and EndSort.
        Try
            If moLayouts.SelectedLayout IsNot Nothing Then
                If lstrLayoutName = "" Then
                    lstrLayoutName = moLayouts.SelectedLayout.Name
                End If
            Else
                If moLayouts.Count > 0 Then
                    lstrLayoutName = moLayouts(0).Name
                End If
            End If

            ' With no selection and an empty list, the name stays as passed. An empty name then
            ' skips all column changes and returns "".
            If lstrLayoutName <> "" Then
                ' Get the layout we are changing to
                Dim loLay As StackedPerfGridLayout = Nothing
                ' SelectLayout also changes the list's selection. Each level then gets its columns
                ' from GetColumns, which sorts them by DisplayIndex first.
                loLay = moLayouts.SelectLayout(lstrLayoutName)

                ' Go level by level
                For liColLevel = 0 To loLay.LevelCount - 1
                    ' Get the levels
                    Dim laCols As IEnumerable(Of StackedGridColumn) = loLay.GetColumns(liColLevel)

                    ' Set the column layout
                    Me.SetColumns(liColLevel, laCols, ColumnHeaderOptions.None)

                Next
            End If

        Finally
            ' We're no longer resizing -- restore the layout
            Me.EndSort()

        End Try

        ' Callers get the name really applied, which can differ from the argument as described
        ' above.
        Return lstrLayoutName
    End Function

    ''' <summary>
    ''' Re-applies the selected layout. If none is selected, SetColumnLayout falls back to the first
    ''' layout.
    ''' </summary>
    Public Sub UpdateLayout()
        Me.SetColumnLayout(Me.SelectedGridLayoutName)
    End Sub

#Region "Base member overrides"
    ''' <summary>
    ''' Reads GridFontSize with the invariant culture and clamps it to 6 to 20, e.g. "4" gives 6 and
    ''' "25.5" gives 20. The same node then goes to the layout list. A missing or blank attribute
    ''' leaves the current font size unchanged.
    ''' </summary>
    Public Overridable Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements DALLEDEX.APIPlus.ISettings.LoadSettings
        Try
            If poNode IsNot Nothing Then
                Dim lstrFontSize As String = GetAttribute(poNode, "GridFontSize", "")
                If Trim(lstrFontSize) <> "" AndAlso IsNumeric(lstrFontSize) Then
                    Dim lsngFontSize As Single = Single.Parse(lstrFontSize, System.Globalization.CultureInfo.InvariantCulture)
                    lsngFontSize = Math.Min(lsngFontSize, 20)
                    lsngFontSize = Math.Max(lsngFontSize, 6)
                    msngLocalFontSize = lsngFontSize
                End If

                If moLayouts IsNot Nothing Then
                    moLayouts.LoadSettings(poNode)
                End If

            End If

            ' Runs even when no node was given, so a load always ends with a restyle through the
            ' Display path.
            OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Layouts are written first. GridFontSize is written only when a local font is set, so a later
    ''' load leaves the font field alone. The "R" round-trip format with the invariant culture lets
    ''' Single.Parse in LoadSettings read back the same value.
    ''' </summary>
    Public Overridable Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
        Try
            ' Save the current layouts
            If moLayouts IsNot Nothing Then
                moLayouts.SaveSettings(poNode, False)
            End If

            If msngLocalFontSize.HasValue Then
                SaveAttribute(poNode, "GridFontSize", msngLocalFontSize.Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture))
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#Region "Mouse handlers"
    ''' <summary>
    ''' The base class handles the press first. Only presses whose hit test lands on an item raise
    ''' MouseAction, marked as not a mouse-up.
    ''' </summary>
    Protected Overrides Sub OnMouseDown2(e As MouseEventArgs)
        MyBase.OnMouseDown2(e)
        Try
            Dim loHitInfo = MyBase.ComputeHitInfo(e.X, e.Y)
            If loHitInfo.Hit = StackedGridHitInfo.HitType.Item Then
                Dim loArgs = New MouseActionEventArgs(loHitInfo, False, e.Button)
                RaiseEvent MouseAction(Me, loArgs)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same as the mouse-down path, but the arguments mark the action as a mouse-up.
    ''' </summary>
    Protected Overrides Sub OnMouseUp2(e As MouseEventArgs)
        MyBase.OnMouseUp2(e)
        Try
            Dim loHitInfo = MyBase.ComputeHitInfo(e.X, e.Y)
            If loHitInfo.Hit = StackedGridHitInfo.HitType.Item Then
                Dim loArgs = New MouseActionEventArgs(loHitInfo, True, e.Button)
                RaiseEvent MouseAction(Me, loArgs)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Raised only for item hits, once on press and once on release, with the hit info and button.
    ''' </summary>
    Public Event MouseAction As EventHandler(Of MouseActionEventArgs)

    ''' <summary>
    ''' Carries the hit test result, whether the action was a release, and which button was used.
    ''' </summary>
    Public Class MouseActionEventArgs
        Inherits EventArgs

        Public Sub New(ByVal poHitInfo As StackedGridHitInfo, ByVal pbMouseUp As Boolean, ByVal penMouseButtons As MouseButtons)
            HitInfo = poHitInfo
            MouseUp = pbMouseUp
            MouseButton = penMouseButtons
        End Sub

        Public ReadOnly Property HitInfo As StackedGridHitInfo
        Public ReadOnly Property MouseUp As Boolean
        Public ReadOnly Property MouseButton As MouseButtons
    End Class

#End Region

#Region "Set local font compatability helper"
    ''' <summary>
    ''' Reconciles a DisplayConfig with the grid. If the config asks for a local font, the grid
    ''' takes its size (clamped to 2 to 20). Otherwise a local font already on the grid is written
    ''' back into the config, so the grid's state is kept. A Nothing config changes nothing.
    ''' </summary>
    Public Sub SetLocalFontCompatabilityHelper(ByVal config As Properties.Config.DisplayConfig)
        If config Is Nothing Then
            Return
        End If
        If config.LocalFont Then 'safe to apply font size
            Me.SetFontSize(config.FontSize)
        Else 'not set or not supposed to be grid specific
            If Me.IsLocalFont Then
                'the grid has a local font applied that is not supposed to be
                config.LocalFont = True
                ' Example: the grid has local size 14 and the config has LocalFont False; the
                ' config becomes LocalFont True with FontSize 14.
                config.FontSize = Int(Me.GetFontSize())
            End If
        End If
    End Sub

#End Region

End Class


''' <summary>
''' Column that adds a config group, an ordinal, a caption prefix, a hidden flag and tip text. Both
''' constructors set ConfigGroup to "" and ConfigOrdinal to Int32.MaxValue, so an ascending order by
''' ordinal would put columns without one last.
''' </summary>
Public Class StackedPerfGridColumn
    Inherits StackedGridColumn

    Public Sub New(ByVal name As String, ByVal caption As String, ByVal dataindex As Integer, ByVal formattype As FormatType, ByVal formatstring As String, ByVal visible As Boolean, ByVal width As Integer, Optional captionprefix As String = "")
        MyBase.New(name, caption, dataindex, formattype, formatstring, visible, width)
        Me.ConfigGroup = ""
        Me.ConfigOrdinal = Int32.MaxValue
        Me.CaptionPrefix = captionprefix
    End Sub

    ''' <summary>
    ''' Short form: data index 0, no format, visible, width 80.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal caption As String, Optional captionprefix As String = "")
        MyBase.New(name, caption, 0, FormatType.None, "", True, 80)
        Me.ConfigGroup = ""
        Me.ConfigOrdinal = Int32.MaxValue
        Me.CaptionPrefix = captionprefix
    End Sub

    Public Property ConfigGroup As String
    Public Property ConfigOrdinal As Integer
    Public Property CaptionPrefix As String
    Public Property Hidden As Boolean
    Public Property Tip As String

    ''' <summary>
    ''' Adds the prefix before the caption with a space, e.g. prefix "Cal" and caption "Bid" give
    ''' "Cal Bid". With no prefix, only the caption is returned.
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrEmpty(CaptionPrefix) Then
            Return MyBase.Caption
        Else
            Return String.Format("{0} {1}", CaptionPrefix, MyBase.Caption)
        End If
    End Function
End Class


''' <summary>
''' Named set of columns per level. Lists keep the order and dictionaries give lookup by name.
''' SetColumns creates levels, and LoadSettings only changes levels that already exist.
''' </summary>
Public Class StackedPerfGridLayout
    Implements APIPlus.ISettings, DALLEDEX.T4Grid.Configuration.IConfigurable
    Private moColumns As New List(Of List(Of StackedPerfGridColumn))
    Private moColumnsByName As New List(Of Dictionary(Of String, StackedPerfGridColumn))
    ''' <summary>
    ''' A new GUID for each instance, used as ObjectId. It isn't saved, so it differs for each
    ''' instance created.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid.ToString

    Public Sub New(ByVal pstrName As String)
        _Name = pstrName
    End Sub

    Public ReadOnly Property Name() As String

    Public ReadOnly Property LevelCount As Integer
        Get
            Return moColumns.Count
        End Get
    End Property

    Public Property Selected As Boolean

    ''' <summary>
    ''' A level at or past the level count, or an unknown name, gives Nothing.
    ''' </summary>
    Public Function GetColumn(piLevel As Integer, psColumnName As String) As StackedPerfGridColumn
        Dim loCol As StackedPerfGridColumn = Nothing
        If piLevel < moColumnsByName.Count AndAlso moColumnsByName(piLevel).TryGetValue(psColumnName, loCol) Then
            Return loCol
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sorts the stored list in place by DisplayIndex, so the layout's own order changes too. A
    ''' level past LevelCount throws.
    ''' </summary>
    Public Function GetColumns(piLevel As Integer) As IEnumerable(Of StackedPerfGridColumn)
        Dim loCols = moColumns(piLevel)
        loCols.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
        Return moColumns(piLevel)
    End Function

    ''' <summary>
    ''' Adds empty levels until piLevel exists: on a new layout, level 2 creates levels 0 and 1
    ''' empty. A duplicate column name makes Dictionary.Add throw after the list already holds the
    ''' new columns.
    ''' </summary>
    Public Sub SetColumns(piLevel As Integer, poCols As IEnumerable(Of StackedPerfGridColumn))
        While (moColumns.Count - 1) < piLevel
            moColumns.Add(New List(Of StackedPerfGridColumn))
        End While
        moColumns(piLevel).Clear()
        moColumns(piLevel).AddRange(poCols)

        While (moColumnsByName.Count - 1) < piLevel
            moColumnsByName.Add(New Dictionary(Of String, StackedPerfGridColumn))
        End While
        moColumnsByName(piLevel).Clear()
        For Each loCol In poCols
            moColumnsByName(piLevel).Add(loCol.Name, loCol)
        Next
    End Sub

    ''' <summary>
    ''' Requires a GridLayout node. A different LayoutName is only traced and loading continues. For
    ''' each ColumnLayout, all columns of that level are reset and then only the listed ones are
    ''' shown. A level that doesn't exist stops the load, but earlier levels keep their changes. Any
    ''' other exception is traced and the rest is skipped.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements DALLEDEX.APIPlus.ISettings.LoadSettings
        Try
            If poNode IsNot Nothing Then
                Dim lasCols As String() = Nothing
                Dim lasColWidths As String() = Nothing
                Dim lasSortedCols As String() = Nothing
                Dim lasSortedColDirs As String() = Nothing
                If poNode.Name <> "GridLayout" Then
                    Tracing.ErrorTrace("StackedPerfGridLayout.LoadSettings(), Error: expected 'GridLayout' node, recieved '{0}'", poNode.Name)
                    Exit Sub
                End If

                ' Check that the name in the node matches this one
                Dim lstrLayoutName = GetAttribute(poNode, "LayoutName", "")
                If lstrLayoutName <> Name Then
                    Tracing.ErrorTrace("StackedPerfGridLayout.LoadSettings(), Error: layout '{0}' restored into layout '{1}'", lstrLayoutName, Name)
                End If

                ' Get the selected state
                Selected = GetAttribute(poNode, "Selected", False)

                ' Go through what we have
                For Each loChild As System.Xml.XmlNode In poNode
                    ' Columns -- expect "ColumnLayout" nodes
                    If loChild.Name = "ColumnLayout" Then
                        ' A missing Level attribute makes CInt fail. The outer Catch traces it and
                        ' the remaining children are skipped.
                        Dim liLevel = CInt(GetAttribute(loChild, "Level", ""))
                        If liLevel >= moColumns.Count Then
                            Tracing.ErrorTrace("StackedPerfGridLayout.LoadSettings(), Error: not enough column levels in layout '{0}'", Name)
                            Exit Sub
                        End If
                        lasCols = Split(GetAttribute(loChild, "Cols", ""), ",")
                        lasColWidths = Split(GetAttribute(loChild, "ColWidths", ""), ",")
                        lasSortedCols = Split(GetAttribute(loChild, "SortedColumns", ""), ",")
                        lasSortedColDirs = Split(GetAttribute(loChild, "SortedColumnDirs", ""), ",")

                        ' Save current column settings into a hash
                        Dim lhshCols As Dictionary(Of String, StackedPerfGridColumn) = New Dictionary(Of String, StackedPerfGridColumn)()
                        ' Resets hidden, last in order and unsorted first, so columns left out of
                        ' Cols end hidden. The dictionary gives lookup by name during this load.
                        For Each loCol As StackedPerfGridColumn In moColumns(liLevel)
                            loCol.Visible = False
                            loCol.DisplayIndex = Int32.MaxValue
                            loCol.SortDirection = SortDirection.None
                            lhshCols.Add(loCol.Name, loCol)
                        Next

                        ' List position becomes DisplayIndex, with the width from the same
                        ' position. Cols "Bid,Ask" with ColWidths "60,70" shows Bid at 0 width 60
                        ' and Ask at 1 width 70. Unknown names are skipped. Too few widths throw
                        ' and are caught by the outer Catch.
                        For liCol As Integer = 0 To lasCols.Length - 1
                            Dim loCol As StackedPerfGridColumn = Nothing
                            If lhshCols.TryGetValue(lasCols(liCol), loCol) Then
                                loCol.Visible = True
                                loCol.DisplayIndex = liCol
                                loCol.Width = CInt(lasColWidths(liCol))
                            End If
                        Next
                        ' Position in SortedColumns becomes SortIndex. The direction is the number
                        ' at the same position of SortedColumnDirs, converted to SortDirection.
                        For liCol As Integer = 0 To lasSortedCols.Length - 1
                            Dim loCol As StackedPerfGridColumn = Nothing
                            If lhshCols.TryGetValue(lasSortedCols(liCol), loCol) Then
                                loCol.SortDirection = CInt(lasSortedColDirs(liCol))
                                loCol.SortIndex = liCol
                            End If
                        Next
                    End If

                Next

            End If

        Catch ex As Exception
            Tracing.ErrorTrace("StackedPerfGridLayout.LoadSettings(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call adds a new GridLayout child holding LayoutName, Selected and one ColumnLayout per
    ''' level. Only visible columns are written, in DisplayIndex order, so LoadSettings can turn
    ''' list position back into DisplayIndex.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
        Try
            If poNode IsNot Nothing Then
                ' Create the layout node
                Dim loGridLayout = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "GridLayout", "")
                poNode.AppendChild(loGridLayout)

                ' Save the name info
                SaveAttribute(loGridLayout, "LayoutName", Me.Name)
                SaveAttribute(loGridLayout, "Selected", Me.Selected)

                Dim lsCols As List(Of String)
                Dim lsColWidths As List(Of String)
                Dim loSortedCols As List(Of StackedPerfGridColumn)
                For liLevel As Integer = 0 To moColumns.Count - 1
                    Dim loCols = moColumns(liLevel)

                    ' Create the column node and add to grid layout node
                    Dim loColsNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "ColumnLayout", "")
                    loGridLayout.AppendChild(loColsNode)

                    ' Save the level info
                    SaveAttribute(loColsNode, "Level", liLevel.ToString)

                    ' Keep track of cols and widths within this level
                    lsCols = New List(Of String)
                    lsColWidths = New List(Of String)
                    loSortedCols = New List(Of StackedPerfGridColumn)

                    ' Save the column info
                    loCols.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
                    For liCol As Integer = 0 To loCols.Count - 1
                        Dim loCol = loCols(liCol)
                        If loCol.Visible Then
                            lsCols.Add(loCol.Name)
                            lsColWidths.Add(loCol.Width.ToString)
                            ' A sorted column that is hidden isn't saved as sorted, because it
                            ' isn't saved at all.
                            If loCol.SortDirection <> SortDirection.None Then
                                loSortedCols.Add(loCol)
                            End If
                        End If
                    Next
                    ' Save the column info
                    SaveAttribute(loColsNode, "Cols", String.Join(",", lsCols))
                    SaveAttribute(loColsNode, "ColWidths", String.Join(",", lsColWidths))

                    ' The sort attributes are written only when some visible column is sorted,
                    ' ordered by SortIndex so that loading restores the same SortIndex values.
                    If loSortedCols.Count > 0 Then
                        loSortedCols.Sort(Function(a, b) a.SortIndex.CompareTo(b.SortIndex))
                        Dim lsSortCols As New List(Of String)
                        Dim lsSortDirs As New List(Of String)
                        For Each loCol In loSortedCols
                            lsSortCols.Add(loCol.Name)
                            lsSortDirs.Add(CStr(loCol.SortDirection))
                        Next
                        SaveAttribute(loColsNode, "SortedColumns", String.Join(",", lsSortCols))
                        SaveAttribute(loColsNode, "SortedColumnDirs", String.Join(",", lsSortDirs))
                    End If
                Next
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("StackedPerfGridLayout.SaveSettings(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' ObjectName and Category are both the fixed text "Columns"; only ObjectId tells instances
    ''' apart.
    ''' </summary>
    Public ReadOnly Property ObjectName As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "Columns"
        End Get
    End Property

    Public ReadOnly Property ObjectId As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property Category As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Columns"
        End Get
    End Property

    ''' <summary>
    ''' Both answers ignore the property name, so every property gets the same response.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
        Return True
    End Function

End Class
