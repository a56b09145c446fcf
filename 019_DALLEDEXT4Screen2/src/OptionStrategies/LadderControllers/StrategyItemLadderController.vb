' Drives a market ladder for one strategy leg. It adds a Theo column, highlights the price row
' nearest the leg's theoretical value, and writes theo, delta and vega text into the Theo column
' on that row and the rows one increment either side. Init binds the ContractPosition, whose
' StrategyItemCalculationUpdate event recomputes the texts and highlight rows into shared fields
' and signals the ladder on any change. OnHasUpdate compares those fields against per-price caches
' to report changed cells, and OnPaintLadderCell draws from the same fields. OnBestFitColumn sizes
' the Theo column from the texts, and clicking the column recenters on the highlight.
Imports DALLEDEX.T4Controls.MarketLadder
Imports DALLEDEX.OptionsMath.Util

Imports DALLEDEX.T4Screen2.Settings

Namespace OptionStrategies.LadderControllers
    Public Class StrategyItemLadderController
        Inherits LadderController

        ''' <summary>
        ''' Price row nearest the theo. It gets the purple border and optional dog ear, and anchors
        ''' the other three highlight rows.
        ''' </summary>
        Private mCurrentPriceHighlight As Price? = Nothing
        Private mCurrentTheoHighlight As Price? = Nothing
        ''' <summary>
        ''' The price one increment higher and the price one increment lower than the theo row,
        ''' holding the delta and vega texts respectively.
        ''' </summary>
        Private mCurrentDeltaHighlight As Price? = Nothing
        Private mCurrentVegaHighlight As Price? = Nothing
        ''' <summary>
        ''' Declared WithEvents so the Handles clause below runs whenever this position raises
        ''' StrategyItemCalculationUpdate; assigning it in Init binds that handler.
        ''' </summary>
        Private WithEvents mContractPosition As ContractPosition
        Private msTheo As String
        Private msDelta As String
        Private msVega As String
        ''' <summary>
        ''' Set when the theo does not sit exactly on a ladder price; the location says whether the
        ''' true theo lies above or below the highlighted row.
        ''' </summary>
        Private mbDogEar As Boolean = False
        Private meDogEarLocation As DogEarLocation
        ''' <summary>
        ''' Shared by every instance and created once in the shared constructor.
        ''' </summary>
        Private Shared ReadOnly moPriceHighlightPen As Pen

        ''' <summary>
        ''' Per-price record of the last reported cell state, used by OnHasUpdate to report only
        ''' cells whose look changed. Rows without special content have no entry.
        ''' </summary>
        Private mPriceColumnPaintUpdates As Dictionary(Of Double, String) = New Dictionary(Of Double, String)
        Private mTheoColumnUpdates As Dictionary(Of Double, String) = New Dictionary(Of Double, String)

        Shared Sub New()
            ' Inset alignment keeps the 2-pixel border inside the cell bounds.
            moPriceHighlightPen = New Pen(Color.Purple, 2)
            moPriceHighlightPen.Alignment = Drawing.Drawing2D.PenAlignment.Inset
        End Sub

        Public Sub New(ByVal ladder As LadderDisplay)
            MyBase.New(ladder)
        End Sub

        Public Sub Init(ByVal contractposition As ContractPosition)
            mContractPosition = contractposition
            ' Only option contracts are calculated immediately; later recalculations arrive
            ' through the event handler.
            If mContractPosition.Contract.ContractType.GetFutureOption = OptionsMath.FutureOptionType.Option Then
                ContractPosition_StrategyItemCalculation()
            End If
        End Sub

        Public Overrides ReadOnly Property ID() As String
            Get
                ' The runtime type name serves as this controller's identifier.
                Return Me.GetType.Name
            End Get
        End Property

        Public Overrides Sub OnDeInitialize()
            ' Removes the column added in OnInitialize.
            Me.RemoveColumn(CustomColumnID.Theo)
        End Sub

        Public Overrides Sub OnInitialize()
            Me.AddColumn(CustomColumnID.Theo, "Theo", 10, 65, True, Control.DefaultBackColor)
        End Sub

        ''' <summary>
        ''' Claims the standard price column and the Theo column; every other column is left to the
        ''' ladder.
        ''' </summary>
        Public Overrides Function OnWillCustomizeColumn(ByVal colType As ColumnType, ByVal colID As String) As Boolean
            If colType = ColumnType.Price Then
                Return True
            ElseIf (colType = ColumnType.CustomPrice) AndAlso (colID = CustomColumnID.Theo) Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Function OnWillCustomizeColumnHeader(ByVal colType As ColumnType, ByVal colID As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns True when a cell's custom look differs from what was last reported for that
        ''' price. It updates the cache in the same step, so a second call with unchanged state
        ''' returns False.
        ''' </summary>
        Public Overrides Function OnHasUpdate(ByVal colType As ColumnType, ByVal colID As String, ByVal rowDepth As LadderRowData) As Boolean
            If colType = ColumnType.Price Then
                'check if painted background for the cell has changed
                Dim sNewColumnText As String = ""

                If rowDepth.Price.Equals(mCurrentPriceHighlight) Then
                    ' Encodes the dog-ear state, e.g. "True_Top", so a change in the dog ear alone
                    ' also counts as an update.
                    sNewColumnText = String.Format("{0}_{1}", mbDogEar, meDogEarLocation)
                End If

                Dim sOriginColumnText As String = ""
                If mPriceColumnPaintUpdates.ContainsKey(rowDepth.Price.Value) Then
                    sOriginColumnText = mPriceColumnPaintUpdates(rowDepth.Price.Value)
                End If
                ' Example: when the highlight moves from 2.35 to 2.40, row 2.35 now yields empty
                ' text against its cached entry and is removed, while row 2.40 gains an entry;
                ' both return True.
                If sNewColumnText <> sOriginColumnText Then
                    If sNewColumnText <> "" Then
                        mPriceColumnPaintUpdates(rowDepth.Price.Value) = sNewColumnText
                    Else
                        mPriceColumnPaintUpdates.Remove(rowDepth.Price.Value)
                    End If
                    Return True
                End If
            ElseIf (colType = ColumnType.CustomPrice) AndAlso (colID = CustomColumnID.Theo) Then
                'check if formatted in Theo-Delta-Vega format for this cell has changed
                Dim sNewColumnText As String = ""

                ' Same check for the Theo column, keyed on the text shown. When rows coincide,
                ' theo wins over delta and delta over vega.
                If rowDepth.Price.Equals(mCurrentTheoHighlight) Then
                    'theo
                    sNewColumnText = msTheo
                ElseIf rowDepth.Price.Equals(mCurrentDeltaHighlight) Then
                    'delta
                    sNewColumnText = msDelta
                ElseIf rowDepth.Price.Equals(mCurrentVegaHighlight) Then
                    'vega
                    sNewColumnText = msVega
                End If

                Dim sOriginColumnText As String = ""
                If mTheoColumnUpdates.ContainsKey(rowDepth.Price.Value) Then
                    sOriginColumnText = mTheoColumnUpdates(rowDepth.Price.Value)
                End If
                If sNewColumnText <> sOriginColumnText Then
                    If sNewColumnText <> "" Then
                        mTheoColumnUpdates(rowDepth.Price.Value) = sNewColumnText
                    Else
                        mTheoColumnUpdates.Remove(rowDepth.Price.Value)
                    End If
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Fully draws the highlighted price cell and marks it handled. For the Theo column it only
        ''' sets text and colour, without setting Handled.
        ''' </summary>
        Public Overrides Sub OnPaintLadderCell(ByVal colType As ColumnType, ByVal colID As String, ByVal rowDepth As LadderRowData, ByVal display As LadderDisplayData, ByVal e As LadderPaintArgs)
            If colType = ColumnType.Price Then
                If rowDepth.Price.Equals(mCurrentPriceHighlight) Then
                    PaintCellBackground(e)
                    PaintCellText(e)
                    PaintHighlightBorder(moPriceHighlightPen, e)
                    If mbDogEar Then
                        ' The dog ear scales with the font size.
                        Dim dogearSize As Integer = CInt(e.FontSize)
                        PaintDogEar(Color.Black, dogearSize, meDogEarLocation, e)
                    End If
                    e.Handled = True
                End If
            ElseIf (colType = ColumnType.CustomPrice) AndAlso (colID = CustomColumnID.Theo) Then
                If rowDepth.Price.Equals(mCurrentTheoHighlight) Then
                    'theo
                    e.Text = msTheo
                    e.ForeColor = Color.Purple
                ElseIf rowDepth.Price.Equals(mCurrentDeltaHighlight) Then
                    'delta
                    e.Text = msDelta
                    e.ForeColor = Color.DarkSlateGray
                ElseIf rowDepth.Price.Equals(mCurrentVegaHighlight) Then
                    'vega
                    e.Text = msVega
                    e.ForeColor = Color.DarkSlateGray
                End If
            End If
        End Sub

        ''' <summary>
        ''' Width is the widest text plus 7 pixels of padding per side, e.g. a 50-pixel theo string
        ''' gives 64. Delta is measured only if theo is present, and vega only if delta is; a blank
        ''' theo gives 0.
        ''' </summary>
        Public Overrides Function OnBestFitColumn(ByVal colType As ColumnType, ByVal colID As String) As Integer
            If (colType = ColumnType.CustomPrice) AndAlso (colID = CustomColumnID.Theo) Then
                Dim nWidthNeeded As Integer = 0

                If Not String.IsNullOrWhiteSpace(msTheo) Then
                    Using g As Graphics = Ladder.CreateGraphics
                    Dim sizeF As SizeF = g.MeasureString(msTheo, Ladder.Font)
                    nWidthNeeded = Math.Max(nWidthNeeded, CInt(sizeF.Width) + 2 * 7)

                    If Not String.IsNullOrWhiteSpace(msDelta) Then
                        sizeF = g.MeasureString(msDelta, Ladder.Font)
                        nWidthNeeded = Math.Max(nWidthNeeded, CInt(sizeF.Width) + 2 * 7)

                        If Not String.IsNullOrWhiteSpace(msVega) Then
                            sizeF = g.MeasureString(msVega, Ladder.Font)
                            nWidthNeeded = Math.Max(nWidthNeeded, CInt(sizeF.Width) + 2 * 7)
                        End If
                    End If
                    End Using
                End If

                Return nWidthNeeded
            End If
        End Function

        ''' <summary>
        ''' A click anywhere in the Theo column recenters the ladder on the highlighted price, if
        ''' one exists.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal e As MouseEventArgs, ByVal hit As HitInfo)
            If (hit.ColumnType = ColumnType.CustomPrice) AndAlso (hit.ColumnID = CustomColumnID.Theo) Then
                If mCurrentPriceHighlight.HasValue Then
                    'center it on the highlighted price
                    Ladder.CenterDisplay(mCurrentPriceHighlight.Value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Recomputes all display state from the position's StrategyItem and signals the ladder
        ''' only when something visible changed. Exceptions are traced instead of propagating back
        ''' to the event's raiser.
        ''' </summary>
        Private Sub ContractPosition_StrategyItemCalculation() Handles mContractPosition.StrategyItemCalculationUpdate
            Try
                If mContractPosition.StrategyItem IsNot Nothing Then
                    ' A missing theo becomes the default Price before rounding, and the highlight
                    ' row is derived from that.
                    Dim newCurrentPriceHighlight As Price? = mContractPosition.StrategyItem.Theo.GetValueOrDefault.RoundToNearest(mContractPosition.Market)
                    Dim newCurrentTheoHighlight As Price? = mContractPosition.StrategyItem.Theo
                    Dim newCurrentVegaHighlight As Price? = mContractPosition.StrategyItem.Vega
                    Dim delta As Double = mContractPosition.StrategyItem.Delta.GetValueOrDefault
                    Dim newTheo As String = Price.ToDisplayRounded(mContractPosition.Market, newCurrentTheoHighlight, SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                    ' Delta is formatted with the shared settings format string and prefixed "d ".
                    ' Vega shows its rounded value and its cash value, prefixed "v ".
                    Dim newDelta As String = String.Format("d {0}", String.Format(SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, delta))
                    Dim newVega As String = String.Format("v {0} ${1:0}", Price.ToDisplayRounded(mContractPosition.Market, newCurrentVegaHighlight, SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega), Price.ToCash(mContractPosition.Market, newCurrentVegaHighlight))

                    ' A dog ear is needed whenever rounding moved the theo. Example: if a theo of
                    ' 2.37 rounds to 2.35, the difference 0.02 is positive and the dog ear goes at
                    ' the top; 2.33 would give Bottom.
                    Dim bDogEar As Boolean = Not newCurrentTheoHighlight.Equals(newCurrentPriceHighlight)
                    Dim newDogEarLocation As DogEarLocation = DogEarLocation.None
                    If bDogEar Then
                        If newCurrentTheoHighlight.GetValueOrDefault - newCurrentPriceHighlight.GetValueOrDefault > 0 Then
                            newDogEarLocation = DogEarLocation.Top
                        ElseIf newCurrentTheoHighlight.GetValueOrDefault - newCurrentPriceHighlight.GetValueOrDefault < 0 Then
                            newDogEarLocation = DogEarLocation.Bottom
                        End If
                    End If

                    ' Comparing everything before assigning avoids DataUpdated calls for
                    ' calculations that change nothing on screen.
                    If newTheo <> msTheo OrElse newDelta <> msDelta OrElse newVega <> msVega _
                            OrElse bDogEar <> mbDogEar OrElse newDogEarLocation <> meDogEarLocation _
                            OrElse Not newCurrentPriceHighlight.Equals(mCurrentPriceHighlight) Then

                        mCurrentPriceHighlight = newCurrentPriceHighlight
                        ' The theo text goes on the rounded row rather than the raw theo, so it
                        ' lines up with the highlighted price row.
                        mCurrentTheoHighlight = newCurrentPriceHighlight
                        ' Delta sits one price increment higher than the theo row and vega one
                        ' lower.
                        mCurrentDeltaHighlight = newCurrentPriceHighlight.GetValueOrDefault.AddIncrements(mContractPosition.Market, 1)
                        mCurrentVegaHighlight = newCurrentPriceHighlight.GetValueOrDefault.AddIncrements(mContractPosition.Market, -1)
                        msTheo = newTheo
                        msDelta = newDelta
                        msVega = newVega

                        mbDogEar = bDogEar
                        ' When the dog ear turns off, the old location is kept but not painted,
                        ' since painting checks mbDogEar first.
                        If mbDogEar Then
                            meDogEarLocation = newDogEarLocation
                        End If

                        ' DataUpdated is raised through GUIInvoke with the ladder control as
                        ' target, passing DisplayChange.CustomColumn through the delegate declared
                        ' below.
                        modGlobal.GUIInvoke(Ladder, New DataUpdatedDelegate(AddressOf RaiseDataUpdated), New Object() {DisplayChange.CustomColumn}, False)
                    End If
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub RaiseDataUpdated(ByVal chg As DisplayChange)
            DataUpdated(chg)
        End Sub

        ''' <summary>
        ''' Holds the custom column ID shared by AddColumn, RemoveColumn and the column checks; the
        ''' private constructor prevents instances.
        ''' </summary>
        Private Class CustomColumnID
            Public Shared ReadOnly Theo As String = "Theo"

            Private Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Signature matching RaiseDataUpdated so it can be passed to GUIInvoke.
        ''' </summary>
        Private Delegate Sub DataUpdatedDelegate(ByVal chg As DisplayChange)

    End Class

End Namespace
