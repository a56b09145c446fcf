' Turns FIX log rows selected in a grid into translated text, holds it in small owned dialogs and
' copies it to the clipboard, and rebuilds market-data depth books from snapshot and incremental
' messages. TranslateFIXMessages and BuildMarketDataBooks read the LogItem in column 5 of each
' selected row, build one dialog per message or per market through BuildTranslatedForm when
' display is asked for, and collect the same text for the clipboard. Those dialogs are only shown
' later, by StackTranslatedDialogs or TileTranslatedDialogs, usually chosen through
' RelocateTranslatedDialogs. Fields longer than mciMaxFieldSize are shown cut short, and a SHA-256
' of the first 127 value characters is kept in mdEncodedFields so a right-click on the cut line
' can recover, and with Alt decompress, the whole field. Closing any dialog removes it from the
' dialog list and the location map and empties the checksum map.
Imports System.Text
Imports DALLEDEX

Public Class FixTranslator

	''' <summary>
	''' Length above which a field counts as long, and fields are then cut to 255 characters plus
	''' the indicator. It also caps the selection at 255 rows when TranslateFIXMessages builds
	''' dialogs without Shift held.
	''' </summary>
	Private Const mciMaxFieldSize As Integer = 256
	Private Const mcsContinuationIndicator As String = "..."
	''' <summary>
	''' Dictionary-backed translator loaded in the constructor; TranslateFIXMessages also reads and
	''' rewrites tag values through it after each Translate call.
	''' </summary>
	Private moFIXTagValueTranslator As Messages.FIXTagValue
	''' <summary>
	''' Every built dialog not yet closed; oFrm_Close removes entries, so loops that close dialogs
	''' iterate over a copy.
	''' </summary>
	Private mlTranslatedDialogs As List(Of Form)
	''' <summary>
	''' Positions recorded by TileTranslatedDialogs; RelocateTranslatedDialogs treats a non-empty
	''' map as the signal to cascade instead of tile.
	''' </summary>
	Private mdTranslatedDialogLocations As Dictionary(Of Form, Point)
	''' <summary>
	''' Maps the SHA-256 hex of the first 127 value characters of a long field to its full "tag =
	''' value" text; filled during translation, read on right-click, emptied whenever any dialog
	''' closes.
	''' </summary>
	Private mdEncodedFields As Dictionary(Of String, String)
	Private moParentForm As Form
	Private moGrid As T4Grid.T4Grid
	''' <summary>
	''' Only one tooltip lives at a time; ShowToolTip disposes the previous one before creating the
	''' next.
	''' </summary>
	Private moToolTip As System.Windows.Forms.ToolTip

#Region " Constructors - Destructors "
	''' <summary>
	''' Needs the owner form for dialog ownership and placement, and the grid for selected rows and
	''' the wait cursor. The built-in schema is loaded with the reload flag set.
	''' </summary>
	Public Sub New(ByVal poParentForm As Form, ByVal poGrid As T4Grid.T4Grid)
		moParentForm = poParentForm
		moGrid = poGrid
		'Set the schema file. Set the bit if the existing dictionary should be destroyed and reloaded.
		moFIXTagValueTranslator = New Messages.FIXTagValue()
		moFIXTagValueTranslator.LoadDictionary(My.Resources.translator.xmlSchema, True)
		mlTranslatedDialogs = New List(Of Form)
		mdTranslatedDialogLocations = New Dictionary(Of Form, Point)
		mdEncodedFields = New Dictionary(Of String, String)
	End Sub
#End Region

