Imports System.IO
Imports System.Net.Mail
Imports System.Text

' The grid reports the grids call unqualified: an HTML report opened in the browser, and an e-mail draft
' (an unsent .eml opened in the mail client; there is no SMTP). The report body follows the ReportSettings layout: logo, salutation,
' description, report data, closing, sender block, copyright and disclaimer.
Partial Public Module modGlobal

    ''' <summary>Writes the report as an HTML file and opens it in the browser. pbSelectedOnly reports the selected rows (all visible rows when none is selected).</summary>
    Public Sub GridToHTMLReport(ByVal poGrid As T4Grid.T4Grid, ByVal poOwnerForm As Form, ByVal psTitle As String, ByVal psSubTitle As String, ByVal poSettings As Settings.ReportSettings, ByVal pbSelectedOnly As Boolean)
        ' Any failure, whether writing the file or starting the browser, is only traced; the user
        ' sees no message.
        Try
            ' Nothing is written when either the grid or the settings are missing.
            If poGrid Is Nothing OrElse poSettings Is Nothing Then Exit Sub
            Dim sFile As String = GridReportFileName(psTitle, psSubTitle, ".html")
            ' The logo is given as its file path for the img src. The file is written as UTF-8 to
            ' match the page's meta charset.
            File.WriteAllText(sFile, GridReportHtml(poGrid, psTitle, psSubTitle, poSettings, pbSelectedOnly, GridReportLogoPath(poSettings)), Encoding.UTF8)
            ' The file is opened by path, so the program associated with .html shows it.
            Process.Start(sFile)
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>Writes the report as an unsent e-mail draft (.eml) from the configured sender and opens it in the mail client.</summary>
    Public Sub GridToEmailReport(ByVal poGrid As T4Grid.T4Grid, ByVal poOwnerForm As Form, ByVal psTitle As String, ByVal psSubTitle As String, ByVal poSettings As Settings.ReportSettings, ByVal pbSelectedOnly As Boolean)
        Try
            If poGrid Is Nothing OrElse poSettings Is Nothing Then Exit Sub
            Using loMessage As New MailMessage()
                ' A sender is set only when an address is configured. The address is trimmed and
                ' FromName becomes its display name.
                If Not String.IsNullOrWhiteSpace(poSettings.FromEmailAddress) Then loMessage.From = New MailAddress(poSettings.FromEmailAddress.Trim, poSettings.FromName)
                loMessage.Subject = poSettings.Subject
                ' The Text template gets the plain body from GridReportText, with no logo. Every
                ' other template gets the HTML view.
                If poSettings.ReportTemplate = ReportTemplateType.Text Then
                    loMessage.IsBodyHtml = False
                    loMessage.Body = GridReportText(poGrid, psTitle, psSubTitle, poSettings, pbSelectedOnly)
                Else
                    ' The logo travels inside the message, referred to by its content id.
                    Dim sLogo As String = GridReportLogoPath(poSettings)
                    ' The src "cid:logo" is used only when a logo file exists; otherwise the page
                    ' has no header image.
                    Dim sHtml As String = GridReportHtml(poGrid, psTitle, psSubTitle, poSettings, pbSelectedOnly, If(sLogo Is Nothing, Nothing, "cid:logo"))
                    ' The HTML is sent as an alternate view because linked resources can only be
                    ' attached to a view.
                    Dim loView As AlternateView = AlternateView.CreateAlternateViewFromString(sHtml, Encoding.UTF8, "text/html")
                    If sLogo IsNot Nothing Then
                        Dim loLogo As New LinkedResource(sLogo)
                        ' This content id must match the "cid:logo" src in the HTML, or the image
                        ' will not show.
                        loLogo.ContentId = "logo"
                        loView.LinkedResources.Add(loLogo)
                    End If
                    loMessage.AlternateViews.Add(loView)
                End If
                Dim sFile As String = GridReportFileName(psTitle, psSubTitle, ".eml")
                ' The message is written to the .eml file and never sent. Using then disposes it
                ' along with its linked logo.
                MailUtility.Save(loMessage, sFile)
                Process.Start(sFile)
            End Using
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Layout: salutation, a blank line, the title line, tab-separated captions and rows, a blank
    ''' line, the closing, then the non-blank sender lines.
    ''' </summary>
    Private Function GridReportText(ByVal poGrid As T4Grid.T4Grid, ByVal psTitle As String, ByVal psSubTitle As String, ByVal poSettings As Settings.ReportSettings, ByVal pbSelectedOnly As Boolean) As String
        Dim loCols As List(Of T4Grid.GridColumn) = GridReportColumns(poGrid)
        Dim sb As New StringBuilder()
        sb.AppendLine(poSettings.Salutation).AppendLine()
        sb.AppendLine(String.Format("{0} - {1}", psTitle, psSubTitle))
        sb.AppendLine(String.Join(vbTab, loCols.Select(Function(c) c.Caption)))
        For Each loRow As T4Grid.GridRow In GridReportRows(poGrid, pbSelectedOnly)
            sb.AppendLine(String.Join(vbTab, loCols.Select(Function(c) loRow.GetCellDisplayValue(c))))
        Next
        sb.AppendLine().AppendLine(poSettings.Closing)
        ' In plain text, the <br/> breaks in FromPhone become real line breaks.
        For Each sLine As String In {poSettings.FromName, poSettings.FromCompany, poSettings.FromOfficeAddress, poSettings.FromPhone.Replace("<br/>", Environment.NewLine)}
            If Not String.IsNullOrWhiteSpace(sLine) Then sb.AppendLine(sLine)
        Next
        Return sb.ToString()
    End Function

    Private Function GridReportHtml(ByVal poGrid As T4Grid.T4Grid, ByVal psTitle As String, ByVal psSubTitle As String, ByVal poSettings As Settings.ReportSettings, ByVal pbSelectedOnly As Boolean, ByVal psLogoSrc As String) As String
        ' enc turns Nothing into "" before HTML-encoding, so missing settings print as empty.
        Dim enc As Func(Of String, String) = Function(s) System.Net.WebUtility.HtmlEncode(If(s, ""))
        Dim loCols As List(Of T4Grid.GridColumn) = GridReportColumns(poGrid)
        Dim sb As New StringBuilder()
        sb.AppendFormat("<!DOCTYPE html><html><head><meta charset=""utf-8""/><title>{0}</title></head><body>", enc(poSettings.Title))
        ' The src is encoded too, whether it is a file path or "cid:logo".
        If psLogoSrc IsNot Nothing Then sb.AppendFormat("<header><img src=""{0}"" alt=""""/></header>", enc(psLogoSrc))
        sb.AppendFormat("<p>{0}</p><p>{1}</p>", enc(poSettings.Salutation), enc(poSettings.Description))
        sb.AppendFormat("<h3>{0} - {1}</h3><table border=""1"" cellspacing=""0"" cellpadding=""3""><tr>", enc(psTitle), enc(psSubTitle))
        For Each loCol As T4Grid.GridColumn In loCols
            sb.AppendFormat("<th>{0}</th>", enc(loCol.Caption))
        Next
        sb.Append("</tr>")
        ' The rows are the selected ones, or every visible row when none is selected or
        ' pbSelectedOnly is False.
        For Each loRow As T4Grid.GridRow In GridReportRows(poGrid, pbSelectedOnly)
            sb.Append("<tr>")
            For Each loCol As T4Grid.GridColumn In loCols
                sb.AppendFormat("<td>{0}</td>", enc(loRow.GetCellDisplayValue(loCol)))
            Next
            sb.Append("</tr>")
        Next
        sb.Append("</table>")
        sb.AppendFormat("<p>{0}</p><p>", enc(poSettings.Closing))
        ' FromPhone is added without encoding, so its <br/> breaks stay markup. The other lines
        ' are encoded; because enc turns Nothing into "", the blank check drops them.
        For Each sLine As String In {enc(poSettings.FromName), enc(poSettings.FromCompany), enc(poSettings.FromOfficeAddress), poSettings.FromPhone}
            If Not String.IsNullOrWhiteSpace(sLine) Then sb.Append(sLine).Append("<br/>")
        Next
        sb.AppendFormat("</p><footer><section>{0}</section><section>{1}</section></footer></body></html>", enc(poSettings.Copyright), enc(poSettings.Disclaimer))
        Return sb.ToString()
    End Function

    ''' <summary>The logo file (relative paths are taken from the data folder), or Nothing when there is none.</summary>
    Private Function GridReportLogoPath(ByVal poSettings As Settings.ReportSettings) As String
        ' A blank logo name means no logo at all.
        If String.IsNullOrWhiteSpace(poSettings.LogoFilename) Then Return Nothing
        Dim sPath As String = poSettings.LogoFilename
        ' A relative name is resolved against the data folder: "logo.png" becomes the full path of
        ' logo.png inside that folder.
        If Not Path.IsPathRooted(sPath) Then sPath = Path.GetFullPath(Path.Combine(GlobalCore.Host.GetDataPath(), sPath))
        ' A missing file gives Nothing, so the report is built without a logo instead of failing.
        Return If(File.Exists(sPath), sPath, Nothing)
    End Function

    ''' <summary>A new file in the data folder's Reports folder named by the titles and the time.</summary>
    Private Function GridReportFileName(ByVal psTitle As String, ByVal psSubTitle As String, ByVal psExtension As String) As String
        Dim sFolder As String = Path.Combine(GlobalCore.Host.GetDataPath(), "Reports")
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(sFolder)
        ' The name holds the titles, then the day, the month abbreviation, the year and the HHmmss
        ' time.
        Dim sName As String = String.Format("{0} {1} {2:d MMM yyyy HHmmss}", psTitle, psSubTitle, HighResolutionDateTime.Now)
        ' Each character not allowed in a file name becomes "_", so a title such as "P/L" gives
        ' "P_L".
        For Each c As Char In Path.GetInvalidFileNameChars()
            sName = sName.Replace(c, "_"c)
        Next
        Return Path.Combine(sFolder, sName & psExtension)
    End Function


End Module
