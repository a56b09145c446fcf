' Adds a Best Fit Columns item to a grid's context menu and resizes the grid's columns when the
' item is clicked. One constructor binds a T4Grid; the other binds a StackedGridView together with
' a level count. Both reuse any menu item and separator already present under the names mnuBestFit
' and mnuBestFitSeparator, and create them only when they are missing. Building the controller
' again on the same menu therefore adds no duplicate entries. The click handler is wired through
' the WithEvents field.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid

Public Class MenuControllerBestFitColumns
  Private moContext As ContextMenuStrip
  ''' <summary>
  ''' Assigning this WithEvents field, whether to a found item or a new one, hooks menu_Click to
  ''' that item's Click event.
  ''' </summary>
  Private WithEvents menu As ToolStripBetterMenuItem
  ''' <summary>
  ''' Get the T4Grid
  ''' </summary>
  ''' <remarks></remarks>
  Private moGrid As T4Grid.T4Grid
  Private moStackedGrid As T4Grid.StackedGrid.StackedGridView
  ''' <summary>
  ''' Passed unchanged to StackedGridView.BestFitAllColumns; only the stacked-grid constructor sets
  ''' it.
  ''' </summary>
  Private miStackedLevels As Integer = 0


  ''' <summary>
  ''' Build a state object for the best fit
  ''' </summary>
  ''' <param name="grid"></param>
  ''' <param name="context"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal context As ContextMenuStrip)
    If grid Is Nothing Then Throw New Exception("MenuControllerBestFit requires a valid T4Grid.")
    If context Is Nothing Then Throw New Exception("MenuControllerBestFit requires a valid context menu.")
    '
    Me.moGrid = grid
    Me.moContext = context
    '
    Dim oSeparator As ToolStripSeparator = Nothing
    For Each item As ToolStripItem In context.Items
      If item.Name = "mnuBestFit" Then
        ' If an item with this name is not a ToolStripBetterMenuItem, TryCast yields Nothing and a
        ' new item is added below.
        Me.menu = TryCast(item, ToolStripBetterMenuItem)
      End If
      If item.Name = "mnuBestFitSeparator" Then
        oSeparator = TryCast(item, ToolStripSeparator)
      End If
    Next
    ' A separator is added only when the menu already has items, so an empty menu does not begin
    ' with a separator.
    If context.Items.Count > 0 AndAlso
      oSeparator Is Nothing Then
      oSeparator = New ToolStripSeparator
      oSeparator.Name = "mnuBestFitSeparator"
      context.Items.Add(oSeparator)
    End If
    If Me.menu Is Nothing Then
      Me.menu = New ToolStripBetterMenuItem
      Me.menu.Name = "mnuBestFit"
      Me.menu.Text = ResourceManager.GetResourceString(Me.GetType, "Best Fit Columns")
      context.Items.Add(Me.menu)
    End If
  End Sub

  ''' <summary>
  ''' Initialize best fit column control for a stacked grid
  ''' </summary>
  ''' <param name="stackedgrid"></param>
  ''' <param name="context"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal stackedgrid As StackedGridView, ByVal context As ContextMenuStrip, levels As Integer)
    If stackedgrid Is Nothing Then Throw New Exception("MenuControllerBestFit requires a valid T4Grid.StackedGrid.StackedGridView.")
    If context Is Nothing Then Throw New Exception("MenuControllerBestFit requires a valid context menu.")
    '
    Me.moStackedGrid = stackedgrid
    Me.moContext = context
    Me.miStackedLevels = levels
    '
    Dim oSeparator As ToolStripSeparator = Nothing
    For Each item As ToolStripItem In context.Items
      If item.Name = "mnuBestFit" Then
        Me.menu = TryCast(item, ToolStripBetterMenuItem)
      End If
      If item.Name = "mnuBestFitSeparator" Then
        oSeparator = TryCast(item, ToolStripSeparator)
      End If
    Next
    If context.Items.Count > 0 AndAlso
      oSeparator Is Nothing Then
      oSeparator = New ToolStripSeparator
      oSeparator.Name = "mnuBestFitSeparator"
      context.Items.Add(oSeparator)
    End If
    If Me.menu Is Nothing Then
      Me.menu = New ToolStripBetterMenuItem
      Me.menu.Name = "mnuBestFit"
      Me.menu.Text = ResourceManager.GetResourceString(Me.GetType, "Best Fit Columns")
      context.Items.Add(Me.menu)
    End If
  End Sub

  ''' <summary>
  ''' Better fit the columns
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub menu_Click(sender As Object, e As EventArgs) Handles menu.Click
    ' Each constructor sets only one of the two grid fields, so a click resizes exactly one grid.
    If Me.moGrid IsNot Nothing Then
      moGrid.BestFitAllColumns()
    End If
    If Me.moStackedGrid IsNot Nothing Then
      moStackedGrid.BestFitAllColumns(miStackedLevels)
    End If
  End Sub

End Class