#Region " Util Functions "
	''' <summary>
	''' Recovers the full text of a field that was cut for display: for input longer than 256
	''' characters it hashes the first 127 characters of the part after the first "=" (or of the
	''' whole line when there is no "="), and returns the stored "tag = value" text on a hit. Short
	''' input, or a hash not held in mdEncodedFields, comes back unchanged, so recovery only works
	''' while the checksums recorded by TranslateFIXMessages are still held.
	''' </summary>
	Private Function GetCompressedField(ByRef psTargetString As String) As String
		Dim lsFieldcksum As String = String.Empty
		GetCompressedField = psTargetString
		Dim lsOut As String = psTargetString
		If IsContinuationField(psTargetString) = True Then
			lsFieldcksum = String.Empty
			Dim larr() As String = psTargetString.Split("=")
			Dim liCnt As Integer = larr.Length
			Select Case liCnt
				Case Is > 1
					lsFieldcksum = GetCheckSum(larr(1).Trim.Substring(0, 127))
				Case Is > 0
					lsFieldcksum = GetCheckSum(larr(0).Trim.Substring(0, 127))
				Case Else
					Exit Function
			End Select
			If mdEncodedFields.ContainsKey(lsFieldcksum) = True Then
				lsOut = mdEncodedFields.Item(lsFieldcksum)
			End If
		End If
		GetCompressedField = lsOut
	End Function

	''' <summary>
	''' Accepts only strings whose trimmed length is a multiple of four and which consist of base-64
	''' letters, digits, "+" and "/" followed by at most three "=" characters.
	''' </summary>
	Private Function isBase64Encoded(ByRef psTargetString As String) As Boolean
		Return psTargetString.Trim.Length Mod 4 = 0 AndAlso _
					System.Text.RegularExpressions.Regex.IsMatch(psTargetString, "^[a-zA-Z0-9\+/]*={0,3}$", Text.RegularExpressions.RegexOptions.None)
	End Function

	''' <summary>
	''' Spaces are turned back into "+" and the text is padded with "=" to a multiple of four before
	''' decoding; 127 characters leave a remainder of 3, so one "=" is added to reach 128. The
	''' decoded bytes are hashed with SHA-256 and returned as uppercase hex without dashes. Input
	''' failing the base-64 check, or any exception, gives an empty string, which callers treat as
	''' no checksum.
	''' </summary>
	Private Function GetCheckSum(psTargetStream As String) As String
		Dim lsOut As String = String.Empty
		Try
			Dim lsSource As String = psTargetStream.Trim.Replace(" ", "+")
			Dim lsrem As Integer = lsSource.Length Mod 4
			If lsrem > 0 Then lsSource = lsSource.PadRight(lsSource.Length + 4 - lsrem, "=")
			If isBase64Encoded(lsSource) = True Then
				Dim lsha As New Security.Cryptography.SHA256Managed()
				Dim larrbCmpRsp As Byte() = Convert.FromBase64String(lsSource)
				lsOut = BitConverter.ToString(lsha.ComputeHash(larrbCmpRsp)).Replace("-", String.Empty)
			End If
		Catch exc As Exception
			Return String.Empty
		End Try
		Return lsOut
	End Function

	''' <summary>
	''' Cuts a string longer than 256 characters to its first 255 and appends "...", so a
	''' 300-character field becomes 258 characters; shorter, blank or Nothing input is returned as
	''' is.
	''' </summary>
	Private Function GetContinuationField(ByVal psTargetString As String) As String
		If String.IsNullOrWhiteSpace(psTargetString) = False Then
			If psTargetString.Length > mciMaxFieldSize Then
				Return psTargetString.Substring(0, mciMaxFieldSize - 1) & mcsContinuationIndicator
			End If
		End If
		Return psTargetString
	End Function

	''' <summary>
	''' True only when the field starts with tag 554 and its "=", as in "554=..."; the length test
	''' keeps Substring from failing on shorter input.
	''' </summary>
	Private Function IsPasswordField(psTargetString As String) As Boolean
		Return String.IsNullOrWhiteSpace(psTargetString) = False AndAlso psTargetString.Length > 3 AndAlso psTargetString.Substring(0, 4) = "554="
	End Function

	''' <summary>
	''' Replaces the whole field with a fixed mask, so the shown text reveals neither the value nor
	''' its length; blank input gives Nothing.
	''' </summary>
	Private Function HidePasswordField(psTargetString As String) As String
		Dim lsOut As String = Nothing
		If String.IsNullOrWhiteSpace(psTargetString) = False Then
			lsOut = "554=***"
		End If
		Return lsOut
	End Function

	''' <summary>
	''' Uses the same threshold as GetContinuationField, so every field flagged here is one that
	''' gets cut there.
	''' </summary>
	Private Function IsContinuationField(ByVal psTargetString As String) As Boolean
		If String.IsNullOrWhiteSpace(psTargetString) = False Then
			Return psTargetString.Length > mciMaxFieldSize
		End If
		Return False
	End Function

	''' <summary>
	''' The text is cut the same way as long fields to keep the tooltip readable; it appears after
	''' 100 ms and hides after five seconds.
	''' </summary>
	Private Sub ShowToolTip(ByVal psDescription As String, ByVal psParentForm As IWin32Window)
		If moToolTip IsNot Nothing Then moToolTip.Dispose()
		moToolTip = New System.Windows.Forms.ToolTip()
		Dim loTooltip As System.Windows.Forms.ToolTip = moToolTip
		loTooltip.AutoPopDelay = 5000
		loTooltip.InitialDelay = 100
		loTooltip.ReshowDelay = 5000
		loTooltip.ShowAlways = True
		psDescription = GetContinuationField(psDescription)
		loTooltip.Show(psDescription, psParentForm)
	End Sub
#End Region

#Region " Dialog Functions "
	''' <summary>
	''' Builds, but does not show, an auto-sized tool window owned by the main form, with the
	''' translated text in a label at Controls(0). Raw text, when given, is kept in a hidden label
	''' at Controls(1); oFrm_Keydown and ClipboardCopyAllActiveDialogs read these two positions, so
	''' the add order matters. Returns Nothing if any step throws, which callers check.
	''' </summary>
	Private Function BuildTranslatedForm(ByVal psForm As String, ByVal psLabel As String, Optional ByVal psAdditionalText As String = Nothing, Optional ByVal peWindowStyle As FormBorderStyle = FormBorderStyle.FixedToolWindow) As Form
		Dim loLbl As New System.Windows.Forms.Label
		Try

			loLbl.Font = New Font("TCourierNew", 11, FontStyle.Regular, GraphicsUnit.Pixel)
			loLbl.AutoSize = True
			loLbl.BackColor = Color.FromArgb(235, 245, 252)
			loLbl.Text = psLabel
			' Right-clicks on the label are what let the user pick a line for extraction, copying
			' or decompression.
			AddHandler loLbl.MouseDown, AddressOf oLbl_MouseDown

			Dim loFrm As New Form
			loFrm.AutoSizeMode = AutoSizeMode.GrowAndShrink
			loFrm.AutoSize = True
			loFrm.MinimizeBox = False
			loFrm.MaximizeBox = False
			loFrm.FormBorderStyle = peWindowStyle
			loFrm.BackColor = loLbl.BackColor
			loFrm.Text = psForm
			loFrm.Controls.Add(loLbl)
			' Manual placement leaves positioning to the stack and tile routines.
			loFrm.StartPosition = FormStartPosition.Manual
			loFrm.Owner = moParentForm

			If String.IsNullOrWhiteSpace(psAdditionalText) = False Then
				Dim loAdtLbl As New System.Windows.Forms.Label
				loAdtLbl.Text = psAdditionalText
				loAdtLbl.Visible = False
				loFrm.Controls.Add(loAdtLbl)
			End If
			AddHandler loFrm.KeyDown, AddressOf oFrm_Keydown
			AddHandler loFrm.FormClosed, AddressOf oFrm_Close
			Return loFrm
		Catch exc As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Same layout as BuildTranslatedForm, content at Controls(0) and optional hidden Controls(1),
	''' but with a scrollable multi-line text box filling a resizable window placed at the owner's
	''' location, suited to large decompressed payloads. The text box gets no MouseDown handler, so
	''' its lines cannot be picked by right-click.
	''' </summary>
	Private Function BuildDecompressedForm(ByVal psForm As String, ByVal psTextContent As String, Optional ByVal psAdditionalText As String = Nothing) As Form
		Dim loLbl As New System.Windows.Forms.TextBox
		Try

			loLbl.Font = New Font("TCourierNew", 11, FontStyle.Regular, GraphicsUnit.Pixel)
			loLbl.AutoSize = True
			loLbl.BackColor = Color.FromArgb(235, 245, 252)
			loLbl.ScrollBars = ScrollBars.Vertical
			loLbl.WordWrap = True
			loLbl.Multiline = True
			loLbl.BorderStyle = BorderStyle.None
			loLbl.Dock = DockStyle.Fill
			loLbl.Text = psTextContent

			Dim loFrm As New Form
			loFrm.AutoSizeMode = AutoSizeMode.GrowOnly
			loFrm.AutoSize = True
			loFrm.MinimizeBox = True
			loFrm.MaximizeBox = True
			loFrm.FormBorderStyle = FormBorderStyle.SizableToolWindow
			loFrm.Location = moParentForm.Location
			loFrm.BackColor = loLbl.BackColor
			loFrm.Text = psForm
			loFrm.Controls.Add(loLbl)
			loFrm.StartPosition = FormStartPosition.Manual
			loFrm.Owner = moParentForm

			If String.IsNullOrWhiteSpace(psAdditionalText) = False Then
				Dim loAdtLbl As New System.Windows.Forms.Label
				loAdtLbl.Text = psAdditionalText
				loAdtLbl.Visible = False
				loFrm.Controls.Add(loAdtLbl)
			End If
			AddHandler loFrm.KeyDown, AddressOf oFrm_Keydown
			AddHandler loFrm.FormClosed, AddressOf oFrm_Close
			Return loFrm
		Catch exc As Exception
			Return Nothing
		End Try
	End Function

	Private Sub oLbl_MouseDown(sender As Object, e As MouseEventArgs)
		'Verify this is the label we wish to update and the appropriate button pressed.  Only right button clicks should update the screen.
		Try
			If e.Button = Windows.Forms.MouseButtons.Right Then
				Dim loLbl As Label = CType(sender, Label)
				' Line height in pixels is line spacing times font size over em height from the
				' font family metrics, and the clicked row is the floor of the click Y over that
				' height; with a 13-pixel height, a click at Y = 30 selects row 2, the third line
				' of the label.
				Dim ldSingleHeight As Double = (loLbl.Font.FontFamily.GetLineSpacing(FontStyle.Regular) * loLbl.Font.Size) / loLbl.Font.FontFamily.GetEmHeight(FontStyle.Regular)
				Dim liLines As Integer = Math.Floor(e.Y / ldSingleHeight)
				' Lines are split on carriage return and each is trimmed, which drops the line
				' feed left from CR LF pairs; a click below the last line does nothing.
				Dim lsLines() As String = loLbl.Text.Split(vbCr)
				If liLines < lsLines.Length Then
					Dim line = lsLines(liLines).Trim
					If String.IsNullOrWhiteSpace(line) = False Then
						' A Nothing result makes the Split below throw, which the empty Catch
						' absorbs, leaving tooltip and clipboard untouched.
						Dim lsOut As String = EditSelectedLabelLine(line, sender)
						Dim larrChanges As String() = lsOut.Split(vbCr)
						' Multi-line results are too long for a tooltip, so only their size is
						' shown; CInt rounds, so 3,000 characters reports 3 kb.
						If larrChanges.Length > 1 Then
							ShowToolTip("Refer to Clipboard for decompressed and translated content of size (" & CStr(CInt(lsOut.Length / 1024)) & " kb)", loLbl)
						Else
							ShowToolTip(lsOut, loLbl)
						End If
						' The clipboard always receives the full result, also when the tooltip
						' shows a cut version.
						System.Windows.Forms.Clipboard.SetText(lsOut)
					End If
				End If
			End If
		Catch exc As Exception
		End Try
	End Sub

	''' <summary>
	''' Chooses what to extract from a clicked line by the exact modifier set held: Ctrl gives the
	''' whole line, or the bracketed tag name when Caps Lock is on; Shift gives the compact
	''' tag=value pair; Alt decompresses the field into a new dialog; no modifier gives the value,
	''' translated when Caps Lock is on, else the untranslated value of the recovered full field.
	''' Combinations such as Ctrl+Shift fall into Case Else.
	''' </summary>
	Private Function EditSelectedLabelLine(psLine As String, Optional ByVal poForm As Object = Nothing) As String
		EditSelectedLabelLine = Nothing
		If String.IsNullOrWhiteSpace(psLine) = False Then
			Select Case Control.ModifierKeys
				Case Keys.Control
					If Control.IsKeyLocked(Keys.Capital) = True Then
						EditSelectedLabelLine = GetTagName(psLine)
					Else
						EditSelectedLabelLine = psLine
					End If
				Case Keys.Shift
					EditSelectedLabelLine = GetTagValuePair(psLine)
				Case Keys.Alt
					'Decompress the field and open another window for it.
					moGrid.Cursor = Cursors.WaitCursor
					Try
					' The cut line is swapped for the full stored field first, since only the
					' complete base-64 text can be decoded and decompressed.
					psLine = GetCompressedField((psLine))
					EditSelectedLabelLine = GetTagValue((psLine), False)
					EditSelectedLabelLine = DecompressZlib(EditSelectedLabelLine)
					'Display the translated compressed field.
					Dim lsDescription As String = Nothing
					If poForm IsNot Nothing Then
						' The clicked label's whole text heads the new window, followed by the
						' decompressed content.
						lsDescription = CType(poForm, Label).Text & vbCrLf
					End If
					Dim loDescform As Form = BuildDecompressedForm((psLine), (lsDescription & EditSelectedLabelLine))
					If loDescform IsNot Nothing Then
						loDescform.Show()
						loDescform.BringToFront()
						If poForm IsNot Nothing Then
							' The label's parent is the dialog it sits in, so the new window opens
							' 10 pixels right of and below that dialog.
							Dim loOrgFrm As Form = CType(CType(poForm, Label).Parent, Form)
							loDescform.Location = New Point((loOrgFrm.Location.X + 10), (loOrgFrm.Location.Y + 10))
						Else
							loDescform.Location = New Point((loDescform.Location.X + 10), (loDescform.Location.Y + 10))
						End If
						' Registering the window lets stacking, tiling, copy-all and ClearDialogs
						' reach it.
						mlTranslatedDialogs.Add(loDescform)
					End If
					Finally
					' Finally restores the cursor even when decoding or decompression throws; the
					' exception still reaches oLbl_MouseDown.
					moGrid.Cursor = Cursors.Default
					End Try
				Case Else
					If Control.IsKeyLocked(Keys.Capital) = True Then
						EditSelectedLabelLine = GetTagValue((psLine), True)
					Else
						psLine = GetCompressedField((psLine))
						EditSelectedLabelLine = GetTagValue((psLine), False)
					End If
			End Select
		End If
	End Function

	''' <summary>
	''' Expects space-separated tokens with a lone "=" token and returns everything after the first
	''' such token, joined by single spaces. Without translation, text from the first "(" on is
	''' dropped first: "35 = A (Logon)" gives "A", and with translation "A (Logon)". A line with no
	''' "=" token, or nothing after it, gives an empty string.
	''' </summary>
	Private Function GetTagValue(psLine As String, Optional ByVal pbWithTranslation As Boolean = False) As String
		GetTagValue = Nothing
		Dim larrline As String()
		If pbWithTranslation Then
			larrline = psLine.Trim.Split(" "c)
		Else
			larrline = psLine.Split("(")(0).Trim.Split(" "c)
		End If
		For counter As Integer = 0 To larrline.Length - 1
			If larrline(counter) = "=" AndAlso
								larrline.Length > counter + 1 Then
				'Its found.
				For subcounter As Integer = counter + 1 To larrline.Length - 1
					GetTagValue = GetTagValue & larrline(subcounter) & " "
				Next
				Exit For
			End If
		Next
		Return If(GetTagValue, String.Empty).Trim
	End Function

	''' <summary>
	''' Returns the text between the first character and the first "]", trimmed: "[MsgType] 35 = A"
	''' gives "MsgType". One character or less before any "]" gives Nothing.
	''' </summary>
	Private Function GetTagName(psLine As String) As String
		GetTagName = Nothing
		If String.IsNullOrWhiteSpace(psLine) = False Then
			Dim larrline As String() = psLine.Trim.Split("]")
			If larrline.Length > 0 Then
				If larrline(0).Length > 1 Then
					GetTagName = larrline(0).Substring(1).Trim
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Glues the token before the first "=" token, the "=" and the value tokens, with no spaces
	''' around "=": "35 = A (Logon)" gives "35=A". Text from the first "(" on is ignored, and a line
	''' without an "=" token gives Nothing.
	''' </summary>
	Private Function GetTagValuePair(psLine As String) As String
		GetTagValuePair = Nothing
		Dim larrline As String() = psLine.Split("(")(0).Trim.Split(" "c)
		For counter As Integer = 0 To larrline.Length - 1
			If larrline(counter) = "=" Then
				GetTagValuePair = larrline(counter - 1) & larrline(counter)

				If larrline.Length > counter + 1 Then
					'Its found.
					For subcounter As Integer = counter + 1 To larrline.Length - 1
						GetTagValuePair = GetTagValuePair & larrline(subcounter) & " "
					Next
				End If
				Exit For
			End If
		Next
		If String.IsNullOrWhiteSpace(GetTagValuePair) = False Then
			GetTagValuePair = GetTagValuePair.Trim()
		End If
	End Function

	''' <summary>
	''' Reverses the display encoding: spaces back to "+", padding with "=" to a multiple of four,
	''' base-64 decoding, then a zlib decompress through APICompression. A result of one byte or
	''' less gives Nothing; otherwise the bytes are read as ASCII and passed through
	''' TranslateChartDataTags. Invalid base-64 throws to the caller.
	''' </summary>
	Private Function DecompressZlib(ByVal psEncodedCompressed As String) As String
		DecompressZlib = Nothing
		If String.IsNullOrWhiteSpace(psEncodedCompressed) = False Then
			Dim ldmarkersize As Double = 0.0
			Dim larrbrqst As Byte() = New Byte(-1) {}
			Dim lsSource As String = psEncodedCompressed.Replace(" ", "+")
			Dim lsrem As Integer = lsSource.Length Mod 4
			If lsrem > 0 Then lsSource = lsSource.PadRight(lsSource.Length + 4 - lsrem, "=")
			Dim larrbSource As Byte() = Convert.FromBase64String(lsSource)
			Dim loCompress As New Messages.FIXUtil.APICompression
			larrbrqst = loCompress.CompressionZlib(larrbSource, IO.Compression.CompressionMode.Decompress, ldmarkersize, True)
			If larrbrqst.Length > 1 Then
				DecompressZlib = TranslateChartDataTags(Encoding.ASCII.GetString(larrbrqst))
			End If
		End If
	End Function

	''' <summary>
	''' Runs the decompressed tag stream through the translator with its second argument False,
	''' splits the result on carriage returns, strips line feeds and NUL characters from each end
	''' and keeps only non-blank lines, each ended with the platform newline. Nothing or empty input
	''' gives an empty string.
	''' </summary>
	Private Function TranslateChartDataTags(psUncompressedChartDataTags As String) As String
		Dim loSB As New System.Text.StringBuilder
		If psUncompressedChartDataTags IsNot Nothing AndAlso psUncompressedChartDataTags.Length > 0 Then
			Dim larrlines() As String = moFIXTagValueTranslator.Translate(psUncompressedChartDataTags, False).Split(vbCr)
			For liCnt As Int32 = 0 To larrlines.Length - 1
				Dim lsTranslatedTag As String = larrlines(liCnt).Trim(vbLf, vbNullChar)
				If String.IsNullOrWhiteSpace(lsTranslatedTag) = False Then
					loSB.AppendLine(lsTranslatedTag.Trim())
				End If
			Next
		End If
		Return loSB.ToString
	End Function
#End Region

#Region " Dialog Events "
	''' <summary>
	''' Ctrl+C copies the dialog title, the hidden raw text at Controls(1) when present, and the
	''' shown text at Controls(0), separated by blank lines; Ctrl+D or Ctrl+X closes the dialog.
	''' Only Ctrl alone counts as the modifier.
	''' </summary>
	Private Sub oFrm_Keydown(sender As Object, e As KeyEventArgs)
		Try
			Dim loFrm As Form = CType(sender, Form)
			If e.Modifiers = Keys.Control Then
				Select Case e.KeyCode
					Case Keys.C
						System.Windows.Forms.Clipboard.SetText(loFrm.Text & vbCrLf & vbCrLf & If(loFrm.Controls.Count > 1, loFrm.Controls(1).Text & vbCrLf & vbCrLf, String.Empty) & loFrm.Controls(0).Text)
					Case Keys.D, Keys.X
						loFrm.Close()
				End Select
			End If
		Catch exc As Exception

		End Try
	End Sub

	''' <summary>
	''' Keeps the shared collections in step with open windows. Closing any dialog also empties the
	''' whole checksum map, so full-field recovery in every other open dialog stops until messages
	''' are translated again.
	''' </summary>
	Private Sub oFrm_Close(sender As Object, e As FormClosedEventArgs)
		Try
			Dim loFrm As Form = CType(sender, Form)
			If loFrm IsNot Nothing Then
				mlTranslatedDialogs.Remove(loFrm)
				mdTranslatedDialogLocations.Remove(loFrm)
				mdEncodedFields.Clear()
			End If
		Catch exc As Exception

		End Try
	End Sub
#End Region

#Region " Events "

	''' <summary>
	''' Delegates to the translator's Clear; the dialog collections are left as they are.
	''' </summary>
	Public Sub Clear()
		moFIXTagValueTranslator.Clear()
	End Sub

	''' <summary>
	''' For each selected row whose category starts with "FIX", builds a timestamped translated view
	''' of the message, registers long fields for later recovery, masks the password on logon and
	''' user-request messages, and optionally builds a dialog for it. All collected texts go to the
	''' clipboard in one block. A non-blank psProgressText is rewritten after each row to report
	''' progress.
	''' </summary>
	Public Sub TranslateFIXMessages(Optional ByVal pbBuildForDisplay As Boolean = True, Optional ByRef psProgressText As String = Nothing)
		Dim larrLogs() As T4Grid.GridRow = moGrid.SelectedRows
		' Shift held at call time lifts the row limit applied below.
		Dim lbBuilFirstLine As Boolean = pbBuildForDisplay = True AndAlso (Control.ModifierKeys And Keys.Shift) <> Keys.Shift
		' AndAlso binds tighter than OrElse, so this reads: any non-empty selection when dialogs
		' are not built or Shift is held, otherwise fewer than 256 rows. Nothing happens when the
		' translator has no dictionary.
		If larrLogs.Length > 0 AndAlso lbBuilFirstLine = False OrElse (lbBuilFirstLine AndAlso larrLogs.Length > 0 AndAlso larrLogs.Length < mciMaxFieldSize) Then

			If moFIXTagValueTranslator.isDictionaryAvailable = True Then
				Dim larrProgressText() As String = Nothing
				If String.IsNullOrWhiteSpace(psProgressText) = False Then
					larrProgressText = psProgressText.Split(" "c)
					' The last word becomes the total shown in later updates: for "Reading 1,234
					' of 5,000" slot 0 becomes "5,000", and after the third row the text reads "3
					' Lines of 5,000". With two words or fewer, the first word is used.
					If larrProgressText.Length > 2 Then larrProgressText(0) = larrProgressText(larrProgressText.Length - 1)
				End If
				Dim llTranslatedLines As New List(Of String)
				Dim loTitle As New Text.StringBuilder
				Dim loTranslatedLine As New Text.StringBuilder
				Dim loToolTipTranslatedLine As New Text.StringBuilder
				Dim loChartMatic As New Text.StringBuilder
				For liCnt As Integer = 0 To larrLogs.Length - 1
					Try
						' Column 5 of each grid row holds the LogItem; a row that fails to cast,
						' or any later error, is skipped by the Catch.
						Dim loLgt As LogItem = CType(larrLogs(liCnt)(5), LogItem)
						' The category must be longer than three characters and start with "FIX";
						' the title later drops those three letters.
						If loLgt.TypeCategory.Length > 3 AndAlso loLgt.TypeCategory.Substring(0, 3) = "FIX" Then
							Dim lsRawLine As String = Encoding.ASCII.GetString(loLgt.Message.Bytes)
							loTranslatedLine.Clear()
							loTranslatedLine.Append(String.Format("{0:[dd-MMM-yyyy] HH:mm:ss.fffffff}", New Date(loLgt.Time.Ticks)))
							loTranslatedLine.Append(vbCrLf)
							loTranslatedLine.Append(vbCrLf)
							' FIX fields are separated by the SOH character, code 1.
							Dim larrSents() As String = lsRawLine.Split(ChrW(1))
							' Logon and user request messages carry the password (tag 554), which is masked.
							Dim lbHidePassword As Boolean = (loLgt.Message.MessageType = DALLEDEX.Messages.MessageType.FIXLogon Or loLgt.Message.MessageType = DALLEDEX.Messages.MessageType.FIXUserRequest)
							Dim loToolTipSent As New Text.StringBuilder
							Dim lsField As String = Nothing
							Dim lsFieldcksum As String = Nothing
							For Each liRawTranslatedField As String In larrSents
								lsField = liRawTranslatedField
								' Long fields are shown cut, and the first 127 characters of their
								' value are hashed so GetCompressedField can later find the full
								' text from the cut line, which still holds the first 255
								' characters. Only the first full text for a given checksum is
								' kept.
								If IsContinuationField(liRawTranslatedField) Then
									Dim lsDescField As String = GetContinuationField(liRawTranslatedField)
									Dim larr As String() = lsDescField.Split("=")
									If larr.Length > 1 Then
										Dim larrtuple As String() = liRawTranslatedField.Split("=")
										lsFieldcksum = GetCheckSum(larrtuple(1).Substring(0, 127))
										'Set the field checksum in the Encoded Fields Dictionary.
										'If a continuation field is encountered, the field will not match the checksum and the decompression will fail.
										If lsFieldcksum <> String.Empty AndAlso mdEncodedFields.ContainsKey(lsFieldcksum) = False Then mdEncodedFields(lsFieldcksum) = larrtuple(0) & " = " & larrtuple(1)
										lsField = lsDescField
									End If
								ElseIf lbHidePassword AndAlso IsPasswordField(liRawTranslatedField) = True Then
									lsField = HidePasswordField(liRawTranslatedField)
								End If
								loToolTipSent.Append(lsField)
								loToolTipSent.Append("|")
							Next
							' Fields are joined with "|"; when the raw message ends in SOH the
							' split leaves an empty last element, so the builder ends in "||" and
							' dropping two characters removes both before translation.
							loTranslatedLine.Append(moFIXTagValueTranslator.Translate(loToolTipSent.ToString.Substring(0, loToolTipSent.Length - 2), True))

							loTitle.Clear()
							loTitle.Append(loLgt.TypeCategory.ToString.Substring(3).ToUpper)
							loTitle.Append(" (")
							loTitle.Append(loLgt.DirThread.ToLower)
							loTitle.Append(" ")
							' Tag 34 is read through the translator after Translate has processed
							' this message; the title is the category without "FIX", upper-cased,
							' plus the lower-cased direction.
							loTitle.Append(moFIXTagValueTranslator.FIXTagValue(34))
							loTitle.Append(")")

							' The raw copy masks the password but keeps long fields whole, unlike
							' the text sent to the translator.
							Dim lsRawSent As String = String.Join("|", Array.ConvertAll(Of String, String)(larrSents, Function(lsSent) If(lbHidePassword AndAlso IsPasswordField(lsSent), HidePasswordField(lsSent), lsSent)))

							'Beginning sent
							loToolTipTranslatedLine.Clear()
							' Clipboard entry: one-based row number and title, then the raw
							' message, then the timestamped translation, each block separated by
							' blank lines.
							loToolTipTranslatedLine.Append((liCnt + 1).ToString)
							loToolTipTranslatedLine.Append(" - ")
							loToolTipTranslatedLine.Append(loTitle.ToString)
							loToolTipTranslatedLine.Append(vbCrLf)
							loToolTipTranslatedLine.Append(vbCrLf)
							loToolTipTranslatedLine.Append(lsRawSent)
							loToolTipTranslatedLine.Append(vbCrLf)
							loToolTipTranslatedLine.Append(vbCrLf)
							'Ending sent
							loToolTipTranslatedLine.Append(loTranslatedLine.ToString)
							loToolTipTranslatedLine.Append(vbCrLf)
							loToolTipTranslatedLine.Append(vbCrLf)
							llTranslatedLines.Add(loToolTipTranslatedLine.ToString)
							If pbBuildForDisplay = True Then
								' The raw text goes into the dialog's hidden label so Ctrl+C and
								' copy-all can include it; the dialog stays hidden until stacked
								' or tiled.
								Dim loDescform As Form = BuildTranslatedForm(loTitle.ToString, loTranslatedLine.ToString, lsRawSent, FormBorderStyle.FixedToolWindow)
								If loDescform IsNot Nothing Then
									mlTranslatedDialogs.Add(loDescform)
								Else
									' When no dialog could be built the entry is taken back out of
									' the clipboard list, and for market-data snapshots the
									' compressed tag 355 is decompressed instead.
									llTranslatedLines.Remove(loToolTipTranslatedLine.ToString)
									If loLgt.TypeCategory.ToString.Substring(3).ToUpper = "MARKETDATASNAPSHOT" Then
										'Decompress the field and open another window for it.
										moGrid.Cursor = Cursors.WaitCursor
										Try
										Dim lsCompressed As String = moFIXTagValueTranslator.FIXTagValue(355)
										If String.IsNullOrWhiteSpace(lsCompressed) = False Then
											'Display the translated compressed field.
											Dim lsDecompressed As String = DecompressZlib(lsCompressed)
											' Tag 355 is shortened to 10 characters plus "..."
											' before the message is translated again, so the
											' clipboard gets a readable header followed by the
											' full decompressed content.
											moFIXTagValueTranslator.FIXTagValue(355) = lsCompressed.Substring(0, 10) & mcsContinuationIndicator
											loChartMatic.AppendLine(moFIXTagValueTranslator.Translate())
											If String.IsNullOrWhiteSpace(lsDecompressed) = False Then
												loChartMatic.Append(lsDecompressed)
												ShowToolTip("Refer to Clipboard for decompressed and translated content of size (" & CStr(CInt(lsDecompressed.Length / 1024)) & " kb)", moGrid)
											End If
										End If
										Finally
										moGrid.Cursor = Cursors.Default
										End Try
									End If
								End If
							End If
							If String.IsNullOrWhiteSpace(psProgressText) = False Then
								' Uses the total taken from the caller's text; row 1234 formats as
								' "1,234 Lines of ...".
								psProgressText = String.Format("{0:#,###,##0} Lines", liCnt + 1) & " of " & larrProgressText(0)
							End If
						End If
					Catch exc As Exception
						'Do nothing but move to the next one.
					End Try
				Next
				If mlTranslatedDialogs.Count > 0 Then moParentForm.Focus()
				For Each lsTranslatedLine As String In llTranslatedLines
					loChartMatic.Append(lsTranslatedLine)
				Next
				' Decompressed snapshot content, if any, comes before the per-message entries; the
				' clipboard is left unchanged when nothing was collected.
				If loChartMatic.Length > 0 Then System.Windows.Forms.Clipboard.SetText(loChartMatic.ToString)
			End If
		End If
	End Sub

	''' <summary>
	''' True as soon as any tag 269 carries 0, 1, 2 or 3; BuildMarketDataBooks skips snapshots for
	''' which this is False. Elements are expected in "tag=value" form, since a 269 without "="
	''' makes index 1 throw.
	''' </summary>
	Public Function isDepthSnapShot(ByVal sParsedTags As String()) As Boolean
		For Each lsTag In sParsedTags
			Dim larrParsed As String() = lsTag.Split("=")
			'Look for the MDEntryType
			Select Case larrParsed(0)
				Case "269"
					Select Case larrParsed(1)
						Case "0", "1", "2", "3"
							Return True
					End Select
			End Select
		Next
		Return False
	End Function
	''' <summary>
	''' Returns the value of the first element whose tag equals psTagName; a blank or non-numeric
	''' name gives Nothing at once, as does a tag that is absent.
	''' </summary>
	Public Function GetTagName(ByVal sParsedTags As String(), ByVal psTagName As String, Optional ByVal piInstance As Integer = 1) As String
		GetTagName = Nothing
		If String.IsNullOrWhiteSpace(psTagName) OrElse IsNumeric(psTagName) = False Then Return GetTagName
		Dim liCnt As Integer = 1
		For Each lsTag As String In sParsedTags
			Dim larrParsed As String() = lsTag.Split("=")
			'larrParsed(0) is the tag, larrParsed(1) is its value.
			If larrParsed(0) = psTagName AndAlso piInstance = liCnt Then
				Return larrParsed(1)
			End If
		Next
	End Function

	''' <summary>
	''' Replays the selected market-data messages into a FixDepthBook keyed by tag 48, else tag 262,
	''' then writes per market a text book with a sequence note, first and last time, and up to ten
	''' rows each of bid, offer, implied bid and implied offer. Existing dialogs are closed first.
	''' Rows are applied in selection order, so later rows update what earlier ones built.
	''' </summary>
	Public Sub BuildMarketDataBooks(Optional ByVal pbBuildForDisplay As Boolean = True, Optional ByRef psProgressText As String = Nothing)
		Dim larrLogs() As T4Grid.GridRow = moGrid.SelectedRows
		Dim lbBuilFirstLine As Boolean = pbBuildForDisplay = True AndAlso (Control.ModifierKeys And Keys.Shift) <> Keys.Shift
		' Unlike TranslateFIXMessages there is no row cap; both branches reduce to a non-empty
		' selection.
		If larrLogs.Length > 0 AndAlso lbBuilFirstLine = False OrElse (lbBuilFirstLine AndAlso larrLogs.Length > 0) Then
			Dim larrProgressText() As String = Nothing
			If String.IsNullOrWhiteSpace(psProgressText) = False Then
				larrProgressText = psProgressText.Split(" "c)
				If larrProgressText.Length > 2 Then larrProgressText(0) = larrProgressText(larrProgressText.Length - 1)
			End If
			Me.ClearDialogs()
			Dim llTranslatedLines As New List(Of String)
			Dim loTitle As New Text.StringBuilder
			Dim loAllBooks As New Text.StringBuilder
			Dim loFixBook As New FixDepthBook
			For liCnt As Integer = 0 To larrLogs.Length - 1
				Try
					Dim loLogItem As LogItem = CType(larrLogs(liCnt)(5), LogItem)
					Select Case loLogItem.Message.MessageType
						Case DALLEDEX.Messages.MessageType.FIXMarketDataSnapshotFullRefresh
							Dim larrTranslatedTagValue As String() = loLogItem.FIX.Split("^"c)
							Dim lsKey As String = Me.GetTagName(larrTranslatedTagValue, "48")
							If String.IsNullOrWhiteSpace(lsKey) Then lsKey = Me.GetTagName(larrTranslatedTagValue, "262")
							If Me.isDepthSnapShot(larrTranslatedTagValue) Then
								'Remove the key and add a new entry.
								loFixBook.RemoveManagedMarket(lsKey)
							Else
								Continue For
							End If
							If String.IsNullOrWhiteSpace(lsKey) = False Then loFixBook.Add(lsKey)
							Dim larr As String() = Nothing
							' The note keeps the first sequence number and the latest one: "100"
							' becomes "100-101" on the next message and "100-102" on the one
							' after.
							Dim lsNote As String = loFixBook(lsKey).Note
							If String.IsNullOrWhiteSpace(lsNote) = False Then
								larr = lsNote.Split("-")
								If larr.Length > 1 Then
									loFixBook(lsKey).Note = larr(0) & "-" & Me.GetTagName(larrTranslatedTagValue, "34")
								Else
									loFixBook(lsKey).Note = lsNote & "-" & Me.GetTagName(larrTranslatedTagValue, "34")
								End If
							Else
								loFixBook(lsKey).Note = Me.GetTagName(larrTranslatedTagValue, "34")
							End If
							loFixBook(lsKey).Note.Trim()
							Dim lsBookScope As String = Nothing
							Dim lsAggregateNumber As String = Nothing
							Dim lsBookType As String = Nothing
							' Entries are flushed on tag 1023, so each entry's 269, 270 and 271
							' must come before its 1023; the holders are reset after each flush so
							' values do not carry into the next entry.
							For Each lsTagRecord As String In larrTranslatedTagValue
								Dim larrtagrecord As String() = lsTagRecord.Split("=")
								Select Case larrtagrecord(0)
									Case "269"
										lsBookType = larrtagrecord(1)
									Case "270"
										lsAggregateNumber = larrtagrecord(1)
									Case "271"
										lsBookScope = larrtagrecord(1)
									Case "1023"
										If loFixBook(lsKey).BookTimeEnd = Nothing Then
											loFixBook(lsKey).BookTimeStart = New Date(loLogItem.Time.Ticks)
										Else
											loFixBook(lsKey).BookTimeEnd = New Date(loLogItem.Time.Ticks)
										End If
										loFixBook.SetSnapshotEntry(lsKey, lsBookType, larrtagrecord(1), lsAggregateNumber, lsBookScope)
										lsBookType = Nothing
										lsAggregateNumber = Nothing
										lsBookScope = Nothing
								End Select
							Next
							If String.IsNullOrWhiteSpace(psProgressText) = False Then
								psProgressText = String.Format("{0:#,###,##0} Lines", liCnt + 1) & " of " & larrProgressText(0)
							End If
						Case DALLEDEX.Messages.MessageType.FIXMarketDataIncrementalRefresh
							Dim larrTranslatedTagValue As String() = loLogItem.FIX.Split("^"c)
							Dim lsBookLevel As String = Nothing
							Dim lsBookPrice As String = Nothing
							Dim lsBookScope As String = Nothing
							Dim lsBookType As String = Nothing
							Dim lsUpdateAction As String = Nothing
							Dim lsKey As String = Me.GetTagName(larrTranslatedTagValue, "48")
							If String.IsNullOrWhiteSpace(lsKey) Then lsKey = Me.GetTagName(larrTranslatedTagValue, "262")
							If String.IsNullOrWhiteSpace(lsKey) = False Then loFixBook.Add(lsKey)
							'Deal with Note. If you can split it use the split function so that one can keep the original note.
							Dim larr As String() = Nothing
							Dim lsNote As String = loFixBook(lsKey).Note
							If String.IsNullOrWhiteSpace(lsNote) = False Then
								larr = lsNote.Split("-")
								If larr.Length > 1 Then
									loFixBook(lsKey).Note = larr(0) & "-" & Me.GetTagName(larrTranslatedTagValue, "34")
								Else
									loFixBook(lsKey).Note = lsNote & "-" & Me.GetTagName(larrTranslatedTagValue, "34")
								End If
							Else
								loFixBook(lsKey).Note = Me.GetTagName(larrTranslatedTagValue, "34")
							End If
							loFixBook(lsKey).Note.Trim()
							'Set the level.
							For Each lsTagRecord As String In larrTranslatedTagValue
								Dim larrtagrecord As String() = lsTagRecord.Split("=")
								'Look for the MDEntryType
								Select Case larrtagrecord(0)
									Case "279" 'MDUpdateAction'
										lsUpdateAction = larrtagrecord(1)
										Continue For
									Case "269" 'MDEntryType'
										lsBookType = larrtagrecord(1)
										Continue For
									Case "270" 'MDEntryPx'
										lsBookLevel = larrtagrecord(1)
										If lsUpdateAction = "0" Then
											loFixBook.SetIncrementalEntry(lsKey, lsBookType, lsBookPrice, lsBookLevel, lsBookScope, lsUpdateAction)
											lsBookType = Nothing
											lsBookLevel = Nothing
											lsBookPrice = Nothing
											lsBookScope = Nothing
											lsUpdateAction = Nothing
										End If
										Continue For
									Case "271" 'MDEntrySize'
										lsBookScope = larrtagrecord(1)
										If lsUpdateAction = "1" Then
											loFixBook.SetIncrementalEntry(lsKey, lsBookType, lsBookPrice, lsBookLevel, lsBookScope, lsUpdateAction)
											lsBookType = Nothing
											lsBookLevel = Nothing
											lsBookPrice = Nothing
											lsBookScope = Nothing
											lsUpdateAction = Nothing
										End If
										Continue For
									Case "1023" 'MDPriceLevel'
										lsBookPrice = larrtagrecord(1)
										If loFixBook(lsKey).BookTimeStart = Nothing Then
											loFixBook(lsKey).BookTimeStart = New Date(loLogItem.Time.Ticks)
										Else
											loFixBook(lsKey).BookTimeEnd = New Date(loLogItem.Time.Ticks)
										End If
										If lsUpdateAction = "2" Then
											loFixBook.SetIncrementalEntry(lsKey, lsBookType, lsBookPrice, lsBookLevel, lsBookScope, lsUpdateAction)
											lsBookType = Nothing
											lsBookLevel = Nothing
											lsBookPrice = Nothing
											lsBookScope = Nothing
											lsUpdateAction = Nothing
										End If
										Continue For
								End Select
							Next
						' Decoded CME messages are read from their entry objects instead of the
						' text form. Setting KeyByLevel makes every market in this run print its
						' level-keyed books rather than the price-keyed ones.
						Case DALLEDEX.Messages.MessageType.FIXMarketDataIncrementalRefresh_CME
							loFixBook.KeyByLevel = True
							Dim lomsg As DALLEDEX.Messages.MsgFIXMarketDataIncremental_CMEMDP3 = CType(loLogItem.Message, DALLEDEX.Messages.MsgFIXMarketDataIncremental_CMEMDP3)
							For Each loEntry As DALLEDEX.Messages.MsgFIXMarketDataIncremental_CMEMDP3.MDEntry In lomsg.MDEntries
								' Missing values are replaced by their type's default before being
								' turned into text.
								Dim lsKey As String = CStr(loEntry.SecurityID.GetValueOrDefault())
								If String.IsNullOrWhiteSpace(lsKey) = False Then loFixBook.Add(lsKey)
								'Deal with Note. If you can split it use the split function so that one can keep the original note.
								Dim larrNote As String() = Nothing
								Dim lsNote As String = loFixBook(lsKey).Note
								If String.IsNullOrWhiteSpace(lsNote) = False Then
									larrNote = lsNote.Split("-")
									If larrNote.Length > 1 Then
										loFixBook(lsKey).Note = larrNote(0) & "-" & loEntry.RptSeq
									Else
										loFixBook(lsKey).Note = lsNote & "-" & loEntry.RptSeq
									End If
								Else
									loFixBook(lsKey).Note = CStr(loEntry.RptSeq.GetValueOrDefault())
								End If
								loFixBook(lsKey).Note.Trim()
								If loFixBook(lsKey).BookTimeStart = Nothing Then
									loFixBook(lsKey).BookTimeStart = New Date(loLogItem.Time.Ticks)
								Else
									loFixBook(lsKey).BookTimeEnd = New Date(loLogItem.Time.Ticks)
								End If
								loFixBook.SetIncrementalEntry(lsKey, loEntry.MDEntryType, CStr(loEntry.MDPriceLevel.GetValueOrDefault()), CStr(loEntry.MDEntryPx.GetValueOrDefault()), CStr(loEntry.MDEntrySize.GetValueOrDefault()), CStr(loEntry.MDUpdateAction.GetValueOrDefault()))
							Next
					End Select
				Catch exc As Exception
					'Do nothing but move to the next one.
				End Try
			Next
			' Each market becomes one text block; timestamps use the same bracketed-date format as
			' messages, and the end time is shown only when it was set.
			For Each loBook As KeyValuePair(Of String, FixDepthBook.DepthBook) In loFixBook.ManagedMarkets
				Dim loDepthBook As FixDepthBook.DepthBook = loBook.Value
				Dim loTitleBook As New Text.StringBuilder
				Dim loBooks As New Text.StringBuilder
				loBooks.Append(loBook.Key)
				loBooks.Append(vbCrLf)
				loBooks.Append(vbCrLf)
				loBooks.Append($"Seq: {loBook.Value.Note}")
				loBooks.Append(vbCrLf)
				loBooks.Append(String.Format("{0:[dd-MMM-yyyy] HH:mm:ss.fffffff}", loBook.Value.BookTimeStart))
				If loBook.Value.BookTimeEnd <> Nothing Then
					loBooks.Append(vbCrLf)
					loBooks.Append(String.Format("{0:[dd-MMM-yyyy] HH:mm:ss.fffffff}", loBook.Value.BookTimeEnd))
				End If
				loBooks.Append(vbCrLf)
				' Price-keyed mode walks each ordered key list and looks prices and volumes up by
				' key; each section lists at most ten rows numbered 01 to 10, the counter being
				' raised before the limit test.
				If loFixBook.KeyByLevel = False AndAlso loDepthBook.AggregateBidBooksList.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("Bid")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each liBook As Double In loDepthBook.AggregateBidBooksList
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateBidBooks(liBook).Price)
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateBidBooks(liBook).Volume)
						loBooks.Append(vbCrLf)
					Next

				End If
				If loFixBook.KeyByLevel = False AndAlso loDepthBook.AggregateOfferBooks.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("Offer")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each liBook As Double In loDepthBook.AggregateOfferBooksList
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateOfferBooks(liBook).Price)
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateOfferBooks(liBook).Volume)
						loBooks.Append(vbCrLf)
					Next
				End If
				If loFixBook.KeyByLevel = False AndAlso loDepthBook.AggregateImpliedBidBooksList.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("ImpliedBid")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each liBook As Double In loDepthBook.AggregateImpliedBidBooksList
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateImpliedBidBooks(liBook).Price)
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateImpliedBidBooks(liBook).Volume)
						loBooks.Append(vbCrLf)
					Next

				End If
				If loFixBook.KeyByLevel = False AndAlso loDepthBook.AggregateImpliedOfferBooks.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("ImpliedOffer")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each liBook As Double In loDepthBook.AggregateImpliedOfferBooksList
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateImpliedOfferBooks(liBook).Price)
						loBooks.Append(" ")
						loBooks.Append(loDepthBook.AggregateImpliedOfferBooks(liBook).Volume)
						loBooks.Append(vbCrLf)
					Next

				End If
				' Level-keyed mode, set by CME entries, prints the level lists directly with the
				' same ten-row limit.
				If loFixBook.KeyByLevel AndAlso loDepthBook.AggregateBidLevelBooks.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("Bid")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each loBookList As FixDepthBook.DepthBook.AggregateBook In loDepthBook.AggregateBidLevelBooks
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loBookList.Price)
						loBooks.Append(" ")
						loBooks.Append(loBookList.Volume)
						loBooks.Append(vbCrLf)
					Next
				End If
				If loFixBook.KeyByLevel AndAlso loDepthBook.AggregateOfferLevelBooks.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("Offer")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each loBookList As FixDepthBook.DepthBook.AggregateBook In loDepthBook.AggregateOfferLevelBooks
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loBookList.Price)
						loBooks.Append(" ")
						loBooks.Append(loBookList.Volume)
						loBooks.Append(vbCrLf)
					Next
				End If
				If loFixBook.KeyByLevel AndAlso loDepthBook.AggregateImpliedBidLevelBooks.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("ImpliedBid")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each loBookList As FixDepthBook.DepthBook.AggregateBook In loDepthBook.AggregateImpliedBidLevelBooks
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loBookList.Price)
						loBooks.Append(" ")
						loBooks.Append(loBookList.Volume)
						loBooks.Append(vbCrLf)
					Next
				End If
				If loFixBook.KeyByLevel AndAlso loDepthBook.AggregateImpliedOfferLevelBooks.Count > 0 Then
					loBooks.Append(vbCrLf)
					loBooks.Append("ImpliedOffer")
					loBooks.Append(vbCrLf)
					Dim liCount As Integer = 0
					For Each loBookList As FixDepthBook.DepthBook.AggregateBook In loDepthBook.AggregateImpliedOfferLevelBooks
						liCount += 1
						If liCount > 10 Then Exit For
						loBooks.Append(String.Format("{0:d2}", liCount))
						loBooks.Append(" ")
						loBooks.Append(loBookList.Price)
						loBooks.Append(" ")
						loBooks.Append(loBookList.Volume)
						loBooks.Append(vbCrLf)
					Next
				End If
				loTitleBook.Append(loBook.Key)
				loTitleBook.Append(" ")
				loTitle.Clear()
				loTitle.Append(loTitleBook.ToString)
				loTitle.Append(vbCrLf)
				loTitle.Append(vbCrLf)
				loTitle.Append(loBooks.ToString)
				loTitle.Append(vbCrLf)
				loTitle.Append(vbCrLf)
				If pbBuildForDisplay = True Then
					' With display on, a book enters the clipboard list only when its dialog was
					' built; without display every book is listed.
					Dim loDescform As Form = BuildTranslatedForm(loTitleBook.ToString, loBooks.ToString, Nothing, FormBorderStyle.FixedToolWindow)
					If loDescform IsNot Nothing Then
						llTranslatedLines.Add(loBooks.ToString)
						mlTranslatedDialogs.Add(loDescform)
					Else
						llTranslatedLines.Remove(loTitle.ToString)
					End If
				Else
					llTranslatedLines.Add(loBooks.ToString)
				End If

			Next
			If mlTranslatedDialogs.Count > 0 Then moParentForm.Focus()
			For Each lsTranslatedLine As String In llTranslatedLines
				loAllBooks.Append(vbCrLf)
				loAllBooks.Append(vbCrLf)
				loAllBooks.Append(lsTranslatedLine)
			Next
			' Each book is preceded by two line breaks in the clipboard text.
			If loAllBooks.Length > 0 Then System.Windows.Forms.Clipboard.SetText(loAllBooks.ToString)
		End If
	End Sub

	''' <summary>
	''' Copies every open dialog in list order, numbered from 1, in the same title, hidden raw text,
	''' shown text layout as Ctrl+C; nothing is copied when no dialog exists.
	''' </summary>
	Public Sub ClipboardCopyAllActiveDialogs()
		Dim lsOut As String = Nothing
		Dim liCnt As Integer = 0
		For Each loDialog As Form In mlTranslatedDialogs
			liCnt += 1
			' Includes the hidden raw-text label at Controls(1) when the dialog has one.
			lsOut = lsOut & liCnt.ToString() & " - " & loDialog.Text & vbCrLf & vbCrLf & If(loDialog.Controls.Count > 1, loDialog.Controls(1).Text & vbCrLf & vbCrLf, String.Empty) & loDialog.Controls(0).Text & vbCrLf & vbCrLf
		Next
		If String.IsNullOrWhiteSpace(lsOut) = False Then
			System.Windows.Forms.Clipboard.SetText(lsOut)
		End If
	End Sub

	''' <summary>
	''' Selects only rows currently visible in the grid.
	''' </summary>
	Public Sub SelectAllRows()
		Dim loSelectedRows As New List(Of T4Grid.GridRow)
		For Each loRow As T4Grid.GridRow In moGrid.Rows.VisibleRows
			loSelectedRows.Add(loRow)
		Next
		moGrid.SelectRows(loSelectedRows.ToArray)
	End Sub

	''' <summary>
	''' Iterates over a copy because each Close runs oFrm_Close, which removes the form from
	''' mlTranslatedDialogs and would change the list during enumeration; closing also empties the
	''' checksum map.
	''' </summary>
	Public Sub ClearDialogs()
		For Each loDialog As Form In New List(Of Form)(mlTranslatedDialogs)
			loDialog.Close()
		Next
		mlTranslatedDialogs.Clear()
		mdTranslatedDialogLocations.Clear()
	End Sub

	''' <summary>
	''' Cascades the enabled dialogs from the owner's corner, each one caption height further right
	''' and down: with a 23-pixel caption and the owner at (100, 50), dialogs land at (123, 73),
	''' (146, 96) and so on. When the next would pass the primary screen's working height, a new
	''' column starts to the right, shifted by the summed widths of the dialogs that began each
	''' column; it stops once x passes the summed width of all screens.
	''' </summary>
	Public Sub StackTranslatedDialogs()
		Dim liAllScreenWidth As Integer = 0
		Dim liScreenHeight As Integer = 0
		liScreenHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
		For Each loScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
			liAllScreenWidth += loScreen.WorkingArea.Width
		Next
		Dim liXLoc As Integer = moParentForm.Location.X
		Dim liYLoc As Integer = moParentForm.Location.Y
		Dim liMaxX As Integer = 0

		For Each loDialog As Form In New List(Of Form)(mlTranslatedDialogs)
			Try
				Dim liCaptionHeight As Integer = SystemInformation.CaptionHeight

				If loDialog.Enabled Then
					liYLoc += liCaptionHeight
					liXLoc += liCaptionHeight
					'Try to set it on the next row.
					If liYLoc + liCaptionHeight > liScreenHeight Then
						liYLoc = moParentForm.Location.Y + liCaptionHeight
						liMaxX += loDialog.Width
						liXLoc = moParentForm.Location.X + liMaxX
					End If
					If liXLoc + liCaptionHeight > liAllScreenWidth Then Exit For
					loDialog.Location = New Point(liXLoc, liYLoc)
					loDialog.Show()
				End If
			Catch exc As Exception
			End Try
		Next
		moParentForm.Focus()
	End Sub

	''' <summary>
	''' Lays dialogs out edge to edge, in rows when pbTiledHorizontal is set or in columns
	''' otherwise, starting at the screen origin or, when pbTiledLeft is False, just inside the
	''' owner's corner. Widths are summed over all screens but heights use only the primary screen.
	''' Each enabled dialog's position is recorded for RelocateTranslatedDialogs.
	''' </summary>
	Public Sub TileTranslatedDialogs(Optional ByVal pbTiledHorizontal As Boolean = True, Optional ByVal pbTiledLeft As Boolean = True)
		Dim liXLoc As Integer = 0
		Dim liYLoc As Integer = 0
		Dim liMaxY As Integer = 0
		Dim liMaxX As Integer = 0
		If pbTiledLeft = False Then
			liXLoc = moParentForm.Location.X + SystemInformation.CaptionHeight
			liYLoc = moParentForm.Location.Y + SystemInformation.CaptionHeight
		End If
		Dim liAllScreenWidth As Integer = 0
		Dim liScreenHeight As Integer = 0
		liScreenHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
		For Each loScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
			liAllScreenWidth += loScreen.WorkingArea.Width
		Next

		For Each loDialog As Form In New List(Of Form)(mlTranslatedDialogs)
			Try
				' The position is set before the overflow test, and a dialog that no longer fits
				' is closed instead of shown; closing removes it from mlTranslatedDialogs, which
				' is why the loop runs over a copy.
				loDialog.Location = New Point(liXLoc, liYLoc)
				If loDialog.Enabled Then
					'Save the location of the dialog on screen.
					mdTranslatedDialogLocations(loDialog) = loDialog.Location
					'Translated window location and size.
					liMaxY = Math.Max(liMaxY, loDialog.Height)
					liMaxX = Math.Max(liMaxX, loDialog.Width)
					If pbTiledHorizontal Then
						' A row breaks when another dialog of this width would pass the total
						' width: with 1920 pixels and 600-pixel dialogs they go at x = 0, 600 and
						' 1200, and since 1800 + 600 exceeds 1920 the next row starts at x = 0,
						' one row height lower.
						liXLoc += loDialog.Width
						If liXLoc + loDialog.Width > liAllScreenWidth Then
							liYLoc += liMaxY
							If liYLoc > liScreenHeight Then
								loDialog.Close()
								Continue For
							Else
								liXLoc = 0
								liMaxY = 0
							End If
						End If
					Else
						' Columns work the same way downwards; the next column is shifted by the
						' widest dialog of the current one and restarts at the top or just under
						' the owner's caption.
						liYLoc += loDialog.Height
						If liYLoc + loDialog.Height > liScreenHeight Then
							liXLoc += liMaxX
							If liXLoc > liAllScreenWidth Then
								loDialog.Close()
								Continue For
							Else
								If pbTiledLeft Then
									liYLoc = 0
								Else
									liYLoc = moParentForm.Location.Y + SystemInformation.CaptionHeight
								End If
								liMaxX = 0
							End If
						End If
					End If
					loDialog.Show()
				End If
			Catch exc As Exception
			End Try
		Next
		moParentForm.Focus()
	End Sub

	''' <summary>
	''' Toggles between layouts: after a tile the location map is filled, so the next call cascades
	''' and empties it, and the call after that tiles again. A single dialog gets a recorded
	''' position first, so it is always cascaded.
	''' </summary>
	Public Sub RelocateTranslatedDialogs(Optional ByVal pbTiledHorizontal As Boolean = True, Optional ByVal pbTiledLeft As Boolean = True)
		If mlTranslatedDialogs.Count = 1 AndAlso mlTranslatedDialogs(0) IsNot Nothing Then
			mdTranslatedDialogLocations(mlTranslatedDialogs(0)) = New Point(0, 0)
		End If
		If mdTranslatedDialogLocations.Count > 0 Then
			Me.StackTranslatedDialogs()
			mdTranslatedDialogLocations.Clear()
		Else
			Me.TileTranslatedDialogs(pbTiledHorizontal, pbTiledLeft)
		End If
		moParentForm.Focus()
	End Sub

	''' <summary>
	''' Tries the paths in order, loading only those whose last dot-separated part is "xml" in any
	''' case, with the reload flag off, and stops with True at the first after which the translator
	''' reports a usable dictionary; otherwise returns False. A non-blank psProgressText is replaced
	''' with the outcome for the last file tried.
	''' </summary>
	Public Function LoadAlternateExternalDictionary(ByVal psDictionaries As String(), Optional ByRef psProgressText As String = Nothing) As Boolean
		LoadAlternateExternalDictionary = False
		For liCnt As Integer = 0 To psDictionaries.Length - 1
			Dim larr As String() = psDictionaries(liCnt).Split(".")
			If LCase(larr(larr.GetUpperBound(0))) = "xml" Then
				moFIXTagValueTranslator.LoadDictionary(psDictionaries(liCnt), False)
				If String.IsNullOrWhiteSpace(psProgressText) = False Then
					Dim lsState As String = Nothing
					If moFIXTagValueTranslator.isDictionaryAvailable Then
						lsState = "Using External"
					Else
						lsState = "Not a valid"
					End If
					psProgressText = lsState & " FIX Schema: " & psDictionaries(liCnt)
				End If
				If moFIXTagValueTranslator.isDictionaryAvailable Then
					LoadAlternateExternalDictionary = True
					Exit For
				End If
			End If
		Next
	End Function

#End Region

End Class
