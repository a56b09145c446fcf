' Builds an OpenXML spreadsheet stylesheet from the colors and column alignments a grid displays,
' so exported cells can match the grid. A constructor first writes fixed base entries through
' UpdateStandardValues, then walks the rows and calls an AddRowStyle overload for each one.
' AddRowStyle appends a font for each new foreground color, a fill for each new background color,
' and three cell formats for each new color combination. Three dictionaries shared by these
' methods record which colors and keys already have entries, and at what index. Callers then read
' Stylesheet and ask TryGetCellStyleIndex for a cell's format index.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid

Public Class StyleSheetController

#Region "Properties and Fields"

''' <summary>
''' Maps (foreground ARGB, background ARGB, alignment) to a cell format index in
''' Stylesheet.CellFormats. Indexes start at CellFormatsInitCount, so the first key added gets 4,
''' after the four base formats.
''' </summary>
Private moCellStyleIndexByColors As New Dictionary(Of Tuple(Of Integer, Integer, TextAlignment), Integer)

''' <summary>
''' Stays Nothing if either constructor throws, because it is assigned only after every style has
''' been added.
''' </summary>
Public ReadOnly Stylesheet As Stylesheet

''' <summary>
''' When False, every color is forced to black text on white by CheckForecolor and CheckBackcolor,
''' so all cells share one added font and one added fill.
''' </summary>
Public ReadOnly FullTheme As Boolean

#End Region

#Region "Public Methods"

''' <summary>
''' Normalizes the colors the same way AddRowStyle did when it built the keys. A cell whose
''' background is a highlight or selection color therefore still finds the format built for the
''' plain grid background.
''' </summary>
Public Function TryGetCellStyleIndex(poForeColor As System.Drawing.Color, poBackColor As System.Drawing.Color, peAllignment As TextAlignment, ByRef piCellStyleIndex As Integer) As Boolean
  Dim blnResult As Boolean = False
  Dim lifg As System.Drawing.Color = CheckForecolor(poForeColor, FullTheme)
  Dim libg As System.Drawing.Color = CheckBackcolor(poBackColor, FullTheme)
  Dim liCellStyleIndex As Integer = 0
  If moCellStyleIndexByColors.TryGetValue(New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, peAllignment), liCellStyleIndex) Then
    piCellStyleIndex = liCellStyleIndex
  End If
  ' On a hit, piCellStyleIndex receives the stored index. On a miss, Dictionary.TryGetValue writes
  ' 0 into it, which is the default cell format, and the function returns False. Example: with
  ' FullTheme off and black on white as the first added pair, asking for Right alignment returns
  ' True with index 5.
  blnResult = moCellStyleIndexByColors.TryGetValue(New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, peAllignment), piCellStyleIndex)
  Return blnResult
End Function

#End Region

#Region "Constructors"

''' <summary>
''' Builds styles for every visible row of a T4Grid, taking the colors from each row's visible
''' columns.
''' </summary>
Public Sub New(poGrid As DALLEDEX.T4Grid.T4Grid, pblnFullTheme As Boolean)
  Try
    FullTheme = pblnFullTheme

    Dim loStylesheet As New Stylesheet
    ' The base fonts, fills, borders and formats must exist first. AddRowStyle appends after them
    ' and computes its indexes from the Init constants.
    UpdateStandardValues(loStylesheet, poGrid.DefaultGridStyles)

    With loStylesheet
      For Each loRow In poGrid.Rows.VisibleRows
        AddRowStyle(poGrid, loStylesheet, loRow, pblnFullTheme)
      Next
    End With

    ' Assigned last, so a failure part way through leaves Stylesheet as Nothing rather than half
    ' built. The exception is traced, not rethrown.
    Stylesheet = loStylesheet
  Catch ex As Exception
    TraceException(TraceLevel.Error, ex, "", "")
  End Try
End Sub

