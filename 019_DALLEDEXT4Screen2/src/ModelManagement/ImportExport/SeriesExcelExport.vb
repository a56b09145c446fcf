' Exports a model series to an Excel workbook after pricing each profile's underlying from a fresh
' market snapshot. Export calls Init, which hooks the underlying contract's snapshot event and
' requests one snapshot. The event handler matches the incoming data to that request by reference
' and hands the work to the thread pool, where ProcessSnapshot turns each profile's market depth
' into a midpoint cash price stored by market ID. CreateExportFile then moves itself onto the
' owner form's UI thread, asks for a path and writes one summary sheet plus one sheet per priced
' profile. Failures are traced and reported through ShowStatusDialog, which also marshals to the
' UI thread.
Option Explicit On

Imports System.IO
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath.Util
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml

Namespace ModelManagement.ImportExport

    Public Class SeriesExcelExport

        ''' <summary>
        ''' Underlying contract of the series; its ContractSnapshot event is the one the handler
        ''' attaches to and detaches from.
        ''' </summary>
        Private moUnderlying As APIPlus.Contract
        ''' <summary>
        ''' The series iterated for its profiles; its contract and config supply the file name, the
        ''' summary sheet and the hedge settings.
        ''' </summary>
        Private moSeries As ModelSeriesBase
        ''' <summary>
        ''' Form that owns the dialogs and whose thread every UI step is marshalled to; its cursor
        ''' shows a wait state while the file is written.
        ''' </summary>
        Private moOwner As Form
        ''' <summary>
        ''' Snapshot returned by RequestSnapshot; the handler compares incoming data to it by
        ''' reference, so only the answer to this request starts processing, and ProcessSnapshot
        ''' reads market data from it.
        ''' </summary>
        Private moUnderlyingContractSnapshotData As ContractSnapshotData
        ''' <summary>
        ''' Midpoint cash price per market ID, written by ProcessSnapshot on a pool thread and read
        ''' by CreateExportFile on the UI thread; a profile whose market ID is missing here gets no
        ''' sheet.
        ''' </summary>
        Private moUnderlyingPrices As New Dictionary(Of String, Double)

        ''' <summary>
        ''' Validates every dependency up front, so later methods dereference the series, its
        ''' contract's underlying and the owner form without null checks; each failure throws a
        ''' plain System.Exception whose message names the missing argument.
        ''' </summary>
        Friend Sub New(ByVal series As ModelSeriesBase, ByVal owner As Form)
            If series Is Nothing Then
                Throw New System.Exception("SeriesExcelExport::New Profile cannot be nothing")
            End If

            If series.Contract Is Nothing OrElse series.Contract.Underlying Is Nothing Then
                Throw New System.Exception("SeriesExcelExport::New poUnderlying cannot be empty")
            End If

            If owner Is Nothing Then
                Throw New System.Exception("SeriesExcelExport::New Owner cannot be nothing")
            End If

            moSeries = series
            moUnderlying = series.Contract.Underlying
            moOwner = owner
        End Sub


        ''' <summary>
        ''' Public entry point that only starts the asynchronous chain and returns, so the workbook
        ''' is written later from the snapshot callback. Exceptions from Init are traced and
        ''' swallowed, so a caller never sees them.
        ''' </summary>
        Public Sub Export()
            Try
                Init()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Requests one snapshot of the underlying contract, triggered by the first profile in the
        ''' series that reports an underlying market. If no profile has one, nothing is requested,
        ''' no handler stays attached and no dialog appears.
        ''' </summary>
        Private Sub Init()
            Dim bSnapshotError As Boolean = False

            Try
                For Each profile As VolatilityProfileBase In moSeries
                    Dim underlyingMarket As Market = Nothing

                    ' The handler is attached before the request so that a snapshot event raised
                    ' once the request is made finds it in place.
                    If profile.TryGetUnderlyingMarket(underlyingMarket) Then
                        AddHandler moUnderlying.ContractSnapshot, AddressOf UnderlyingContract_ContractSnapshot
                        moUnderlyingContractSnapshotData = moUnderlying.RequestSnapshot()

                        ' A Nothing result means no answer will be matched, so the handler is
                        ' detached at once and the failure dialog is shown after the loop.
                        If moUnderlyingContractSnapshotData Is Nothing Then
                            RemoveHandler moUnderlying.ContractSnapshot, AddressOf UnderlyingContract_ContractSnapshot
                            bSnapshotError = True
                        End If

                        ' One snapshot covers the whole underlying contract; ProcessSnapshot later
                        ' looks every profile's market up in it, so no further requests are made.
                        Exit For
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            ' Only the Nothing-snapshot case sets the flag; an exception thrown in the loop is
            ' traced but shows no dialog.
            If bSnapshotError Then
                Trace.WriteLine("SeriesExcelExport::Init Snapshot failed.")
                ShowStatusDialog(bSnapshotError)
            End If

        End Sub

        ''' <summary>
        ''' Runs whenever the underlying contract raises a snapshot and ignores data that is not the
        ''' same object Init stored, so snapshots requested elsewhere pass through untouched. On a
        ''' match it detaches itself, so processing happens once.
        ''' </summary>
        Private Sub UnderlyingContract_ContractSnapshot(ByVal poContract As Contract, ByVal poData As APIPlus.ContractSnapshotData)
            Try
                If moUnderlyingContractSnapshotData Is poData Then
                    RemoveHandler poContract.ContractSnapshot, AddressOf UnderlyingContract_ContractSnapshot

                    ' Pricing and the save dialog are moved off the event thread to the thread
                    ' pool; CreateExportFile later marshals back to the owner form's thread.
                    Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.ProcessSnapshot)
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Fills the price map from the stored snapshot and then starts the file export. The flag
        ''' starts True and is cleared only after CreateExportFile has been called, so a missing
        ''' snapshot or an exception before that point shows the failure dialog.
        ''' </summary>
        Private Sub ProcessSnapshot(ByVal state As Object)
            Dim bSnapshotError As Boolean = True

            Try
                If moUnderlyingContractSnapshotData IsNot Nothing Then
                    For Each profile As VolatilityProfileBase In moSeries
                        Dim underlyingMarket As Market = Nothing

                        ' Profiles that share an underlying market write the same key, so that
                        ' market ends up with one price entry.
                        If profile.TryGetUnderlyingMarket(underlyingMarket) Then
                            ' The market is looked up by ID in the snapshot; a Nothing result
                            ' skips this profile, which then gets no sheet because its ID never
                            ' reaches the price map.
                            Dim ofut As Market = moUnderlyingContractSnapshotData.Item(underlyingMarket.MarketID)
                            If ofut IsNot Nothing Then
                                ' Best bid and offer include implied prices; both are nullable
                                ' Price values passed to Midpoint as they are.
                                Dim mktBestBid As Price? = ofut.GetDepth.BestBidWithImplied.Price
                                Dim mktBestOffer As Price? = ofut.GetDepth.BestOfferWithImplied.Price
                                Dim refCash As Double = profile.Config.ReferenceCash.GetValueOrDefault
                                ' The cash value of the bid/offer midpoint becomes the reference
                                ' price for every output on this profile's sheet.
                                refCash = Price.ToCash(underlyingMarket, Price.Midpoint(mktBestBid, mktBestOffer))

                                Me.moUnderlyingPrices(ofut.MarketID) = refCash
                            End If
                        End If
                    Next

                    ' CreateExportFile may only queue itself on the UI thread and return, so
                    ' clearing the flag below does not mean the file was written; errors while
                    ' writing are reported from CreateExportFile itself.
                    CreateExportFile()

                    bSnapshotError = False
                End If


            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            If bSnapshotError Then
                Trace.WriteLine("SeriesExcelExport::ProcessSnapshot Failed.")
                ShowStatusDialog(bSnapshotError)
            End If
        End Sub

        ''' <summary>
        ''' Builds and saves the workbook on the owner's UI thread. From another thread it queues
        ''' itself through BeginInvoke and returns at once, and the queued call reenters with
        ''' InvokeRequired False and does the work. Cancelling the save dialog or leaving the name
        ''' empty ends it without any dialog.
        ''' </summary>
        Private Sub CreateExportFile()
            If moOwner.InvokeRequired Then
                moOwner.BeginInvoke(New MethodInvoker(AddressOf Me.CreateExportFile))

            Else

                Dim oCursor As Cursor = Nothing
                Dim oUSCulture As New Globalization.CultureInfo("en-us")

                Try
                    Dim oSaveDialog As New SaveFileDialog()
                    Dim docName As String = ""
                    oSaveDialog.Filter = "Microsoft Excel Files (*.xlsx)|*.xlsx"
                    ' The suggested name is the contract ID in brackets, the series name and the
                    ' current time formatted to the minute as twelve digits, joined by " - "; the
                    ' filter limits the dialog to .xlsx files.
                    oSaveDialog.FileName = String.Format("[{0}] - {1} - {2:yyyyMMddHHmm} ", moSeries.Contract.ContractID, moSeries.Config.Name, HighResolutionDateTime.Now)

                    ' The dialog is parented to the owner form so it stays modal to it.
                    If oSaveDialog.ShowDialog(moOwner) = DialogResult.OK Then
                        If oSaveDialog.FileName <> "" Then
                            ' The previous cursor is kept so the Finally block can restore it;
                            ' oCursor stays Nothing when the dialog is cancelled, and then the
                            ' cursor is left alone.
                            oCursor = moOwner.Cursor
                            moOwner.Cursor = Cursors.WaitCursor

                            docName = oSaveDialog.FileName

                            'Create a Excel Spreadsheet document by providing the filepath.
                            Using spreadSheetDocument As SpreadsheetDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(oSaveDialog.FileName, SpreadsheetDocumentType.Workbook)

                                ' The workbook, its stylesheet and the Sheets collection exist
                                ' before any worksheet is appended, since each Sheet entry links
                                ' to its worksheet part through a relationship ID.
                                Dim workbookPart As WorkbookPart = spreadSheetDocument.AddWorkbookPart()
                                workbookPart.Workbook = New Workbook()


                                'Add a WorkbookStylesPart to the Workbook
                                Dim workbookStylesPart As WorkbookStylesPart = workbookPart.AddNewPart(Of WorkbookStylesPart)()
                                workbookStylesPart.Stylesheet = New Stylesheet()

                                'Sheets collection is the root of all the sheet in the workbook
                                Dim sheets As Sheets = New Sheets()

                                'Append the Sheets collection created to workbookpart
                                workbookPart.Workbook.AppendChild(sheets)

                                ' Style lists are addressed by position: cell formats refer to
                                ' fonts, fills and borders by index, so each Id variable below has
                                ' to equal the position at which its item was appended, and each
                                ' Count has to equal the number appended.
                                With workbookStylesPart.Stylesheet

                                    'StyleSheet contains Font Collection - This is the default collection 
                                    'that the document uses. All document by default contains at least 1 font.
                                    .Fonts = New Fonts()

                                    'Append a Font to the Font Collection 
                                    'This document uses 2 font (0 index based)
                                    .Fonts.AppendChild(New Font())
                                    Dim whiteFont As New Font()
                                    whiteFont.Color = New Color() With {
                                        .Rgb = OpenXMLUtil.GetColorHex(System.Drawing.Color.Black),
                                        .Indexed = 64
                                    }
                                    .Fonts.AppendChild(whiteFont)
                                    ' Position of the second font, the one appended just above.
                                    Dim fontId As UInteger = 1

                                    .Fonts.Count = 2

                                    .Fills = New Fills()

                                    ' Fill positions 0 and 1 hold the None and Gray125 patterns
                                    ' that spreadsheet applications expect first, so the custom
                                    ' solid fill lands at index 2.
                                    .Fills.AppendChild(New Fill() With {
                                        .PatternFill = New PatternFill() With {
                                            .PatternType = PatternValues.None
                                        }
                                    })

                                    .Fills.AppendChild(New Fill() With {
                                        .PatternFill = New PatternFill() With {
                                            .PatternType = PatternValues.Gray125
                                        }
                                    })

                                    Dim patternFill As New PatternFill() With {
                                            .PatternType = PatternValues.Solid
                                                                          }
                                    patternFill.ForegroundColor = New ForegroundColor() With {
                                            .Rgb = OpenXMLUtil.GetColorHex(System.Drawing.Color.LightGray),
                                            .Indexed = 64
                                        }
                                    patternFill.BackgroundColor = New BackgroundColor() With {
                                        .Indexed = 64
                                    }
                                    .Fills.AppendChild(New Fill() With {
                                                       .PatternFill = patternFill
                                                      })
                                    ' Index of the light gray solid fill, used only by the table
                                    ' header format.
                                    Dim fillId As UInteger = 2

                                    'The document contains 3 fills (none, gray125 and a light gray solid fill)
                                    .Fills.Count = 3

                                    .Borders = New Borders()
                                    Dim borderStyle As BorderStyleValues = BorderStyleValues.Thin
                                    ' The first border has empty sides and sits at index 0 as the
                                    ' default; the thin border on all four sides follows at index
                                    ' 1.
                                    Dim border1 As New Border()
                                    border1.LeftBorder = New LeftBorder()
                                    border1.TopBorder = New TopBorder()

                                    border1.RightBorder = New RightBorder()
                                    border1.BottomBorder = New BottomBorder()

                                    Dim sysColor As New Color() With {
                                        .Indexed = 64}

                                    .Borders.AppendChild(border1)
                                    .Borders.AppendChild(New Border() With {
                                        .LeftBorder = New LeftBorder() With {
                                            .Style = borderStyle
                                        },
                                        .RightBorder = New RightBorder() With {
                                            .Style = borderStyle
                                        },
                                        .TopBorder = New TopBorder() With {
                                            .Style = borderStyle
                                        },
                                        .BottomBorder = New BottomBorder() With {
                                            .Style = borderStyle
                                        }
                                    })
                                    Dim borderId As UInteger = 1

                                    'Borders are by default 1 as our document contains 2 borders (1 - Empty border, 1 - Thin border)
                                    .Borders.Count = 2

                                    'Cell Format contains the master cell styles for the workbook
                                    .CellStyleFormats = New CellStyleFormats()
                                    .CellStyleFormats.AppendChild(New CellFormat())

                                    'By Default 1
                                    .CellStyleFormats.Count = 1


                                    .CellFormats = New CellFormats()

                                    'Add the first CellFormat to cellFormats collection - This is the 
                                    'default style. Index 0 is reserved for such default values.
                                    .CellFormats.AppendChild(New CellFormat())


                                    'Add a new CellFormat with
                                    '1. The font. 
                                    '   ApplyFont is the attribute which is used to 
                                    '       let office know if a font is applied 
                                    '2. Border. 
                                    '   ApplyBorder is the attribute which is used to 
                                    '       let office know if a border is applied 
                                    '   Alignment: is a property of CellFormat. 
                                    '       This can be used to align the content of a cell appropriately 
                                    Dim cfTblLeftHdr As CellFormat = .CellFormats.AppendChild(New CellFormat() With {
                                        .FormatId = 0,
                                        .FontId = fontId,
                                        .BorderId = borderId,
                                        .FillId = fillId,
                                        .ApplyFont = True,
                                        .ApplyFill = True,
                                        .ApplyBorder = False
                                    })
                                    ' Alignment is a child element of the cell format, appended
                                    ' after the format is in the list; this header format centers
                                    ' text and combines font 1, border 1 and fill 2.
                                    cfTblLeftHdr.Append(New Alignment() With {.Horizontal = HorizontalAlignmentValues.Center})
                                    ' Cell format positions follow append order: 0 default, 1
                                    ' centered header, 2 left text, 3 right text.
                                    Dim iTblLeftHdrCellFmtId As UInteger = 1


                                    Dim cfTextLeft As CellFormat = .CellFormats.AppendChild(New CellFormat() With {
                                        .FormatId = 0,
                                        .FontId = fontId,
                                        .BorderId = 0,
                                        .FillId = 0,
                                        .ApplyFont = True,
                                        .ApplyFill = False,
                                        .ApplyBorder = False
                                    })
                                    ' The left text format differs from the right text format
                                    ' below only in its horizontal alignment; both use font 1 with
                                    ' no fill or border.
                                    cfTextLeft.Append(New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left})
                                    Dim iTextLeftCellFmtId As UInteger = 2

                                    Dim cfTextRight As CellFormat = .CellFormats.AppendChild(New CellFormat() With {
                                        .FormatId = 0,
                                        .FontId = fontId,
                                        .BorderId = 0,
                                        .FillId = 0,
                                        .ApplyFont = True,
                                        .ApplyFill = False,
                                        .ApplyBorder = False
                                    })
                                    cfTextRight.Append(New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right})
                                    Dim iTextRightCellFmtId As UInteger = 3

                                    ' Four formats were appended, the default plus three, so the
                                    ' count is 4; adding a format means raising this value too.
                                    .CellFormats.Count = 4

                                End With

                                'Add a WorksheetPart to the WorkbookPart
                                Dim worksheetPart As WorksheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
                                ' The summary worksheet is created first and gets SheetId 1 and
                                ' the name "Series"; profile sheets follow from SheetId 2.
                                worksheetPart.Worksheet = New Worksheet()

                                'Append a new worksheet and associate it with the workbook.
                                Dim sheetData As SheetData = New SheetData()
                                worksheetPart.Worksheet.Append(sheetData)


                                Dim sheet As Sheet = New Sheet() With {
                                .Id = workbookPart.GetIdOfPart(worksheetPart),
                                .SheetId = 1,
                                .Name = "Series"
                            }

                                'Append the Sheet to the Sheets Collection 
                                sheets.Append(sheet)

                                ' The first two arguments give the cell position within the
                                ' worksheet part; this sheet holds a title and the series name.
                                OpenXMLUtil.InsertCellValueInWorksheet(1, 1, worksheetPart, "Series Details")
                                OpenXMLUtil.InsertCellValueInWorksheet(2, 1, worksheetPart, "Name")
                                OpenXMLUtil.InsertCellValueInWorksheet(2, 2, worksheetPart, moSeries.Config.Name)

                                ' The first outright market of the series contract supplies the
                                ' price format for the call and put values on every profile sheet.
                                Dim shortUnderlying As Market = moSeries.Contract.OutrightMarkets.GetFirstMarket
                                Dim hedgeType As HedgeDeltaType = moSeries.Config.HedgeType
                                ' Used as the number of price increments by which the reference
                                ' price is shifted in the float delta branch.
                                Dim iteration As Integer = moSeries.Config.IterativeDeltaRun
                                ' Advanced only when a sheet is actually added, so profile sheet
                                ' IDs stay consecutive from 2 even when profiles are skipped.
                                Dim sheetId As UInteger = 2
                                For Each profile As VolatilityProfileBase In moSeries

                                    Dim underlyingMarket As Market = Nothing
                                    ' A profile gets a sheet only when it is non-empty,
                                    ' configured, has an underlying market and that market has a
                                    ' price from ProcessSnapshot; any failed check skips it
                                    ' silently.
                                    If Not profile.IsEmpty AndAlso profile.IsConfigured Then
                                        If profile.TryGetUnderlyingMarket(underlyingMarket) Then

                                            ' Second cell index for the knot table and later for
                                            ' the output table; it starts at 1 for the header and
                                            ' is advanced before each data item.
                                            Dim runningRow As Integer = 1

                                            Dim refCash As Double = 0.0
                                            If Me.moUnderlyingPrices.TryGetValue(underlyingMarket.MarketID, refCash) Then
                                                ' Each profile sheet gets its own worksheet part,
                                                ' linked into the Sheets collection by relationship
                                                ' ID and named after the profile's expiry display
                                                ' text.
                                                Dim profileWorksheetPart As WorksheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
                                                profileWorksheetPart.Worksheet = New Worksheet()
                                                Dim profileSheetData As New SheetData()
                                                profileWorksheetPart.Worksheet.AppendChild(profileSheetData)

                                                Dim profileSheet As Sheet = New Sheet() With {
                                                    .Id = workbookPart.GetIdOfPart(profileWorksheetPart),
                                                    .SheetId = sheetId,
                                                    .Name = profile.ExpiryDateDisplay
                                                }
                                                sheetId += 1

                                                sheets.Append(profileSheet)
                                                OpenXMLUtil.InsertCellValueInWorksheet(1, 1, profileWorksheetPart, "Expiry")
                                                OpenXMLUtil.InsertCellValueInWorksheet(1, 2, profileWorksheetPart, profile.ExpiryDate.ToString)

                                                ' The cash reference is turned back into a Price,
                                                ' both for display here and as the base that the
                                                ' float branch shifts by increments.
                                                Dim bid As Price = Price.FromCash(underlyingMarket, refCash)
                                                Dim bidDisplay As String = Price.ToDisplay(underlyingMarket, bid)
                                                ' The label marks this value as imported; the text
                                                ' shown is the snapshot midpoint in the underlying's
                                                ' price format.
                                                OpenXMLUtil.InsertCellValueInWorksheet(2, 1, profileWorksheetPart, "Futures Price (Imported)")
                                                OpenXMLUtil.InsertCellValueInWorksheet(2, 2, profileWorksheetPart, bidDisplay)

                                                ' The knot table depends on the knot creation
                                                ' method; each branch writes its header at index 1
                                                ' and one entry per knot from index 2 upward.
                                                Dim volItems As SortedList(Of Double, VolatilityItem) = profile.Config.Knots
                                                Select Case profile.Config.KnotCreateMethod
                                                    Case KnotCreateMethodType.StdDevDTE
                                                        ' Knots are rebuilt from the stored ones using the
                                                        ' reference cash, the crux volatility, the
                                                        ' configured standard deviation and the model's time
                                                        ' in years.
                                                        Dim crux As Double? = profile.VolCalc.GetCruxVolatility
                                                        volItems = StdDevDTE.GetStandardDeviationTimeChangeKnots(volItems, profile.Config.ReferenceCash, crux, profile.Config.StandardDevTIY, profile.Model.GetTimeInYears(False))
                                                        OpenXMLUtil.InsertCellValueInWorksheet(3, runningRow, profileWorksheetPart, "Standard Deviation (Imported)")
                                                        OpenXMLUtil.InsertCellValueInWorksheet(4, runningRow, profileWorksheetPart, "Volatility (Imported)")

                                                        For Each volItem As VolatilityItem In volItems.Values
                                                            runningRow += 1
                                                            ' Uses the configured reference cash, not the
                                                            ' snapshot midpoint, so these standard deviations
                                                            ' follow the profile configuration; a missing result
                                                            ' is written as 0, and values are rounded to 3
                                                            ' places, volatilities to 8, for example 0.123456789
                                                            ' becomes 0.12345679.
                                                            Dim sd As Double? = StdDevDTE.GetImpliedStandardDeviation(volItem.StrikeCash, profile.Config.ReferenceCash, profile.VolCalc.GetCruxVolatility, profile.Model.GetTimeInYears(False))

                                                            OpenXMLUtil.InsertCellValueInWorksheet(3, runningRow, profileWorksheetPart, System.Math.Round(sd.GetValueOrDefault, 3).ToString)
                                                            OpenXMLUtil.InsertCellValueInWorksheet(4, runningRow, profileWorksheetPart, System.Math.Round(volItem.Volatility, 8).ToString)
                                                        Next volItem
                                                    Case KnotCreateMethodType.Crux

                                                        ' The crux goes in row 5, below the curve, so the
                                                        ' futures price in row 2 that the import reads stays.
                                                        OpenXMLUtil.InsertCellValueInWorksheet(5, 1, profileWorksheetPart, "Crux Price")
                                                        ' A missing CruxCash becomes 0 through
                                                        ' GetValueOrDefault before it is converted to a
                                                        ' display price.
                                                        Dim cruxValueDisplay As String = Price.ToDisplay(underlyingMarket, Price.FromCash(underlyingMarket, profile.Config.CruxCash.GetValueOrDefault))
                                                        OpenXMLUtil.InsertCellValueInWorksheet(5, 2, profileWorksheetPart, cruxValueDisplay)
                                                        OpenXMLUtil.InsertCellValueInWorksheet(3, runningRow, profileWorksheetPart, "Strike (Imported)")
                                                        OpenXMLUtil.InsertCellValueInWorksheet(4, runningRow, profileWorksheetPart, "Volatility (Imported)")

                                                        ' Here the stored knot volatility is written
                                                        ' directly, rounded to 8 places, beside the strike
                                                        ' in the underlying's display format.
                                                        For Each volItem As VolatilityItem In volItems.Values
                                                            runningRow += 1
                                                            Dim strikeDisplay As String = Price.ToDisplay(underlyingMarket, Price.FromCash(underlyingMarket, volItem.StrikeCash))
                                                            Dim volStr As String = System.Math.Round(volItem.Volatility, 8).ToString
                                                            OpenXMLUtil.InsertCellValueInWorksheet(3, runningRow, profileWorksheetPart, strikeDisplay)
                                                            OpenXMLUtil.InsertCellValueInWorksheet(4, runningRow, profileWorksheetPart, volStr)
                                                        Next volItem
                                                    Case Else
                                                        OpenXMLUtil.InsertCellValueInWorksheet(3, runningRow, profileWorksheetPart, "Strike (Imported)")
                                                        OpenXMLUtil.InsertCellValueInWorksheet(4, runningRow, profileWorksheetPart, "Volatility (Imported)")

                                                        ' Unlike the crux branch, volatility is recalculated
                                                        ' from the profile's curve at the knot strike and
                                                        ' the snapshot reference cash; a Nothing result is
                                                        ' written as an empty string, since ToString on an
                                                        ' empty nullable returns "".
                                                        For Each volItem As VolatilityItem In volItems.Values
                                                            runningRow += 1
                                                            Dim strikeDisplay As String = Price.ToDisplay(underlyingMarket, Price.FromCash(underlyingMarket, volItem.StrikeCash))
                                                            Dim vol As Double? = profile.VolCalc.GetVolatility(volItem.StrikeCash, refCash)
                                                            OpenXMLUtil.InsertCellValueInWorksheet(3, runningRow, profileWorksheetPart, strikeDisplay)
                                                            OpenXMLUtil.InsertCellValueInWorksheet(4, runningRow, profileWorksheetPart, vol.ToString)
                                                        Next volItem
                                                End Select

                                                ' The output table restarts at index 1 for its
                                                ' header row; positions 11 and 14 stay blank between
                                                ' column groups.
                                                runningRow = 1
                                                OpenXMLUtil.InsertCellValueInWorksheet(8, runningRow, profileWorksheetPart, "Outputs")
                                                OpenXMLUtil.InsertCellValueInWorksheet(9, runningRow, profileWorksheetPart, "Strike")
                                                OpenXMLUtil.InsertCellValueInWorksheet(10, runningRow, profileWorksheetPart, "Volatility")
                                                OpenXMLUtil.InsertCellValueInWorksheet(12, runningRow, profileWorksheetPart, "Call Value")
                                                OpenXMLUtil.InsertCellValueInWorksheet(13, runningRow, profileWorksheetPart, "Put Value")
                                                OpenXMLUtil.InsertCellValueInWorksheet(15, runningRow, profileWorksheetPart, "Call Delta")
                                                OpenXMLUtil.InsertCellValueInWorksheet(16, runningRow, profileWorksheetPart, "Put Delta")
                                                OpenXMLUtil.InsertCellValueInWorksheet(17, runningRow, profileWorksheetPart, "Vega $")
                                                OpenXMLUtil.InsertCellValueInWorksheet(18, runningRow, profileWorksheetPart, "Gamma per future tick")
                                                OpenXMLUtil.InsertCellValueInWorksheet(19, runningRow, profileWorksheetPart, "Theta $")

                                                Dim expBaseVolItems As New SortedList(Of Double, VolatilityItem)()
                                                Dim expFloatVolItems As New SortedList(Of Double, VolatilityItem)
                                                ' Float volatilities are derived from the base curve
                                                ' at the snapshot reference cash, and each of their
                                                ' strikes produces one output row.
                                                expBaseVolItems = profile.VolCalc.GetBaseVolatilities
                                                expFloatVolItems = profile.VolCalc.GetFloatVolatilities(refCash, expBaseVolItems)

                                                For Each fitem As VolatilityItem In expFloatVolItems.Values
                                                    runningRow += 1
                                                    ' Picks one option side per strike relative to the
                                                    ' reference cash; that side drives gamma in the
                                                    ' direct branch and vega and theta for every row.
                                                    Dim cp As OptionsMath.CallPutType = OptionsMath.Util.Modeling.GetCallPutFromATMStrike(refCash, fitem.StrikeCash)

                                                    Dim strikeDisplay As String = Price.ToDisplay(underlyingMarket, Price.FromCash(underlyingMarket, fitem.StrikeCash))
                                                    OpenXMLUtil.InsertCellValueInWorksheet(9, runningRow, profileWorksheetPart, strikeDisplay)
                                                    OpenXMLUtil.InsertCellValueInWorksheet(10, runningRow, profileWorksheetPart, System.Math.Round(fitem.Volatility, 8).ToString)

                                                    ' Call and put values come from the DUTE output and
                                                    ' are shown in the price format of the series' first
                                                    ' outright market; a missing value becomes 0 before
                                                    ' formatting.
                                                    Dim duteValue As String = Price.ToDisplay(shortUnderlying, Price.FromCash(shortUnderlying, profile.Model.GetValue(ModelOutputType.DUTE, OptionsMath.CallPutType.Call, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault))
                                                    Dim duteValue2 As String = Price.ToDisplay(shortUnderlying, Price.FromCash(shortUnderlying, profile.Model.GetValue(ModelOutputType.DUTE, OptionsMath.CallPutType.Put, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault))

                                                    OpenXMLUtil.InsertCellValueInWorksheet(12, runningRow, profileWorksheetPart, duteValue)
                                                    OpenXMLUtil.InsertCellValueInWorksheet(13, runningRow, profileWorksheetPart, duteValue2)

                                                    Dim callDeltaValue As Double = 0.0
                                                    Dim putDeltaValue As Double = 0.0
                                                    Dim gammaValue As Double = 0.0

                                                    ' With float hedging and a float rate, deltas and
                                                    ' gamma are computed iteratively: the reference
                                                    ' price is moved by the configured number of
                                                    ' increments in each direction, the curve's
                                                    ' volatility is read at both moved prices, and the
                                                    ' model works from those two points. Otherwise the
                                                    ' model's direct Delta and Gamma outputs at the
                                                    ' reference cash are used.
                                                    If hedgeType = HedgeDeltaType.Float AndAlso CBool(profile.Config.FloatRate) Then
                                                        ' Each of these cash prices is the reference Price
                                                        ' shifted by iteration increments, one with a
                                                        ' negative and one with a positive count, and each
                                                        ' is paired below with the volatility read at it.
                                                        Dim upperTick As Double? = Price.ToCash(underlyingMarket, bid.AddIncrements(underlyingMarket, -iteration))
                                                        Dim lowerTick As Double? = Price.ToCash(underlyingMarket, bid.AddIncrements(underlyingMarket, iteration))
                                                        Dim bidVol As Double? = profile.VolCalc.GetVolatility(fitem.StrikeCash, upperTick)
                                                        Dim offerVol As Double? = profile.VolCalc.GetVolatility(fitem.StrikeCash, lowerTick)
                                                        callDeltaValue = profile.Model.GetIterativeDelta(OptionsMath.CallPutType.Call, fitem.StrikeCash, bidVol, offerVol, upperTick, lowerTick, False).GetValueOrDefault
                                                        putDeltaValue = profile.Model.GetIterativeDelta(OptionsMath.CallPutType.Put, fitem.StrikeCash, bidVol, offerVol, upperTick, lowerTick, False).GetValueOrDefault
                                                        gammaValue = profile.Model.GetIterativeGamma(cp, refCash, fitem.StrikeCash, fitem.Volatility, bidVol, offerVol, upperTick, lowerTick, False).GetValueOrDefault

                                                    Else
                                                        ' 1 and -1 are passed as the call/put argument for
                                                        ' the two deltas.
                                                        callDeltaValue = profile.Model.GetValue(ModelOutputType.Delta, 1, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault
                                                        putDeltaValue = profile.Model.GetValue(ModelOutputType.Delta, -1, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault
                                                        gammaValue = profile.Model.GetValue(ModelOutputType.Gamma, cp, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault
                                                    End If

                                                    ' GetValueOrDefault turns a missing model output
                                                    ' into 0. ToString uses the current culture, as
                                                    ' InsertCellValueInWorksheet reads it, and that
                                                    ' writes the number in the file's invariant form.
                                                    OpenXMLUtil.InsertCellValueInWorksheet(15, runningRow, profileWorksheetPart, System.Math.Round(callDeltaValue, 8).ToString)
                                                    OpenXMLUtil.InsertCellValueInWorksheet(16, runningRow, profileWorksheetPart, System.Math.Round(putDeltaValue, 8).ToString)
                                                    ' Vega and theta are computed only for the side
                                                    ' chosen from the ATM strike, not for both sides.
                                                    OpenXMLUtil.InsertCellValueInWorksheet(17, runningRow, profileWorksheetPart, System.Math.Round(profile.Model.GetValue(ModelOutputType.Vega, cp, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault, 8).ToString)
                                                    OpenXMLUtil.InsertCellValueInWorksheet(18, runningRow, profileWorksheetPart, System.Math.Round(gammaValue, 8).ToString)
                                                    OpenXMLUtil.InsertCellValueInWorksheet(19, runningRow, profileWorksheetPart, System.Math.Round(profile.Model.GetValue(ModelOutputType.Theta, cp, refCash, fitem.StrikeCash, fitem.Volatility, False).GetValueOrDefault, 8).ToString)

                                                Next

                                            End If
                                        End If
                                    End If
                                Next

                                ' Saving writes the in-memory workbook XML into the package; the
                                ' package is closed before anything tries to open the file.
                                workbookPart.Workbook.Save()
                                spreadSheetDocument.Dispose()

                                'Open the file in Excel or show it in Explorer
                                Try
                                    ' The report setting chooses between launching Excel on the
                                    ' file, quoted so a path with spaces stays one argument, and
                                    ' opening Explorer with the path.
                                    If GlobalCore.Settings.ReportSettings.AutoOpenExcelReport Then
                                        Process.Start("excel.exe", ControlChars.Quote & docName & ControlChars.Quote)
                                    Else
                                        Process.Start("Explorer.exe", docName)
                                    End If
                                Catch ex As Exception

                                    ' A launch failure still reports completion, since the
                                    ' workbook was already saved; only the trace records the
                                    ' launch error.
                                    ShowStatusDialog(False)

                                    TraceException(TraceLevel.Error, ex, "", "")
                                End Try


                            End Using
                        End If
                    End If

                Catch ioEx As IO.IOException
                    ' An I/O failure passes its message to the dialog so the user sees the cause;
                    ' any other exception shows the generic failure message.
                    TraceException(TraceLevel.Error, ioEx, "", "")
                    ShowStatusDialog(True, ioEx.Message)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                    ShowStatusDialog(True)

                Finally
                    ' Restores the cursor on every path, but only if it was replaced, which
                    ' happens only after a file name was accepted.
                    If oCursor IsNot Nothing Then moOwner.Cursor = oCursor
                End Try
            End If
        End Sub


        ''' <summary>
        ''' Shows the completion or failure message, owned by the form. From a non-UI thread it
        ''' queues itself with BeginInvoke and passes both arguments explicitly, because the
        ''' delegate has no optional parameter.
        ''' </summary>
        Private Sub ShowStatusDialog(ByVal bFail As Boolean, Optional ByVal sReason As String = "")
            If moOwner.InvokeRequired Then
                moOwner.BeginInvoke(New ShowStatusDialogDelegate(AddressOf ShowStatusDialog), New Object() {bFail, sReason})

            Else
                Try
                    ' Caption and message come from resource strings keyed by the text built here;
                    ' with a reason, the key becomes "Failed - " followed by the reason.
                    Dim sCaption As String = ResourceManager.GetResourceString(Me.GetType(), String.Format("Export"))

                    Dim sMessage As String
                    If bFail Then
                        If Not String.IsNullOrEmpty(sReason) Then
                            sMessage = ResourceManager.GetResourceString(Me.GetType(), String.Format("Failed {0}", "- " & sReason))
                        Else
                            sMessage = ResourceManager.GetResourceString(Me.GetType(), String.Format("Failed"))
                        End If
                    Else
                        sMessage = ResourceManager.GetResourceString(Me.GetType(), String.Format("Completed"))
                    End If

                    Dialogs.Confirm(moOwner, sMessage, sCaption, False, False, True, False, -1)

                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Matches ShowStatusDialog's two parameters so BeginInvoke can call it with the argument
        ''' array built above.
        ''' </summary>
        Private Delegate Sub ShowStatusDialogDelegate(ByVal bFail As Boolean, ByVal sReason As String)
    End Class
End Namespace
