Imports System.IO
Imports System.Text

' GridToPDF, which the grids call unqualified or as modGlobal.X: the grid's visible columns and rows
' written as a PDF table (landscape A4, Helvetica, as many pages as the rows take) to a file the user
' picks, then opened.
Partial Public Module modGlobal

    ''' <summary>
    ''' Page size in PDF points: 842 wide by 595 high is A4 in landscape.
    ''' </summary>
    Private Const PDF_PAGE_WIDTH As Integer = 842
    Private Const PDF_PAGE_HEIGHT As Integer = 595
    ''' <summary>
    ''' Margin on every side, in points.
    ''' </summary>
    Private Const PDF_MARGIN As Integer = 30
    Private Const PDF_FONT_SIZE As Integer = 8
    ''' <summary>
    ''' Vertical step between table lines, in points; the title uses a font 2 points larger than the
    ''' cells.
    ''' </summary>
    Private Const PDF_LINE_HEIGHT As Integer = 11

    Public Sub GridToPDF(ByVal poGrid As T4Grid.T4Grid, ByVal poOwnerForm As Form, ByVal psTitle As String)
        If poGrid Is Nothing Then Exit Sub
        ' The bytes are built through a delegate, only after the user has picked a file.
        SavePDF(poOwnerForm, psTitle, Function() GridToPDFBytes(poGrid, psTitle))
    End Sub

    ''' <summary>
    ''' A stacked grid (account and firm boards) as a PDF: the visible columns of both levels side by
    ''' side, one line per child row prefixed with its parent's cells, or the parent's cells alone.
    ''' </summary>
    Public Sub GridToPDF(ByVal poGrid As T4Grid.StackedGrid.StackedGridView, ByVal poOwnerForm As Form, ByVal psTitle As String)
        If poGrid Is Nothing Then Exit Sub
        SavePDF(poOwnerForm, psTitle, Function() StackedGridToPDFBytes(poGrid, psTitle))
    End Sub

    Private Sub SavePDF(ByVal poOwnerForm As Form, ByVal psTitle As String, ByVal poBytes As Func(Of Byte()))
        Try
            Using loDialog As New SaveFileDialog()
                loDialog.Filter = "PDF Files (*.pdf)|*.pdf"
                ' The suggested name is the title plus the time, with characters not allowed in
                ' file names replaced by "_".
                Dim sName As String = String.Format("{0} {1:d MMM yyyy HHmmss}", psTitle, HighResolutionDateTime.Now)
                For Each c As Char In Path.GetInvalidFileNameChars()
                    sName = sName.Replace(c, "_"c)
                Next
                loDialog.FileName = sName
                ' Cancelling, or an empty name, writes nothing.
                If loDialog.ShowDialog(poOwnerForm) <> DialogResult.OK OrElse loDialog.FileName = "" Then Exit Sub
                File.WriteAllBytes(loDialog.FileName, poBytes())
                Process.Start(loDialog.FileName)
            End Using
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Friend Function StackedGridToPDFBytes(ByVal poGrid As T4Grid.StackedGrid.StackedGridView, ByVal psTitle As String) As Byte()
        ' Level 0 holds the parent rows and level 1 their children.
        Dim loParentCols = poGrid.GetColumns(0).Where(Function(c) c.Visible).ToList()
        Dim loChildCols = poGrid.GetColumns(1).Where(Function(c) c.Visible).ToList()
        Dim loWidths As New List(Of Integer)
        Dim loLines As New List(Of String())
        ' The first line holds the captions of both levels, in the same order as the widths.
        loLines.Add(loParentCols.Concat(loChildCols).Select(Function(c) c.Caption).ToArray())
        For Each loCol In loParentCols.Concat(loChildCols)
            loWidths.Add(loCol.Width)
        Next
        For Each loRow In poGrid.GetRowSnapshot(False)
            Dim loParent = StackedCellTexts(loRow, loParentCols)
            ' A parent with children gives one line per child, repeating the parent's cells. A
            ' parent without children gets blanks for the child columns, so every line has as many
            ' cells as there are widths.
            If loRow.ChildRows IsNot Nothing AndAlso loRow.ChildRows.Count > 0 Then
                For Each loChild In loRow.ChildRows
                    loLines.Add(loParent.Concat(StackedCellTexts(loChild, loChildCols)).ToArray())
                Next
            Else
                loLines.Add(loParent.Concat(loChildCols.Select(Function(c) "")).ToArray())
            End If
        Next
        Return PDFTableBytes(psTitle, loWidths, loLines)
    End Function

    Private Function StackedCellTexts(ByVal poRow As T4Grid.StackedGrid.StackedGridViewRow, ByVal poCols As List(Of T4Grid.StackedGrid.StackedGridColumn)) As List(Of String)
        Dim aoData As Object() = poRow.RowData
        ' A cell is blank when the row has no data or the column's DataIndex falls outside
        ' RowData.
        Return poCols.Select(Function(c) If(aoData IsNot Nothing AndAlso c.DataIndex >= 0 AndAlso c.DataIndex < aoData.Length, poRow.GetFormattedCellText(c), "")).ToList()
    End Function

    ''' <summary>The PDF document: a title line, the column captions, then one line per visible row.</summary>
    Friend Function GridToPDFBytes(ByVal poGrid As T4Grid.T4Grid, ByVal psTitle As String) As Byte()
        Dim loCols As List(Of T4Grid.GridColumn) = GridReportColumns(poGrid)
        Dim loLines As New List(Of String())
        loLines.Add(loCols.Select(Function(c) c.Caption).ToArray())
        For Each loRow As T4Grid.GridRow In GridReportRows(poGrid, False)
            loLines.Add(loCols.Select(Function(c) loRow.GetCellDisplayValue(c)).ToArray())
        Next
        Return PDFTableBytes(psTitle, loCols.Select(Function(c) c.Width).ToList(), loLines)
    End Function

    ''' <summary>The PDF table: column x positions from the widths, the first line as captions.</summary>
    Private Function PDFTableBytes(ByVal psTitle As String, ByVal poWidths As List(Of Integer), ByVal loLines As List(Of String())) As Byte()
        ' Column x positions in proportion to the grid's column widths across the printable width.
        Dim dTotal As Double = Math.Max(1, poWidths.Sum(Function(w) Math.Max(w, 1)))
        ' Math.Max(w, 1) keeps zero or negative widths to a 1-unit share. For example, widths 100
        ' and 300 give a total of 400 over the 782-point printable width, so the columns start at
        ' x 30 and 225.5.
        Dim aX(poWidths.Count - 1) As Double
        Dim dX As Double = PDF_MARGIN
        For i As Integer = 0 To poWidths.Count - 1
            aX(i) = dX
            dX += Math.Max(poWidths(i), 1) / dTotal * (PDF_PAGE_WIDTH - 2 * PDF_MARGIN)
        Next

        ' Lines per page: (595 - 60) \ 11 = 48, minus 2 for the title and the gap, leaves 46.
        Dim iPerPage As Integer = (PDF_PAGE_HEIGHT - 2 * PDF_MARGIN) \ PDF_LINE_HEIGHT - 2
        Dim loPages As New List(Of String)
        ' Math.Max gives at least one page even when there are no lines. With 47 lines, iStart
        ' takes 0 and 46, which makes two pages; the captions appear only on the first page.
        For iStart As Integer = 0 To Math.Max(0, loLines.Count - 1) Step iPerPage
            Dim sb As New StringBuilder()
            ' PDF y grows upward from the bottom, so the title sits at 595 - 30 = 565, and the
            ' rows start 22 points lower.
            Dim dY As Double = PDF_PAGE_HEIGHT - PDF_MARGIN
            sb.AppendFormat("BT /F1 {0} Tf {1} {2} Td ({3}) Tj ET", PDF_FONT_SIZE + 2, PDF_MARGIN, dY, PdfText(psTitle)).Append(vbLf)
            dY -= 2 * PDF_LINE_HEIGHT
            For iLine As Integer = iStart To Math.Min(loLines.Count - 1, iStart + iPerPage - 1)
                For i As Integer = 0 To poWidths.Count - 1
                    ' InvariantCulture keeps "." as the decimal point, which PDF numbers require.
                    ' Each cell is its own text object placed at an absolute position.
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "BT /F1 {0} Tf {1:0.##} {2:0.##} Td ({3}) Tj ET", PDF_FONT_SIZE, aX(i), dY, PdfText(loLines(iLine)(i))).Append(vbLf)
                Next
                dY -= PDF_LINE_HEIGHT
            Next
            loPages.Add(sb.ToString())
        Next

        ' Objects: 1 catalog, 2 pages, 3 font, then a page and its content stream per page.
        Dim loObjects As New List(Of String)
        ' Page p is object 4 + 2p and its content stream is 5 + 2p; two pages give Kids "4 0 R 6 0
        ' R".
        Dim sKids As String = String.Join(" ", Enumerable.Range(0, loPages.Count).Select(Function(p) String.Format("{0} 0 R", 4 + 2 * p)))
        loObjects.Add("<< /Type /Catalog /Pages 2 0 R >>")
        loObjects.Add(String.Format("<< /Type /Pages /Kids [{0}] /Count {1} >>", sKids, loPages.Count))
        loObjects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
        For p As Integer = 0 To loPages.Count - 1
            loObjects.Add(String.Format("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0} {1}] /Resources << /Font << /F1 3 0 R >> >> /Contents {2} 0 R >>", PDF_PAGE_WIDTH, PDF_PAGE_HEIGHT, 5 + 2 * p))
            ' The Length is counted in code page 1252 bytes, the same encoding the file is written
            ' in, so it matches the stream's byte size.
            loObjects.Add(String.Format("<< /Length {0} >>{1}stream{1}{2}endstream", Encoding.GetEncoding(1252).GetByteCount(loPages(p)), vbLf, loPages(p)))
        Next

        Dim loEncoding As Encoding = Encoding.GetEncoding(1252)
        Using ms As New MemoryStream()
            Dim write As Action(Of String) = Sub(s)
                                                 Dim ab As Byte() = loEncoding.GetBytes(s)
                                                 ms.Write(ab, 0, ab.Length)
                                             End Sub
            write("%PDF-1.4" & vbLf)
            Dim alOffsets As New List(Of Long)
            For i As Integer = 0 To loObjects.Count - 1
                ' Each object's byte offset is recorded before it is written, because the xref
                ' table must point at each "n 0 obj".
                alOffsets.Add(ms.Position)
                write(String.Format("{0} 0 obj{1}{2}{1}endobj{1}", i + 1, vbLf, loObjects(i)))
            Next
            Dim lXref As Long = ms.Position
            ' The xref starts at object 0, the free entry with generation 65535, so it has one
            ' more entry than there are objects.
            write(String.Format("xref{0}0 {1}{0}0000000000 65535 f {0}", vbLf, loObjects.Count + 1))
            For Each lOffset As Long In alOffsets
                ' Each entry is a 10-digit offset, generation 00000 and "n", ending in space and
                ' LF to make the 20 bytes the format expects.
                write(String.Format("{0:0000000000} 00000 n {1}", lOffset, vbLf))
            Next
            ' The trailer names the catalog, object 1, as Root, and startxref gives the byte
            ' offset of the xref keyword.
            write(String.Format("trailer{0}<< /Size {1} /Root 1 0 R >>{0}startxref{0}{2}{0}%%EOF{0}", vbLf, loObjects.Count + 1, lXref))
            Return ms.ToArray()
        End Using
    End Function

    Private Function PdfText(ByVal psText As String) As String
        ' Backslashes are escaped first so the backslashes added for parentheses are not doubled.
        ' Parentheses are escaped because they delimit PDF strings, and CR and LF become spaces so
        ' each cell stays on one line.
        Return If(psText, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

End Module