''' <summary>
''' Builds styles for a StackedPerfGrid from its selected rows, or from its displayed rows when
''' nothing is selected. It also adds the child rows of each unfiltered, expanded row.
''' </summary>
Public Sub New(poGrid As StackedPerfGrid, pblnFullTheme As Boolean)
  Try
    FullTheme = pblnFullTheme

    Dim loStylesheet As New Stylesheet
    UpdateStandardValues(loStylesheet, poGrid.DefaultGridStyles)

    With loStylesheet
      Dim loSelectedRows = poGrid.GetSelectedRows
      If loSelectedRows.Count = 0 Then
        loSelectedRows = poGrid.GetDisplayedRows
      End If

      Dim blnStandardExport As Boolean = True
      If loSelectedRows IsNot Nothing Then
        For Each loRow In loSelectedRows
          ' AddRowStyle walks all columns itself, so this loop repeats the same call once per
          ' column. After the first pass every key is already cached, and later passes append
          ' nothing.
          For Each loColumn In poGrid.GetColumns(0)
            AddRowStyle(poGrid, loStylesheet, loRow, 0, pblnFullTheme)
          Next

          ' Child rows are styled at level 1 only when their parent passes the filter and is
          ' expanded. Children of collapsed rows add no styles.
          If loRow.IsFiltered = False Then
            If loRow.IsExpanded Then
              For Each loChildRow In loRow.ChildRows
                AddRowStyle(poGrid, loStylesheet, loChildRow, 1, pblnFullTheme)
              Next
            End If
          End If
        Next

      End If
    End With

    Stylesheet = loStylesheet
  Catch ex As Exception
    TraceException(TraceLevel.Error, ex, "", "")
  End Try
