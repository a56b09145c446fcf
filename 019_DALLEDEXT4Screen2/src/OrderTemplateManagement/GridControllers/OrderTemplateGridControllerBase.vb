' Base controller that ties a T4Grid to one order submission template and its market, for
' subclasses that lay out and fill the grid. Init checks and stores the three objects, then
' empties the grid, so a subclass override calls it first and builds on a blank grid. Grid events
' reach the Handles wrappers, which pass them to overridable On... methods that subclasses
' replace. Row data, as the base methods read it, holds a buy leg in slot 0, a leg carrying the
' price level in slot 1 and a sell leg in slot 2. Dispose sets a flag that the handlers check and
' drops the grid reference.
Imports DALLEDEX.T4Grid
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports System.Drawing
Imports DALLEDEX.APIPlus.OrderTemplates

Namespace OrderTemplateManagement.GridControllers
    Public Class OrderTemplateGridControllerBase
        Implements IDisposable

#Region " Members "
        Private WithEvents moGrid As T4Grid.T4Grid
        Private moTemplate As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase
        Private moOwnerMarket As APIPlus.Market
        Private moConfigs As T4Grid.Configuration.IConfigurable
        Private moConfigEditor As T4Grid.Configuration.ConfigEditor2
        Private moConfigHost As New TemplateConfigHost
        Private mbIsDisposed As Boolean = False
#End Region

#Region " Init "
        ''' <summary>
        ''' Throws on any missing argument before storing anything. It then strips grouping, rows
        ''' and columns inside BeginUpdate/EndUpdate. The Finally makes sure EndUpdate is still
        ''' paired with BeginUpdate when a clear fails, so the grid is not left locked against
        ''' updates.
        ''' </summary>
        Friend Overridable Sub Init(ByVal grid As T4Grid.T4Grid, ByVal template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase, ByVal ownermarket As APIPlus.Market)
            If (grid Is Nothing) Then Throw New Exception("OrderTemplateGridControllerBase::Init Error: Grid cannot be nothing.")
            If (template Is Nothing) Then Throw New Exception("OrderTemplateGridControllerBase::Init Error: Template cannot be nothing.")
            If (ownermarket Is Nothing) Then Throw New Exception("OrderTemplateGridControllerBase::Init Error: OwnerMarket cannot be nothing.")

            moGrid = grid
            moTemplate = template
            moOwnerMarket = ownermarket
            With moGrid
                .BeginUpdate()
                Try
                    .ClearGrouping()
                    .ClearRows()
                    .ClearColumns()
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                Finally
                    .EndUpdate()
                End Try
            End With
        End Sub
#End Region

#Region " Properties "
        Public ReadOnly Property Grid() As T4Grid.T4Grid
            Get
                Return moGrid
            End Get
        End Property
        Public ReadOnly Property Template() As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase
            Get
                Return moTemplate
            End Get
        End Property
        Public ReadOnly Property OwnerMarket() As APIPlus.Market
            Get
                Return moOwnerMarket
            End Get
        End Property
        ''' <summary>
        ''' The base class supplies no header control; SlicerGridController returns its own header
        ''' here.
        ''' </summary>
        Public Overridable Function GridHeader() As Control
            Return Nothing
        End Function
#End Region

