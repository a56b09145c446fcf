' Module helpers the grids call unqualified or as modGlobal.X: the short GUIInvoke form (the action
' runs on the control's GUI thread without the caller waiting), the colour of a signed value, printing a grid's
' print document and copying the selected rows (modGlobal.FilterLists.vb holds the firm and exchange filter lists).
Partial Public Module modGlobal

    Public Sub GUIInvoke(ByVal poControl As Control, ByVal poAction As Action)
        GUIInvoke(poControl, CType(poAction, [Delegate]), Nothing, False)
    End Sub

    ''' <summary>The colour of a signed value: positive in the buy colour, negative in the sell colour, zero black (as the fill book's own copy).</summary>
    Public Function GetPNZColor(ByVal pdValue As Double) As Color
        If pdValue > 0 Then
            Return Theme.Instance.Styles.BuyOrderDisplay.FontColor
        ElseIf pdValue < 0 Then
            Return Theme.Instance.Styles.SellOrderDisplay.FontColor
        Else
            Return Color.Black
        End If
    End Function

    ''' <summary>Prints the document on the printer the user picks.</summary>
    Public Sub PrintDocument(ByVal poDocument As System.Drawing.Printing.PrintDocument, ByVal poOwner As Form)
        If poDocument Is Nothing Then Exit Sub
        Using loDialog As New PrintDialog()
            loDialog.Document = poDocument
            loDialog.UseEXDialog = True
            If loDialog.ShowDialog(poOwner) = DialogResult.OK Then poDocument.Print()
        End Using
    End Sub

    ''' <summary>Copies the title, subtitle and the selected rows (all visible rows when none is selected) to the clipboard.</summary>
    Public Sub GridSelectedRowsToClipboard(ByVal poGrid As T4Grid.T4Grid, ByVal poOwnerForm As Form, ByVal psTitle As String, ByVal psSubTitle As String)
        Try
            If poGrid Is Nothing Then Exit Sub
            Dim loCols As List(Of T4Grid.GridColumn) = GridReportColumns(poGrid)
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine(String.Format("{0} - {1}", psTitle, psSubTitle))
            sb.AppendLine(String.Join(vbTab, loCols.Select(Function(c) c.Caption)))
            For Each loRow As T4Grid.GridRow In GridReportRows(poGrid, True)
                sb.AppendLine(String.Join(vbTab, loCols.Select(Function(c) loRow.GetCellDisplayValue(c))))
            Next
            Clipboard.SetDataObject(sb.ToString(), True)
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
    End Sub

End Module