End Sub

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Caches that map a foreground ARGB to a font index and a background ARGB to a fill index. Both
  ''' AddRowStyle overloads share them across all rows, so each color is appended at most once.
  ''' </summary>
  Private moFontIndex As New Dictionary(Of Integer, Integer)
  Private moFillIndex As New Dictionary(Of Integer, Integer)
  ''' <summary>
  ''' Each count must equal the number of fonts, fills or cell formats that UpdateStandardValues
  ''' appends. New entries take their index as this count plus the cache size. Adding a base entry
  ''' without raising its constant makes every computed index point one entry too early.
  ''' </summary>
  Private Const FontsInitCount As Integer = 2
  Private Const FillsInitCount As Integer = 4
  Private Const CellFormatsInitCount As Integer = 4

  ''' <summary>
  ''' Writes the fixed head of each collection. Fonts: 0 is the default, 1 is the header text.
  ''' Fills: 0 is none, 1 is gray125, 2 is the header background, 3 is the row background. Cell
  ''' formats: 0 is the default, 1 is the header centered, 2 is the header left, 3 is a row left.
  ''' </summary>
  Private Sub UpdateStandardValues(poStylesheet As Stylesheet, poDefaultStyles As DefaultGridStyles)
    With poStylesheet
      .Fonts = New Fonts()
      .Fonts.AppendChild(Of Font)(New Font())

      ' The header text uses the theme's column header color in full-theme mode and black
      ' otherwise.
      Dim loFontValue = New Font()
      If FullTheme Then
        loFontValue.Color = New Color With {.Rgb = OpenXMLUtil.GetColorHex(poDefaultStyles.ColumnHeader.ForeColor), .Indexed = 64}
      Else
        loFontValue.Color = New Color With {.Rgb = OpenXMLUtil.GetColorHex(System.Drawing.Color.Black), .Indexed = 64}
      End If
      .Fonts.AppendChild(Of Font)(loFontValue)

      .Fonts.Count = FontsInitCount

      .Fills = New Fills()

      ' Fill ids 0 and 1 hold the none and gray125 patterns that SpreadsheetML reserves for those
      ' positions, so the grid's own fills start at 2.
      .Fills.AppendChild(New Fill() With {.PatternFill = New PatternFill() With {.PatternType = PatternValues.None}})
      .Fills.AppendChild(New Fill() With {.PatternFill = New PatternFill() With {.PatternType = PatternValues.Gray125}})

      ' Fill 2 is the header background: the theme's column header color in full-theme mode, the
      ' system control color otherwise.
      Dim loFillPatternNeeded As New PatternFill() With {.PatternType = PatternValues.Solid}
      If FullTheme Then
        loFillPatternNeeded.ForegroundColor = New ForegroundColor With {.Rgb = OpenXMLUtil.GetColorHex(poDefaultStyles.ColumnHeader.BackColor), .Indexed = 64}
      Else
        loFillPatternNeeded.ForegroundColor = New ForegroundColor With {.Rgb = OpenXMLUtil.GetColorHex(SystemColors.Control), .Indexed = 64}
      End If
      loFillPatternNeeded.BackgroundColor = New BackgroundColor With {.Indexed = 64}
      .Fills.AppendChild(New Fill() With {.PatternFill = loFillPatternNeeded})

      ' Fill 3 is the ordinary row background, used only by base format 3.
      Dim loFillPatternOdd As New PatternFill() With {.PatternType = PatternValues.Solid}
      If FullTheme Then
        loFillPatternOdd.ForegroundColor = New ForegroundColor With {.Rgb = OpenXMLUtil.GetColorHex(poDefaultStyles.Row.BackColor), .Indexed = 64}
      Else
        loFillPatternOdd.ForegroundColor = New ForegroundColor With {.Rgb = OpenXMLUtil.GetColorHex(System.Drawing.Color.White), .Indexed = 64}
      End If
      loFillPatternOdd.BackgroundColor = New BackgroundColor With {.Indexed = 64}
      .Fills.AppendChild(New Fill() With {.PatternFill = loFillPatternOdd})

      ' Count is set from the constant rather than counted, so it is correct only while exactly
      ' four fills are appended above.
      .Fills.Count = FillsInitCount

      .Borders = New Borders()
      Dim loBorderStyle As BorderStyleValues = BorderStyleValues.None
      Dim loColor As New Color With {.Indexed = 64}

      .Borders.AppendChild(Of Border)(
                New Border() With {.LeftBorder = New LeftBorder(),
                                   .TopBorder = New TopBorder(),
                                   .RightBorder = New RightBorder(),
                                   .BottomBorder = New BottomBorder()})

      ' Border 1, with top and bottom style None, is the BorderId that every non-default cell
      ' format in this class uses.
      .Borders.AppendChild(Of Border)(
                New Border() With {.LeftBorder = New LeftBorder(),
                                   .RightBorder = New RightBorder(),
                                   .TopBorder = New TopBorder() With {.Style = loBorderStyle},
                                   .BottomBorder = New BottomBorder() With {.Style = loBorderStyle}})

      .Borders.Count = 2

      ' A single default cell style format, which FormatId 0 in every cell format refers to.
      .CellStyleFormats = New CellStyleFormats()
      .CellStyleFormats.AppendChild(Of CellFormat)(New CellFormat())
      .CellStyleFormats.Count = 1

      .CellFormats = New CellFormats()

      .CellFormats.AppendChild(Of CellFormat)(New CellFormat())
      ' Header formats 1 and 2 differ only in horizontal alignment. Both use font 1 and fill 2.
      .CellFormats.AppendChild(Of CellFormat)(
                New CellFormat() With {
                  .FormatId = 0,
                  .FontId = 1,
                  .BorderId = 1,
                  .FillId = 2,
                  .ApplyFont = True,
                  .ApplyFill = True,
                  .ApplyBorder = True}).AppendChild(Of Alignment)(
                New Alignment() With {
                  .Horizontal = HorizontalAlignmentValues.Center})
      .CellFormats.AppendChild(Of CellFormat)(
                New CellFormat() With {
                  .FormatId = 0,
                  .FontId = 1,
                  .BorderId = 1,
                  .FillId = 2,
                  .ApplyFont = True,
                  .ApplyFill = True,
                  .ApplyBorder = True}).AppendChild(Of Alignment)(
                New Alignment() With {
                  .Horizontal = HorizontalAlignmentValues.Left})
      ' Row format 3 uses fill 3 with ApplyFont False, so its cells keep font 0.
      .CellFormats.AppendChild(Of CellFormat)(
                New CellFormat() With {
                  .FormatId = 0,
                  .FontId = 0,
                  .BorderId = 1,
                  .FillId = 3,
                  .ApplyFont = False,
                  .ApplyFill = True,
                  .ApplyBorder = True}).AppendChild(Of Alignment)(
                New Alignment() With {
                  .Horizontal = HorizontalAlignmentValues.Left})

      .CellFormats.Count = CellFormatsInitCount
    End With
  End Sub

  ''' <summary>
  ''' With full theme off, every background becomes white. With it on, highlight and selection
  ''' backgrounds are replaced by the plain grid background, so a row's fill does not depend on
  ''' whether it was highlighted or selected. Any other color passes through unchanged.
  ''' </summary>
  Public Shared Function CheckBackcolor(backcolor As System.Drawing.Color, pblnFullTheme As Boolean) As System.Drawing.Color
    If Not pblnFullTheme Then
      Return System.Drawing.Color.White
    Else
      If backcolor.Equals(Theme.Instance.Styles.GridRowHighlightDisplay.BackColor) OrElse
         backcolor.Equals(Theme.Instance.Styles.GridRowSelectedDisplay.BackColor) Then
        Return Theme.Instance.Styles.GridDisplay.BackColor
      Else
        Return backcolor
      End If

    End If
  End Function


  ''' <summary>
  ''' The foreground counterpart: black when full theme is off, otherwise the color unchanged.
  ''' </summary>
  Public Shared Function CheckForecolor(forecolor As System.Drawing.Color, pblnFullTheme As Boolean) As System.Drawing.Color
    If Not pblnFullTheme Then
      Return System.Drawing.Color.Black
    Else
      Return forecolor
    End If
  End Function

  ''' <summary>
  ''' Adds entries for every visible column of one T4Grid row. A column whose display style is
  ''' Nothing adds nothing.
  ''' </summary>
  Private Sub AddRowStyle(poGrid As DALLEDEX.T4Grid.T4Grid, poStylesheet As Stylesheet, poGridRow As GridRow, pblnFullTheme As Boolean)
    For Each loColumn In poGrid.Columns
      If loColumn.Visible Then
        Dim loStyle = poGridRow.GetCellDisplayStyle(loColumn)
        If loStyle IsNot Nothing Then
          Dim cellFill As Fill = Nothing

          ' Uses the FullTheme field rather than the parameter. The constructor sets both to the
          ' same value.
          Dim lifg As System.Drawing.Color = CheckForecolor(loStyle.ForeColor, FullTheme)
          Dim libg As System.Drawing.Color = CheckBackcolor(loStyle.BackColor, FullTheme)

          Dim liFontIndex As Integer
          If Not moFontIndex.TryGetValue(lifg.ToArgb, liFontIndex) Then
            Dim loFontValue = New Font()
            loFontValue.Color = New Color With {.Rgb = OpenXMLUtil.GetColorHex(lifg), .Indexed = 64}
            poStylesheet.Fonts.AppendChild(Of Font)(loFontValue)
            ' The index is taken before the cache grows. With two base fonts and an empty cache,
            ' the first new color gets 2, the position it was just appended at.
            liFontIndex = FontsInitCount + moFontIndex.Count
            moFontIndex(lifg.ToArgb) = liFontIndex
            poStylesheet.Fonts.Count = CUInt(FontsInitCount + moFontIndex.Count)
          End If

          Dim liFillIndex As Integer = 0
          If Not moFillIndex.TryGetValue(libg.ToArgb, liFillIndex) Then
            Dim loFillPatternNeeded = New PatternFill With {.PatternType = PatternValues.Solid,
                                                            .ForegroundColor = New ForegroundColor With {.Rgb = HexBinaryValue.FromString(OpenXMLUtil.GetColorHex(libg)), .Indexed = 64},
                                                            .BackgroundColor = New BackgroundColor With {.Indexed = 64}}

            poStylesheet.Fills.AppendChild(Of Fill)(New Fill With {.PatternFill = loFillPatternNeeded})
            ' Same scheme with four base fills: the first new background gets 4, the next 5.
            liFillIndex = FillsInitCount + moFillIndex.Count
            moFillIndex(libg.ToArgb) = liFillIndex
            poStylesheet.Fills.Count = CUInt(FillsInitCount + moFillIndex.Count)
          End If

          Dim loColors As Tuple(Of Integer, Integer, TextAlignment)

          ' The column's own alignment is used only to test whether this color pair is known. When
          ' it is not, formats for all three alignments are appended together, so later lookups
          ' with any of them hit.
          loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, OpenXMLUtil.GetSimpleColAlignment(loColumn))

          If Not moCellStyleIndexByColors.ContainsKey(loColors) Then
            loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, TextAlignment.Left)
            poStylesheet.CellFormats.AppendChild(Of CellFormat)(
              New CellFormat() With {.FormatId = 0,
                                     .FontId = CUInt(liFontIndex),
                                     .BorderId = 1,
                                     .FillId = CUInt(liFillIndex),
                                     .ApplyFill = True,
                                     .ApplyBorder = True}).AppendChild(Of Alignment)(
                                      New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left})
            ' Each assignment grows the dictionary by one, keeping indexes in step with the
            ' appended formats. The first pair's Left, Right and Center get 4, 5 and 6; the next
            ' pair's get 7, 8 and 9.
            moCellStyleIndexByColors(loColors) = CellFormatsInitCount + moCellStyleIndexByColors.Count

            loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, TextAlignment.Right)
            poStylesheet.CellFormats.AppendChild(Of CellFormat)(
              New CellFormat() With {.FormatId = 0,
                                     .FontId = CUInt(liFontIndex),
                                     .BorderId = 1,
                                     .FillId = CUInt(liFillIndex),
                                     .ApplyFill = True,
                                     .ApplyBorder = True}).AppendChild(Of Alignment)(
                                      New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right})
            moCellStyleIndexByColors(loColors) = CellFormatsInitCount + moCellStyleIndexByColors.Count

            loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, TextAlignment.Center)
            poStylesheet.CellFormats.AppendChild(Of CellFormat)(
              New CellFormat() With {.FormatId = 0,
                                     .FontId = CUInt(liFontIndex),
                                     .BorderId = 1,
                                     .FillId = CUInt(liFillIndex),
                                     .ApplyFill = True,
                                     .ApplyBorder = True}).AppendChild(Of Alignment)(
                                      New Alignment() With {.Horizontal = HorizontalAlignmentValues.Center})
            moCellStyleIndexByColors(loColors) = CellFormatsInitCount + moCellStyleIndexByColors.Count

            ' Count is raised by three from its current value, which UpdateStandardValues set to
            ' 4.
            poStylesheet.CellFormats.Count = CUInt(poStylesheet.CellFormats.Count.Value + 3)
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Same scheme as the T4Grid overload, for one StackedPerfGrid row. Filtered rows add nothing,
  ''' and colors are normalized with the passed flag.
  ''' </summary>
  Private Sub AddRowStyle(poGrid As StackedPerfGrid, poStylesheet As Stylesheet, poViewRow As StackedGridViewRow, piLevel As Integer, pblnFullTheme As Boolean)
    If Not poViewRow.IsFiltered Then
      For Each loColumn In poGrid.GetColumns(0)
        If loColumn.Visible Then
          Dim loStyle = poViewRow.GetCellStyle(loColumn)
          If loStyle IsNot Nothing Then
            Dim cellFill As Fill = Nothing

            Dim lifg As System.Drawing.Color = CheckForecolor(loStyle.ForeColor, pblnFullTheme)
            Dim libg As System.Drawing.Color = CheckBackcolor(loStyle.BackColor, pblnFullTheme)

            Dim liFontIndex As Integer
            If Not moFontIndex.TryGetValue(lifg.ToArgb, liFontIndex) Then
              Dim loFontValue = New Font()
              loFontValue.Color = New Color With {.Rgb = OpenXMLUtil.GetColorHex(lifg), .Indexed = 64}
              poStylesheet.Fonts.AppendChild(Of Font)(loFontValue)
              liFontIndex = FontsInitCount + moFontIndex.Count
              moFontIndex(lifg.ToArgb) = liFontIndex
              poStylesheet.Fonts.Count = CUInt(FontsInitCount + moFontIndex.Count)
            End If

            Dim liFillIndex As Integer = 0
            If Not moFillIndex.TryGetValue(libg.ToArgb, liFillIndex) Then
              Dim loFillPatternNeeded = New PatternFill With {.PatternType = PatternValues.Solid,
                                                              .ForegroundColor = New ForegroundColor With {.Rgb = HexBinaryValue.FromString(OpenXMLUtil.GetColorHex(libg)), .Indexed = 64},
                                                              .BackgroundColor = New BackgroundColor With {.Indexed = 64}}

              poStylesheet.Fills.AppendChild(Of Fill)(New Fill With {.PatternFill = loFillPatternNeeded})
              liFillIndex = FillsInitCount + moFillIndex.Count
              moFillIndex(libg.ToArgb) = liFillIndex
              poStylesheet.Fills.Count = CUInt(FillsInitCount + moFillIndex.Count)
            End If

            Dim loColors As Tuple(Of Integer, Integer, TextAlignment)
            loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, OpenXMLUtil.GetSimpleColAlignment(loColumn))

            ' Mirrors the T4Grid overload. A new color pair appends Left, Right and Center formats
            ' in that order, indexed from CellFormatsInitCount plus the cache size.
            If Not moCellStyleIndexByColors.ContainsKey(loColors) Then
              loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, TextAlignment.Left)
              poStylesheet.CellFormats.AppendChild(Of CellFormat)(
                New CellFormat() With {.FormatId = 0,
                                       .FontId = CUInt(liFontIndex),
                                       .BorderId = 1,
                                       .FillId = CUInt(liFillIndex),
                                       .ApplyFill = True,
                                       .ApplyBorder = True}).AppendChild(Of Alignment)(
                                        New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left})
              moCellStyleIndexByColors(loColors) = CellFormatsInitCount + moCellStyleIndexByColors.Count

              loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, TextAlignment.Right)
              poStylesheet.CellFormats.AppendChild(Of CellFormat)(
                New CellFormat() With {.FormatId = 0,
                                       .FontId = CUInt(liFontIndex),
                                       .BorderId = 1,
                                       .FillId = CUInt(liFillIndex),
                                       .ApplyFill = True,
                                       .ApplyBorder = True}).AppendChild(Of Alignment)(
                                        New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right})
              moCellStyleIndexByColors(loColors) = CellFormatsInitCount + moCellStyleIndexByColors.Count

              loColors = New Tuple(Of Integer, Integer, TextAlignment)(lifg.ToArgb, libg.ToArgb, TextAlignment.Center)
              poStylesheet.CellFormats.AppendChild(Of CellFormat)(
                New CellFormat() With {.FormatId = 0,
                                       .FontId = CUInt(liFontIndex),
                                       .BorderId = 1,
                                       .FillId = CUInt(liFillIndex),
                                       .ApplyFill = True,
                                       .ApplyBorder = True}).AppendChild(Of Alignment)(
                                        New Alignment() With {.Horizontal = HorizontalAlignmentValues.Center})
              moCellStyleIndexByColors(loColors) = CellFormatsInitCount + moCellStyleIndexByColors.Count

              poStylesheet.CellFormats.Count = CUInt(poStylesheet.CellFormats.Count.Value + 3)
            End If
          End If
        End If
      Next
    End If
  End Sub

#End Region

End Class
