' Reads a user-chosen .xlsx workbook and loads volatility knots and a reference price into each
' volatility profile of one model series. Import first indexes the worksheets by the integer
' expiry read from cell B1. It then walks the series' profiles and pairs each with the sheet whose
' expiry matches. For each pair it reads the reference price from B2 and a run of data rows from
' row 2 down, and hands the strike-ordered knots to the profile's volatility calculator. The owner
' form is the dialog parent and shows the wait cursor, and ShowStatusDialog reports the outcome on
' the owner's UI thread however Import ends.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace ModelManagement.ImportExport

    ''' <summary>
    ''' Holds the target series and owner form for one import; both are fixed at construction.
    ''' </summary>
    Public Class SeriesExcelImport

        Private moSeries As ModelSeriesBase
        Private moOwner As System.Windows.Forms.Form

        ''' <summary>
        ''' Rejects a missing series or owner up front, since Import and ShowStatusDialog use both
        ''' without further checks.
        ''' </summary>
        Friend Sub New(series As ModelSeriesBase, owner As System.Windows.Forms.Form)

            If series Is Nothing Then Throw New Exception("SeriesExcelExport::New Series cannot be nothing")
            If owner Is Nothing Then Throw New Exception("SeriesExcelExport::New Owner cannot be nothing")

            moSeries = series
            moOwner = owner

        End Sub

        ''' <summary>
        ''' Any exception inside is traced and swallowed rather than rethrown, so callers learn the
        ''' result only through the status dialog, and profiles processed before a failure keep
        ''' their new knots.
        ''' </summary>
        Public Sub Import()
            ' Starts as failure and is cleared only after a file was chosen and the whole workbook
            ' was processed without an exception.
            Dim bFail As Boolean = True
            Dim oCursor As System.Windows.Forms.Cursor = Nothing
            ' Cell text is parsed with en-US rules whatever the machine's culture, so "1,234.5"
            ' reads as 1234.5, with the comma as thousands separator and the dot as decimal point.
            Dim us As Globalization.CultureInfo = New Globalization.CultureInfo("en-us")

            Try

                ' The current cursor is saved before switching to the wait cursor so the Finally
                ' block can put back exactly what was there.
                oCursor = moOwner.Cursor
                moOwner.Cursor = Cursors.WaitCursor

                Dim dlgOpenFile As New OpenFileDialog
                dlgOpenFile.Filter = "Microsoft Excel Files (*.xlsx)|*.xlsx"

                If dlgOpenFile.ShowDialog(moOwner) = DialogResult.OK Then

                    If Not dlgOpenFile.FileName = "" Then

                        ' Opened read-only (second argument False); the Using block closes the
                        ' package even when parsing throws.
                        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(dlgOpenFile.FileName, False)

                            Dim workbookPart As WorkbookPart = document.WorkbookPart
                            Dim sheets As Sheets = workbookPart.Workbook.GetFirstChild(Of Sheets)()
                            ' Maps the integer expiry read from each sheet to that sheet; if two
                            ' sheets carry the same expiry, the later one in workbook order wins
                            ' because the indexer overwrites.
                            Dim expiryDateWorksheets As New Dictionary(Of Integer, WorksheetPart)

                            For Each sheet As Sheet In sheets

                                Dim wsp As WorksheetPart = TryCast(workbookPart.GetPartById(sheet.Id.Value), WorksheetPart)

                                ' Cell B1 of each sheet holds the expiry
                                Dim lExpiry As Integer = Nothing
                                ' Sheets whose B1 cannot be read as an integer stay out of the map
                                ' and so can never match a profile.
                                If OpenXMLUtil.TryGetCellValue(wsp, 1, "B", lExpiry) Then
                                    expiryDateWorksheets(lExpiry) = wsp
                                End If
                            Next

                            ' A profile is skipped silently when it has no underlying market, when
                            ' the series config cannot be obtained, or when no sheet carries its
                            ' expiry date; its existing knots stay untouched.
                            For Each profile As VolatilityProfileBase In moSeries
                                Dim market As Market = Nothing
                                If profile.TryGetUnderlyingMarket(market) Then
                                    Dim config As OptionSheet.Config.SeriesConfig = Nothing
                                    Dim wsp As WorksheetPart = Nothing
                                    If profile.Series.Config.TryGetConfigEx(config) AndAlso _
                                       expiryDateWorksheets.TryGetValue(profile.ExpiryDate, wsp) Then

                                        Dim sRef As String = ""
                                        If OpenXMLUtil.TryGetCellValue(wsp, 2, "B", sRef) Then
                                            ' B2 holds the reference price in the market's display
                                            ' format; it is converted to cash, later stored as the
                                            ' profile's ReferenceCash and, for the std-dev method,
                                            ' used to place strikes.
                                            Dim referenceCash As Double = Convert.ToDouble(Price.ToCash(market, Price.FromDisplay(market, sRef)))
                                            ' Keyed by strike cash so knots come out in ascending
                                            ' strike order; a repeated strike replaces the earlier
                                            ' item.
                                            Dim mySortedList As New SortedList(Of Double, VolatilityItem)

                                            ' The profile's knot creation method decides how the
                                            ' Col.C and Col.D cells are read: as std-dev offset
                                            ' plus volatility, or as display price plus
                                            ' volatility.
                                            Select Case profile.Config.KnotCreateMethod

                                                Case KnotCreateMethodType.StandardDev

                                                    'First row in table, with the format:
                                                    'Std. Dev., Calendar Days Out, Strike, Implied Volatility
                                                    'Note that the VolatilityProfile.ReferencCash is used with the Std. Dev. to deduce the Strike
                                                    'So, when we see Std Devs, we merely need the Strike and Volatility to reconstruct the VolatilityItem

                                                    Dim dict As Dictionary(Of Double, Double) = New Dictionary(Of Double, Double) 'Hold any pull(k, v),

                                                    Dim dsxy As Integer = 2 'Start the search in row 2        
                                                    Dim bGo As Boolean = False

                                                    Dim sdvstr1 As String = ""
                                                    Dim stkstr1 As String = ""

                                                    ' Rows are read downward until the first row whose
                                                    ' Col.C or Col.D cell is missing, blank or not a
                                                    ' number; that row and everything below it are
                                                    ' ignored.
                                                    Do 'Read all rows of standardDev, Strike and Volatility until we reach an empty row

                                                        bGo = False

                                                        'If the Col.C cell has a value, then validate
                                                        If OpenXMLUtil.TryGetCellValue(wsp, 3, dsxy, sdvstr1) Then 'Col.C
                                                            'Once Col.C and Col.D are read and not null, try converting to double
                                                            If OpenXMLUtil.TryGetCellValue(wsp, 4, dsxy, stkstr1) Then 'Col.D
                                                                If Not String.IsNullOrWhiteSpace(sdvstr1) AndAlso Not String.IsNullOrWhiteSpace(stkstr1) Then
                                                                    Dim k As Double 'Std. Dev.
                                                                    Dim v As Double 'Volatility

                                                                    If Double.TryParse(sdvstr1, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, us, k) AndAlso Double.TryParse(stkstr1, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, us, v) Then
                                                                        ' A repeated std-dev value overwrites the volatility
                                                                        ' stored for it by an earlier row.
                                                                        dict(k) = v 'Add to dictionary
                                                                        bGo = True  'Continue
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                        dsxy += 1
                                                    Loop While bGo

                                                    '----------------------
                                                    'Find the Strike for 0 StdDev
                                                    'Using the value for 0 Sdev, retrieve Strike and Volatility

                                                    Dim dz As Double = 0
                                                    ' The row with std dev 0 is required: the volatility
                                                    ' paired with it is passed to every strike
                                                    ' calculation, and without it no knots are built and
                                                    ' SetKnots below receives an empty set.
                                                    If dict.TryGetValue(0, dz) Then

                                                        ' May be Nothing; it is passed through to the strike
                                                        ' calculation unchanged.
                                                        Dim stdDevTIY As Double? = profile.Config.StandardDevTIY

                                                        For Each item As KeyValuePair(Of Double, Double) In dict
                                                            ' Each std-dev offset is turned into a strike cash
                                                            ' using the zero-row value, the reference cash and
                                                            ' the configured time value; a Nothing strike drops
                                                            ' that row.
                                                            Dim strike As Double? = StdDevDTE.GetStrikeCashFromStandardDeviation(item.Key, dz, referenceCash, stdDevTIY)

                                                            Dim vol As Double? = item.Value

                                                            If strike IsNot Nothing AndAlso vol IsNot Nothing Then _
                                                                mySortedList(strike) = New VolatilityItem(strike, vol)

                                                        Next

                                                    End If

                                                ' Every other method reads Col.C as a strike price
                                                ' in display format and Col.D as its volatility.
                                                Case Else
                                                    'The first row has the same format as above: Std.Dev, DTE, Stk. and Imp.Vol

                                                    Dim dsxy As Integer = 2 'Start the search in row 2        
                                                    Dim bGo As Boolean = False

                                                    Do 'Read all rows until we reach an empty row

                                                        bGo = False

                                                        Dim sdvstr1 As String = ""
                                                        Dim stkstr1 As String = ""

                                                        ' Both cells must be read for the row to count;
                                                        ' AndAlso skips the Col.D read when Col.C fails.
                                                        If OpenXMLUtil.TryGetCellValue(wsp, 3, dsxy, sdvstr1) AndAlso OpenXMLUtil.TryGetCellValue(wsp, 4, dsxy, stkstr1) Then
                                                            If Not String.IsNullOrWhiteSpace(sdvstr1) AndAlso Not String.IsNullOrWhiteSpace(stkstr1) Then

                                                                Dim vol As Double
                                                                If Double.TryParse(stkstr1, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, us, vol) Then
                                                                    ' The strike text goes through the same
                                                                    ' display-to-cash conversion as the reference price
                                                                    ' in B2, so knots and ReferenceCash share units.
                                                                    Dim strike As Double? = Convert.ToDouble(Price.ToCash(market, Price.FromDisplay(market, sdvstr1)))
                                                                    If strike IsNot Nothing Then
                                                                        Dim item As New VolatilityItem(strike, vol)
                                                                        mySortedList(strike) = item

                                                                        ' Only a row that produced a knot keeps the loop
                                                                        ' going, so the first unusable row ends the read.
                                                                        bGo = True
                                                                    End If
                                                                End If

                                                            End If
                                                        End If

                                                        dsxy += 1
                                                    Loop While (bGo)
                                            End Select

                                            ' Knots are replaced even when no rows were read, in
                                            ' which case an empty set is passed.
                                            profile.VolCalc.SetKnots(mySortedList.Values)
                                            ' ReferenceCash is stored for both methods, after the
                                            ' knots are set.
                                            profile.Config.ReferenceCash = referenceCash

                                            ' Only the Strike method also moves CruxCash to the
                                            ' reference price; other methods keep their existing
                                            ' crux.
                                            If profile.Config.KnotCreateMethod = KnotCreateMethodType.Strike Then
                                                profile.Config.CruxCash = referenceCash
                                            End If

                                        End If
                                    End If
                                End If
                            Next

                        End Using
                        bFail = False
                    End If
                End If


            Catch ex As Exception
                ' Errors are traced, not shown; the user sees only the generic Failed message.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' oCursor stays Nothing only if reading the owner's cursor threw, in which case
                ' the cursor was never changed.
                If oCursor IsNot Nothing Then
                    moOwner.Cursor = oCursor
                End If

                ' Runs on every exit path, success or failure.
                ShowStatusDialog(bFail)

            End Try

        End Sub

        ''' <summary>
        ''' Signature used to re-enter ShowStatusDialog on the owner's UI thread.
        ''' </summary>
        Private Delegate Sub ShowStatusDialogDelegate(ByVal bFail As Boolean)

        Private Sub ShowStatusDialog(ByVal bFail As Boolean)
            ' When called off the UI thread, the call is posted to the owner's thread with
            ' BeginInvoke and returns at once without waiting for the dialog.
            If moOwner.InvokeRequired Then

                moOwner.BeginInvoke(New ShowStatusDialogDelegate(AddressOf ShowStatusDialog), New Object() {bFail})

            Else

                Try
                    Dim sMessage As String
                    ' Title and message come from the resource strings keyed Import, Failed and
                    ' Completed for this type.
                    Dim sTitle As String = ResourceManager.GetResourceString(Me.GetType(), String.Format("Import"))
                    If bFail Then
                        sMessage = ResourceManager.GetResourceString(Me.GetType(), String.Format("Failed"))
                    Else
                        sMessage = ResourceManager.GetResourceString(Me.GetType(), String.Format("Completed"))
                    End If
                    Dialogs.Confirm(moOwner, sMessage, sTitle, False, False, True, False, -1)
                Catch ex As Exception
                    ' A failure to show the dialog is traced and swallowed, so it cannot escape
                    ' the Finally block in Import.
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try

            End If
        End Sub

    End Class

End Namespace