#Region " Methods "
        ''' <summary>
        ''' Because moGrid is declared WithEvents, these Handles wrappers fire only while the field
        ''' points at a grid, and they stop after Dispose clears it.
        ''' </summary>
        Public Sub moGrid_CustomGridCellEditor(ByVal sender As Object, ByVal e As CustomGridCellEditorEventArgs) Handles moGrid.CustomGridCellEditor
            OnCustomGridCellEditor(sender, e)
        End Sub
        Public Sub moGrid_CustomCellStyle(sender As Object, e As CustomCellStyleEventArgs) Handles moGrid.CustomCellStyle
            OnCustomCellStyle(sender, e)
        End Sub
        Public Sub moGrid_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As T4Grid.CustomFormatTextEventArgs) Handles moGrid.CustomFormatCellDisplayText
            OnCustomFormatCellDisplayText(sender, e)
        End Sub
        Public Sub moGrid_EditValueCommitted(sender As Object, e As GridEditorEventArgs) Handles moGrid.EditValueCommitted
            OnEditValueCommitted(sender, e)
        End Sub
        Public Overridable Sub RefreshDisplay()
        End Sub
        Public Overridable Sub OnCustomGridCellEditor(ByVal sender As Object, ByVal e As CustomGridCellEditorEventArgs)
            If Not mbIsDisposed Then

            End If
        End Sub
        Public Overridable Sub OnCustomCellStyle(sender As Object, e As CustomCellStyleEventArgs)
            Try
                ' Colours every cell from the shared theme's editor display style. A theme lookup
                ' that throws is traced and leaves the cell's default style.
                e.Style.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
                e.Style.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
        Public Overridable Sub OnCustomFormatCellDisplayText(ByVal sender As Object, ByVal e As T4Grid.CustomFormatTextEventArgs)
            Try
                If IsDisposed Then Exit Sub

                ' Only cells whose value is an OrderTemplateLeg get replaced text, taken from the
                ' leg's ToString; other values keep the grid's default formatting.
                Dim lleg As APIPlus.OrderTemplates.OrderTemplateLeg = Nothing
                lleg = TryCast(e.Value, APIPlus.OrderTemplates.OrderTemplateLeg)
                If (lleg Is Nothing = False) Then
                    e.FormattedValue = lleg.ToString
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Public Overridable Sub OnEditValueCommitted(ByVal sender As Object, ByVal e As T4Grid.GridEditorEventArgs)
            Try
                If IsDisposed Then Exit Sub

                ' Keeps a row to one side. For example, a committed Buy cell whose leg in slot 0
                ' has Volume 5 at price level 2 causes slot 2 to be replaced by a new Sell leg at
                ' level 2 built without a volume, and a Sell commit does the mirror image on slot
                ' 0. A volume of 0 or less leaves the other side untouched.
                Select Case e.Column.Name
                    Case "Buy"
                        Dim leg As OrderTemplateLeg = TryCast(e.Row.RowData(0), OrderTemplateLeg)
                        If leg IsNot Nothing AndAlso leg.Volume > 0 Then
                            e.Row.RowData(2) = New OrderTemplateLeg(BuySell.Sell, leg.PriceLevel)
                        End If
                    Case "Sell"
                        Dim leg As OrderTemplateLeg = TryCast(e.Row.RowData(2), OrderTemplateLeg)
                        If leg IsNot Nothing AndAlso leg.Volume > 0 Then
                            e.Row.RowData(0) = New OrderTemplateLeg(BuySell.Buy, leg.PriceLevel)
                        End If
                End Select
                ' Refresh runs for every committed column, not just Buy and Sell, so the replaced
                ' leg in the other slot is redrawn.
                moGrid.Refresh()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reads the leg in the middle slot and reports True only when its PriceLevel is 0. A null
        ''' row, a non-leg value or an exception all end the function without a Return, so it gives
        ''' False.
        ''' </summary>
        Public Shared Function IsCenterPriceLevel(row As GridRow) As Boolean
            Try
                If Not row Is Nothing Then
                    Dim leg As OrderTemplateLeg = TryCast(row.RowData(1), OrderTemplateLeg)
                    If Not leg Is Nothing Then
                        If leg.PriceLevel = 0 Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Function

        ''' <summary>
        ''' CommitChanges is called first so any value still open in an editor is already in the row
        ''' data. If the buy leg is valid, it wins and the sell leg is not checked. When the row is
        ''' missing, neither leg is valid, or an error occurs, a default BuySellVol is returned.
        ''' </summary>
        Friend Function GetBuySellVol(ByVal rowindex As Integer) As BuySellVol
            Dim bsv As New BuySellVol
            Try
                Grid.CommitChanges()
                Dim row As GridRow = Grid.FindRow(rowindex)
                If (row Is Nothing = False) Then
                    Dim buyleg As OrderTemplateLeg = TryCast(row.RowData(0), OrderTemplateLeg)
                    Dim sellleg As OrderTemplateLeg = TryCast(row.RowData(2), OrderTemplateLeg)
                    If (buyleg Is Nothing = False) AndAlso (buyleg.IsValid) Then
                        bsv = New BuySellVol(BuySell.Buy, buyleg.Volume, buyleg.PriceLevel)
                    ElseIf (sellleg Is Nothing = False) AndAlso (sellleg.IsValid) Then
                        bsv = New BuySellVol(BuySell.Sell, sellleg.Volume, sellleg.PriceLevel)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return bsv
        End Function
#End Region

#Region "Dispose"
        ''' <summary>
        ''' The flag is set before the grid is dropped so that handlers checking IsDisposed exit
        ''' early. After this call the Grid property returns Nothing.
        ''' </summary>
        Sub Dispose() Implements IDisposable.Dispose
            Try
                mbIsDisposed = True
                moGrid = Nothing
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return mbIsDisposed
            End Get
        End Property
#End Region

    End Class
End Namespace
