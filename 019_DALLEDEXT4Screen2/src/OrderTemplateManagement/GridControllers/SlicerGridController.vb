' Shows a slicer order template's legs as rows of quantity, time and details. Init runs the base
' Init, then sets grid behaviour, adds three columns and fills the rows. DisplayLegs rebuilds
' every row from the template on each refresh. It is called after a committed edit and whenever
' the header invokes its callback, so the grid always mirrors the template rather than keeping
' typed values.
Imports DALLEDEX.APIPlus.OrderTemplates.Templates.Slicer

Namespace OrderTemplateManagement.GridControllers
    Public Class SlicerGridController : Inherits OrderTemplateGridControllerBase

#Region " Members "
        ''' <summary>
        ''' The header is given a callback that redraws the legs. The lambda only runs when the
        ''' header invokes it, so it can refer to the controller's own RefreshDisplay.
        ''' </summary>
        Private moHeader As New APIPlus.OrderTemplates.Templates.Slicer.SampleHeader(Sub()
                                                                                         RefreshDisplay()
                                                                                     End Sub)
#End Region

#Region " Init"
        ''' <summary>
        ''' The order matters: MyBase.Init stores the grid and template that InitGrid, CreateColumns
        ''' and DisplayLegs use through the Grid and Template properties. CommitChanges in the
        ''' Finally runs even if any of these steps fails.
        ''' </summary>
        Friend Overrides Sub Init(ByVal grid As T4Grid.T4Grid, ByVal template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase, ByVal ownermarket As APIPlus.Market)
            MyBase.Init(grid, template, ownermarket)
            Try
                InitGrid()
                CreateColumns()
                DisplayLegs()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            Finally
                grid.CommitChanges()
            End Try
        End Sub
#End Region


        Public Overrides Function GridHeader() As Control
            Return moHeader
        End Function

        Public Overrides Sub RefreshDisplay()
            DisplayLegs()
        End Sub

        ''' <summary>
        ''' Rows are cleared before the legs are fetched, so the grid is left empty when
        ''' GenerateRandomLegs returns Nothing. Errors are traced and leave whatever rows were added
        ''' up to that point.
        ''' </summary>
        Private Sub DisplayLegs()
            Try
                Grid.ClearRows()

                Dim slicer As APIPlus.OrderTemplates.Templates.SlicerOrderTemplate = TryCast(Me.Template, APIPlus.OrderTemplates.Templates.SlicerOrderTemplate)

                ' The current date is read once and supplies the date part of the first row's
                ' clock time.
                Dim date1 As Date = HighResolutionDateTime.Now

                Dim legs As List(Of APIPlus.OrderTemplates.OrderTemplateLeg) = slicer.GenerateRandomLegs()
                If (legs Is Nothing) Then Exit Sub

                For x As Integer = 0 To legs.Count - 1
                    Dim leg As APIPlus.OrderTemplates.OrderTemplateLeg = legs(x)

                    Dim strTime As String = ""
                    Dim leg_elapsed As New TimeSpan(0, 0, leg.TimeSecondsOffset)

                    ' With no start time, the first row reads "(current time)". Otherwise it shows
                    ' today at the template's StartTime plus the leg's offset, lower-cased. For
                    ' example, a 9:30:00 start with offset 0 gives "9:30:00am".
                    If x = 0 Then 'First row
                        If (slicer.StartTime.IsEmpty = True) Then
                            strTime = "(current time)"
                        Else
                            Dim tme As New DateTime(date1.Year, date1.Month, date1.Day, slicer.StartTime.Hour, slicer.StartTime.Minute, slicer.StartTime.Second)
                            tme = tme.AddSeconds(leg.TimeSecondsOffset)
                            strTime = String.Format("{0:h:mm:sstt}", tme).ToLower
                        End If
                    Else
                        ' Later rows show their offset from the first leg with zero parts removed.
                        ' For example, 125 seconds gives "+0hr 2min 5sec", which becomes "+ 2min
                        ' 5sec", and 120 seconds becomes "+ 2min". Trim removes only outer spaces,
                        ' so the space after the plus sign stays.
                        strTime = String.Format("+{0}hr {1}min {2}sec", leg_elapsed.Hours, leg_elapsed.Minutes, leg_elapsed.Seconds)
                        strTime = strTime.Replace("0hr", "")
                        strTime = strTime.Replace(" 0min", "")
                        strTime = strTime.Replace(" 0sec", "")
                        strTime = strTime.Trim
                    End If

                    ' A MaxShow of 0 leaves the Details cell empty instead of showing "MX=0".
                    Dim strDetails As String = String.Format("MX={0}", leg.MaxShow)
                    strDetails = strDetails.Replace("MX=0", "")

                    'Quantity
                    'Time - (+ from first tick)
                    'MaxShow

                    Grid.AddRow(New Object() {leg.Volume, strTime, strDetails})

                Next

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' The outer Finally supplies the EndUpdate that matches BeginUpdate. The inner catch
        ''' traces a failed setting so the remaining settings and the EndUpdate still run.
        ''' </summary>
        Private Sub InitGrid()
            Try
                With Grid
                    .BeginUpdate()
                    Try
                        .AsyncMode = T4Grid.AsyncMode.Sync
                        .SelectionMode = T4Grid.SelectionMode.One
                        .AutoSizeOnFontChange = T4Grid.BestFitType.AutoSizeRow
                        .SetFindDataIndex(1)
                        ' Keeps the current font family but fixes the size at 12.
                        .Font = New System.Drawing.Font(.Font.FontFamily, 12)
                        .GroupMode = T4Grid.GroupMode.Disabled
                        .WrapRowFocus = True
                        .EditMode = T4Grid.EditMode.OneClick

                        .FocusMode = T4Grid.FocusMode.EntireRow
                        .DefaultGridStyles.Grid.AllMargins = 2
                        .HorizontalScrollBarBehavior = T4Grid.ScrollBarBehavior.ShowWhenNeeded
                        'Remove the check that only allows to focus on focusable rows
                        .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor T4Grid.StyleFlags.Focusable
                        .DefaultGridStyles.SelectedRow.BackColor = Color.LightGray
                        .AllowUserSorting = False
                        .ClearGrouping()
                        .ClearRows()
                        .ClearColumns()

                    Catch ex As Exception
                        TraceException(TraceLevel.Error, ex)
                    End Try
                End With

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            Finally
                Grid.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Each column's DataIndex is the position in the three-item object array that DisplayLegs
        ''' adds per row: 0 for quantity, 1 for time and 2 for details.
        ''' </summary>
        Private Sub CreateColumns()

            Try
                Grid.ClearEditors()
                Grid.ClearColumns()

                Dim column As T4Grid.GridColumn = Nothing

                column = Grid.AddColumn("Quantity", "Quantity")
                column.DataIndex = 0
                column.Editable = True
                column.Style.TextAlignment = T4Grid.TextAlignment.MiddleCenter
                column.Width = 70

                column = Grid.AddColumn("Time", "Time")
                column.DataIndex = 1
                column.Editable = True
                column.Style.TextAlignment = T4Grid.TextAlignment.MiddleLeft
                column.Width = 160

                column = Grid.AddColumn("Details", "Details")
                column.DataIndex = 2
                column.Editable = True
                column.Style.TextAlignment = T4Grid.TextAlignment.MiddleLeft
                column.Width = 160

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the base buy/sell handling entirely, without calling MyBase, because these rows
        ''' hold plain values rather than legs. Any committed edit simply rebuilds the rows from the
        ''' template.
        ''' </summary>
        Public Overrides Sub OnEditValueCommitted(ByVal sender As Object, ByVal e As T4Grid.GridEditorEventArgs)
            Try
                DisplayLegs()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
    End Class

End Namespace
