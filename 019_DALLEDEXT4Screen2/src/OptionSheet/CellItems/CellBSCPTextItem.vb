' Draws an option-sheet header cell that pairs a description string with an optional call/put
' marker, with the description coloured by the buy or sell side. Both constructors hand off to
' Init, which stores the settings and builds two fonts scaled by the shared option-sheet zoom.
' PreferedSize rebuilds those fonts when the zoom has changed and answers the grid's best-fit row
' and column events. OnCustomPaint delegates to PaintCell. PreferedSize and PaintCell both branch
' on the configured layout (horizontal or vertical) and both size the call/put strip from the
' larger of the C and P measurements, and Dispose releases the fonts.
Namespace OptionSheet.CellItems

    ''' <summary>
    ''' A cell for buy sell call put text
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class CellBSCPTextItem

        Inherits SheetCellItem
        Implements IDisposable

        ''' <summary>
        ''' Call or put kind. Undefined gives no marker text, and together with meBuySell it decides
        ''' whether a call/put strip is measured and drawn at all.
        ''' </summary>
        Private meCallPut As DALLEDEX.OptionsMath.CallPutType
        ''' <summary>
        ''' The side picks the description text colour in PaintCell: Buy uses the theme's bid back
        ''' colour, Sell the offer back colour, and any other value silver.
        ''' </summary>
        Private meBuySell As DALLEDEX.BuySell
        ''' <summary>
        ''' Resource text for C or P, set once in Init. It stays empty for Undefined.
        ''' </summary>
        Private msCallPutText As String = ""

        ''' <summary>
        ''' Supplies Layout, which switches both measuring and painting between the horizontal and
        ''' vertical arrangements.
        ''' </summary>
        Private moConfig As Config.SheetConfig
        ''' <summary>
        ''' Description font and its bold call/put counterpart, both 8 points times the zoom (zoom
        ''' 1.5 gives 12 points). This instance creates, replaces and disposes them.
        ''' </summary>
        Private moFont As Font
        Private moCallPutFont As Font
        ''' <summary>
        ''' Zoom the current fonts were built for. PreferedSize compares it with the shared setting
        ''' to decide when to rebuild them.
        ''' </summary>
        Private mdblLastZoom As Double = 1.0
        ''' <summary>
        ''' Separator cells get the separator back colour for both foreground and background in
        ''' OnCustomizeDisplayStyle.
        ''' </summary>
        Private mblnIsSeparator As Boolean = False
        ''' <summary>
        ''' Alternative description texts. The shared header Descriptions setting selects one of
        ''' them through GetDescriptionText.
        ''' </summary>
        Private msDescriptions As String()

        Private mbIsDisposed As Boolean = False
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poConfig As Config.SheetConfig, ByVal descriptions As String(), ByVal callput As DALLEDEX.OptionsMath.CallPutType, _
                        ByVal buysell As DALLEDEX.BuySell, ByVal row As Integer, ByVal col As Integer)
            MyBase.New(grid, row, col)
            Init(poConfig, descriptions, callput, buysell)
        End Sub
        ''' <summary>
        ''' Same as the first constructor, but also sets the separator flag.
        ''' </summary>
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poConfig As Config.SheetConfig, ByVal descriptions As String(), ByVal callput As DALLEDEX.OptionsMath.CallPutType, _
                        ByVal buysell As DALLEDEX.BuySell, ByVal row As Integer, ByVal col As Integer, ByVal isseparator As Boolean)
            MyBase.New(grid, row, col)
            Me.mblnIsSeparator = isseparator
            Init(poConfig, descriptions, callput, buysell)
        End Sub
        Private Sub Init(ByVal poConfig As Config.SheetConfig, ByVal descriptions As String(), ByVal callput As DALLEDEX.OptionsMath.CallPutType, _
                        ByVal buysell As DALLEDEX.BuySell)
            Try

                ' A null argument raises an exception inside the Try, so the Catch below only
                ' traces it. Construction still completes, and the fields not yet assigned keep
                ' their defaults.
                If descriptions Is Nothing Then
                    Throw New Exception("CellBSCPTextItem::New descriptions() cannot be nothing")
                End If
                If poConfig Is Nothing Then
                    Throw New Exception("CellBSCPTextItem::New poConfig cannot be nothing")
                End If

                Me.meCallPut = callput
                Me.meBuySell = buysell
                Me.moConfig = poConfig
                Me.msDescriptions = descriptions

                ' Recording the current zoom here means the first PreferedSize call does not
                ' rebuild the fonts just created.
                Me.mdblLastZoom = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom

                moFont = New Font("MS Sans Serif", CSng(8 * mdblLastZoom))
                moCallPutFont = New Font("MS Sans Serif", CSng(8 * mdblLastZoom), FontStyle.Bold)

                ' Undefined leaves msCallPutText empty, Call_ loads the C resource, and every
                ' other value loads the P resource.
                If Me.meCallPut = DALLEDEX.OptionsMath.CallPutType.Undefined Then

                ElseIf Me.meCallPut = DALLEDEX.OptionsMath.CallPutType.Call_ Then
                    msCallPutText = ResourceManager.GetResourceString(Me.GetType, "C")
                Else
                    msCallPutText = ResourceManager.GetResourceString(Me.GetType, "P")
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub OnCustomizeDisplayStyle(grid As T4Grid.T4Grid, e As T4Grid.CustomCellStyleEventArgs)
            MyBase.OnCustomizeDisplayStyle(grid, e)
            Dim mdblLastZoom As Double = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
            Dim cs As T4Grid.Style = e.Style
            ' For a separator the foreground equals the background colour, so any grid-drawn text
            ' blends into the fill.
            If Me.mblnIsSeparator = True Then
                cs.BackColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SeperatorDisplay.BackColor
                cs.ForeColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SeperatorDisplay.BackColor
            Else
                cs.BackColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.LabelFormat.BackColor
                cs.ForeColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.LabelFormat.FontColor
            End If
            cs = Nothing
        End Sub

        Public ReadOnly Property Descriptions() As String()
            Get
                Return Me.msDescriptions
            End Get
        End Property
        Public ReadOnly Property BuySell() As DALLEDEX.BuySell
            Get
                Return Me.meBuySell
            End Get
        End Property
        Public ReadOnly Property CallPut() As DALLEDEX.OptionsMath.CallPutType
            Get
                Return Me.meCallPut
            End Get
        End Property
        ''' <summary>
        ''' Measures with a Graphics created from the grid control and only ever raises BestHeight,
        ''' so a taller cell elsewhere in the row still wins.
        ''' </summary>
        Public Overrides Sub OnCustomBestFitRow(grid As T4Grid.T4Grid, e As T4Grid.CustomBestFitRowHeightEventArgs)
            If Not mbIsDisposed Then
                Using g As Graphics = CType(e.Grid, Control).CreateGraphics()
                    e.BestHeight = Math.Max(e.BestHeight, PreferedSize(g, e.Grid.DefaultGridStyles.Grid).Height)
                    e.Handled = True
                End Using
            End If
        End Sub
        ''' <summary>
        ''' Same as the row handler, but keeps the larger of the current best width and this cell's
        ''' preferred width.
        ''' </summary>
        Public Overrides Sub OnCustomBestFitColumn(grid As T4Grid.T4Grid, e As T4Grid.CustomBestFitColumnWidthEventArgs)
            If Not mbIsDisposed Then
                Using g As Graphics = CType(e.Grid, Control).CreateGraphics()
                    e.BestWidth = Math.Max(e.BestWidth, PreferedSize(g, e.Grid.DefaultGridStyles.Grid).Width)
                    e.Handled = True
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Returns the margins plus the description and call/put sizes for the current layout. It
        ''' returns 5x5 when disposed, when g or style is null, or when anything throws, because the
        ''' Catch traces and falls through to the return.
        ''' </summary>
        Public Function PreferedSize(ByVal g As Graphics, ByVal style As T4Grid.Style) As Size
            Dim szPrefered As New Size(5, 5)
            Try
                If mbIsDisposed Then
                    Return szPrefered
                End If
                If g Is Nothing OrElse style Is Nothing Then
                    Return szPrefered
                End If

                ' If the zoom has changed since the fonts were built, both fonts are disposed and
                ' recreated, so later measuring and painting use the new point size.
                If Me.mdblLastZoom <> DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom Then
                    Me.mdblLastZoom = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
                    If moFont IsNot Nothing Then moFont.Dispose()
                    If moCallPutFont IsNot Nothing Then moCallPutFont.Dispose()
                    moFont = New Font("MS Sans Serif", CSng(8 * mdblLastZoom))
                    moCallPutFont = New Font("MS Sans Serif", CSng(8 * mdblLastZoom), FontStyle.Bold)
                End If


                Using sf As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel

                    Dim bc As Integer = 0
                    Dim llCPTextFirstColWidth As Integer = 0

                    'Dynamic Values

                    Dim szCallPut As Size
                    ' When both call/put and buy/sell are noneselected, szCallPut stays 0x0 and
                    ' adds nothing to either dimension.
                    If Me.meCallPut <> DALLEDEX.OptionsMath.CallPutType.noneselected OrElse Me.meBuySell <> DALLEDEX.BuySell.noneselected Then
                        Dim txtC As SizeF = g.MeasureString(ResourceManager.GetResourceString(Me.GetType, "C"), moCallPutFont, New Point(0, 0), sf)
                        Dim txtP As SizeF = g.MeasureString(ResourceManager.GetResourceString(Me.GetType, "P"), moCallPutFont, New Point(0, 0), sf)
                        ' Calls and puts reserve the same space because the strip takes the larger
                        ' of the C and P sizes, rounded half away from zero. For example, 9.5x13.2
                        ' and 7.0x12.6 give 10x13.
                        szCallPut = New Size(CInt(Math.Round(Math.Max(txtC.Width, txtP.Width), 0, MidpointRounding.AwayFromZero)), CInt(Math.Round(Math.Max(txtC.Height, txtP.Height), 0, MidpointRounding.AwayFromZero)))
                    End If
                    Dim text As String = Me.GetDescriptionText
                    ' In vertical layout the description is measured as vertical text, the same
                    ' direction PaintCell draws it in.
                    If Me.moConfig.Layout = DALLEDEX.T4Screen2.modOptions.OptionSheetLayoutType.Vertical Then
                        sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.DirectionVertical
                    End If
                    Dim TextF As SizeF = g.MeasureString(text, moFont, New Point(0, 0), sf)
                    Dim szDisplayText As New Size(CInt(Math.Round(TextF.Width, 0, MidpointRounding.AwayFromZero)), CInt(Math.Round(TextF.Height, 0, MidpointRounding.AwayFromZero)))

                    ' Vertical layout stacks the strip and the text, so heights add and the width
                    ' is the larger of the two. Horizontal layout puts them side by side. Example:
                    ' margins of 2 on every side, a 10x13 strip and 40x13 text in horizontal
                    ' layout give 2+2+10+40 = 54 wide and 2+2+13 = 17 high.
                    If Me.moConfig.Layout = DALLEDEX.T4Screen2.modOptions.OptionSheetLayoutType.Vertical Then
                        szPrefered = New Size(style.MarginLeft + style.MarginRight + _
                                              Math.Max(szCallPut.Width, szDisplayText.Width), _
                                              style.MarginTop + style.MarginBottom + _
                                              szCallPut.Height + szDisplayText.Height)
                    Else
                        szPrefered = New Size(style.MarginLeft + style.MarginRight + _
                                              szCallPut.Width + szDisplayText.Width, _
                                              style.MarginTop + style.MarginBottom + _
                                              Math.Max(szCallPut.Height, szDisplayText.Height))
                    End If
                End Using

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return szPrefered
        End Function
        ''' <summary>
        ''' Subtracts one from the setting's numeric value and clamps the result into the array
        ''' bounds. With three descriptions, value 1 gives index 0, value 5 gives 2, and value 0
        ''' gives 0. An empty array still yields index -1 and throws, which the Catch blocks in
        ''' PreferedSize and PaintCell trace.
        ''' </summary>
        Private Function GetDescriptionText() As String

            Dim nDesType As DALLEDEX.T4Screen2.modOptions.SheetHeadersDescriptionType = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.Descriptions
            Return Me.msDescriptions(Math.Min(Me.msDescriptions.GetUpperBound(0), Math.Max(Me.msDescriptions.GetLowerBound(0), CInt(nDesType) - 1)))
        End Function
        ''' <summary>
        ''' Runs only for unbuffered draws, in this order: background first, then the strip and
        ''' text, then the borders on top. Handled is set whether or not painting threw.
        ''' </summary>
        Public Overrides Sub OnCustomPaint(grid As T4Grid.T4Grid, e As T4Grid.CustomDrawGridCellEventArgs)
            If Not e.IsBuffered Then
                Try
                    e.DrawCellBackground()
                    Me.PaintCell(e.Graphics, e.BoundingRect, e.Style.BackColor)
                    MyBase.PaintCellBorders(e.Graphics, e.BoundingRect, e.Style.BackColor, T4Grid.Matrix.BorderSide.All)
                Catch ex As Exception
                    Tracing.ErrorTrace("CellBSCPTextItem.OnCustomPaint(), Error: {0}", ex)
                End Try
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Draws the strip and description inside the given rectangle using the current header
        ''' settings CallPutAfterDescription and DescriptionCallPutColorBar. A null Graphics draws
        ''' nothing.
        ''' </summary>
        Public Sub PaintCell(ByVal g As Graphics, ByVal boundingrect As Rectangle, ByVal backcolor As Color)
            Dim mlngCallPutWidth As Integer = 0

            Try
                If g Is Nothing Then
                    Exit Sub
                End If

                Dim rectdescname As Rectangle = New Rectangle
                Dim CallPutBuySellColor As Color
                Dim descriptionsbuysellcolor As Color
                Dim CallPutColor As Color

                'Retrieve the current display settings
                Dim mblnCallPutAfterDes As Boolean = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.CallPutAfterDescription
                Dim mblnDesCallPutColorBar As Boolean = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.DescriptionCallPutColorBar
                Dim descriptiontext As String = Me.GetDescriptionText()

                ' The description text is drawn with CallPutBuySellBrush: the bid colour for Buy,
                ' the offer colour for Sell, and silver for any other side.
                If Me.meBuySell = DALLEDEX.BuySell.Buy Then
                    CallPutBuySellColor = DALLEDEX.APIPlus.Theme.Instance.Styles.BidDisplay.BackColor
                    descriptionsbuysellcolor = DALLEDEX.APIPlus.Theme.Instance.Styles.BidDisplay.BackColor
                ElseIf Me.meBuySell = DALLEDEX.BuySell.Sell Then
                    CallPutBuySellColor = DALLEDEX.APIPlus.Theme.Instance.Styles.OfferDisplay.BackColor
                    descriptionsbuysellcolor = DALLEDEX.APIPlus.Theme.Instance.Styles.OfferDisplay.BackColor
                Else
                    CallPutBuySellColor = Color.Silver
                    descriptionsbuysellcolor = backcolor
                End If


                ' Call and Put get fixed greys for the strip or the marker letter. Other values
                ' reuse the cell back colour, which makes a colour bar blend into the background.
                If Me.meCallPut = DALLEDEX.OptionsMath.CallPutType.Call_ Then
                    CallPutColor = Color.Gainsboro
                ElseIf Me.meCallPut = DALLEDEX.OptionsMath.CallPutType.Put Then
                    CallPutColor = Color.Gray
                Else
                    CallPutColor = backcolor
                End If

                Using sf As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)

                    Using descriptionsBrush As New SolidBrush(descriptionsbuysellcolor)
                        Using CallPutBuySellBrush As New SolidBrush(CallPutBuySellColor)
                            Using CallPutColorBrush As New SolidBrush(CallPutColor)

                                ' A layout that is neither Horizontal nor Vertical leaves the cell
                                ' with only its background and borders.
                                If Me.moConfig.Layout = DALLEDEX.T4Screen2.modOptions.OptionSheetLayoutType.Horizontal Then

                                    sf.Alignment = StringAlignment.Center
                                    sf.LineAlignment = StringAlignment.Center

                                    ' The strip is as wide as the wider of C and P. It sits at the
                                    ' right edge when the call/put goes after the description,
                                    ' otherwise at the left. The colour-bar setting fills the
                                    ' strip instead of writing the letter.
                                    If Me.meCallPut <> DALLEDEX.OptionsMath.CallPutType.noneselected OrElse Me.meBuySell <> DALLEDEX.BuySell.noneselected Then

                                        Dim txtC As SizeF = g.MeasureString(ResourceManager.GetResourceString(Me.GetType, "C"), moCallPutFont)
                                        Dim txtP As SizeF = g.MeasureString(ResourceManager.GetResourceString(Me.GetType, "P"), moCallPutFont)
                                        mlngCallPutWidth = CInt(Math.Round(Math.Max(txtC.Width, txtP.Width), 0, MidpointRounding.AwayFromZero))

                                        If mblnCallPutAfterDes Then
                                            rectdescname = New Rectangle(boundingrect.Right - mlngCallPutWidth, boundingrect.Top, mlngCallPutWidth, boundingrect.Height)
                                        Else
                                            rectdescname = New Rectangle(boundingrect.Left, boundingrect.Top, mlngCallPutWidth, boundingrect.Height)
                                        End If
                                        If mblnDesCallPutColorBar = True Then
                                            g.FillRectangle(CallPutColorBrush, rectdescname)
                                        Else
                                            g.DrawString(msCallPutText, moCallPutFont, CallPutColorBrush, rectdescname, sf)
                                        End If
                                    End If

                                    ' An empty rectdescname means no strip was laid out, so the
                                    ' description is centred in the whole cell.
                                    If rectdescname.IsEmpty Then
                                        g.DrawString(descriptiontext, moFont, CallPutBuySellBrush, boundingrect, sf)
                                    Else
                                        ' Example: a cell at x=0, 100 wide, with a 12-wide strip.
                                        ' After-description puts the strip at 88..100 and the text
                                        ' in 0..88. Otherwise the strip is 0..12 and the text
                                        ' starts at 13 with width 88.
                                        If mblnCallPutAfterDes Then
                                            'descriptions first col
                                            Dim rectdes As New Rectangle(boundingrect.Left, boundingrect.Top, boundingrect.Width - mlngCallPutWidth, boundingrect.Height)
                                            g.DrawString(descriptiontext, moFont, CallPutBuySellBrush, rectdes, sf)
                                        Else
                                            Dim rectdes As New Rectangle(boundingrect.Left + mlngCallPutWidth + 1, boundingrect.Top, boundingrect.Width - mlngCallPutWidth, boundingrect.Height)
                                            g.DrawString(descriptiontext, moFont, CallPutBuySellBrush, rectdes, sf)
                                        End If
                                    End If

                                ElseIf Me.moConfig.Layout = DALLEDEX.T4Screen2.modOptions.OptionSheetLayoutType.Vertical Then

                                    sf.Alignment = StringAlignment.Center
                                    sf.LineAlignment = StringAlignment.Center

                                    ' The vertical strip spans the full cell width and is as tall
                                    ' as the taller of C and P. It sits at the bottom when it goes
                                    ' after the description, otherwise at the top.
                                    If Me.meCallPut <> DALLEDEX.OptionsMath.CallPutType.noneselected OrElse Me.meBuySell <> DALLEDEX.BuySell.noneselected Then
                                        Dim Callsize As SizeF = g.MeasureString(ResourceManager.GetResourceString(Me.GetType, "C"), moCallPutFont)
                                        Dim putsize As SizeF = g.MeasureString(ResourceManager.GetResourceString(Me.GetType, "P"), moCallPutFont)
                                        Dim llCPHeight As Integer = CInt(Math.Round(Math.Max(Callsize.Height, putsize.Height), 0, MidpointRounding.AwayFromZero))

                                        If mblnCallPutAfterDes Then
                                            rectdescname = New Rectangle(boundingrect.Left, boundingrect.Y + boundingrect.Height - llCPHeight, boundingrect.Width, llCPHeight)
                                        Else
                                            rectdescname = New Rectangle(boundingrect.Left, boundingrect.Top, boundingrect.Width, llCPHeight)
                                        End If

                                        If mblnDesCallPutColorBar Then
                                            g.FillRectangle(CallPutColorBrush, rectdescname)
                                        Else
                                            Dim sf2 As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
                                            sf2.LineAlignment = StringAlignment.Center
                                            g.DrawString(Me.msCallPutText, Me.moCallPutFont, CallPutColorBrush, rectdescname, sf)
                                            sf2.Dispose()
                                        End If
                                    End If

                                    ' Vertical direction is added only after the call/put text is
                                    ' drawn, so the marker stays upright while the description
                                    ' runs vertically.
                                    sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.DirectionVertical

                                    If rectdescname.IsEmpty Then
                                        g.DrawString(descriptiontext, moFont, CallPutBuySellBrush, boundingrect, sf)
                                    Else
                                        Dim mrect As Rectangle
                                        ' The description takes the remaining height. With a cell
                                        ' 80 high at y=0 and a 13-high strip, after-description
                                        ' gives 0..67 and before gives 13..80.
                                        If mblnCallPutAfterDes Then
                                            mrect = New Rectangle(boundingrect.X, boundingrect.Y, boundingrect.Width, boundingrect.Height - rectdescname.Height)
                                        Else
                                            mrect = New Rectangle(boundingrect.X, boundingrect.Y + rectdescname.Height, boundingrect.Width, boundingrect.Height - rectdescname.Height)
                                        End If
                                        g.DrawString(descriptiontext, moFont, CallPutBuySellBrush, mrect, sf)
                                    End If
                                End If
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try


        End Sub

        ''' <summary>
        ''' This sets the flag and releases the two fonts. Afterwards PreferedSize returns 5x5 and the best-fit handlers
        ''' leave the event untouched.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                mbIsDisposed = True
                If moFont IsNot Nothing Then moFont.Dispose()
                If moCallPutFont IsNot Nothing Then moCallPutFont.Dispose()
            End If
        End Sub
    End Class
End Namespace
