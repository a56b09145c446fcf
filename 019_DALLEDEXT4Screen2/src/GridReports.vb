Imports System.Text

' The grid as text that the grids call unqualified or as modGlobal.X: tab-separated text and its copy
' to the clipboard (GridReports.HtmlAndEmail.vb holds the HTML and e-mail reports).
Partial Public Module modGlobal

    ''' <summary>The visible columns' captions, then each visible row's display values, tab separated.</summary>
    Public Function GridToString(ByVal poGrid As T4Grid.T4Grid) As String
        Dim loCols As List(Of T4Grid.GridColumn) = GridReportColumns(poGrid)
        Dim sb As New StringBuilder()
        sb.AppendLine(String.Join(vbTab, loCols.Select(Function(c) c.Caption)))
        For Each loRow As T4Grid.GridRow In GridReportRows(poGrid, False)
            sb.AppendLine(String.Join(vbTab, loCols.Select(Function(c) loRow.GetCellDisplayValue(c))))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Copies the title, subtitle and the grid's text to the clipboard.</summary>
    Public Sub GridToClipboard(ByVal poGrid As T4Grid.T4Grid, ByVal poOwnerForm As Form, ByVal psTitle As String, ByVal psSubTitle As String)
        Try
            If poGrid Is Nothing Then Exit Sub
            Dim sText As String = String.Format("{0} - {1}{2}{3}", psTitle, psSubTitle, Environment.NewLine, GridToString(poGrid))
            Clipboard.SetDataObject(sText, True)
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Friend Function GridReportColumns(ByVal poGrid As T4Grid.T4Grid) As List(Of T4Grid.GridColumn)
        Dim loCols As New List(Of T4Grid.GridColumn)
        For Each loCol As T4Grid.GridColumn In poGrid.Columns
            If loCol.Visible Then loCols.Add(loCol)
        Next
        Return loCols
    End Function

    Friend Function GridReportRows(ByVal poGrid As T4Grid.T4Grid, ByVal pbSelectedOnly As Boolean) As IEnumerable(Of T4Grid.GridRow)
        If pbSelectedOnly Then
            Dim aoSelected As T4Grid.GridRow() = poGrid.SelectedRows()
            If aoSelected IsNot Nothing AndAlso aoSelected.Length > 0 Then Return aoSelected
        End If
        Dim loRows As New List(Of T4Grid.GridRow)
        For Each loRow As T4Grid.GridRow In poGrid.Rows.VisibleRows
            loRows.Add(loRow)
        Next
        Return loRows
    End Function

End Module
