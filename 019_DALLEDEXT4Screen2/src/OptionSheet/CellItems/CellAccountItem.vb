' Drives one grid cell that draws the working buy and sell order counts for the account's position
' in one strike's call or put market, as two coloured numbers separated by a slash. Init resolves
' the market and position and subscribes to PositionUpdate and to the dynamic data handler's
' Changed event; both handlers ask the grid to refresh through OnUpdated. OnCustomPaint takes over
' all unbuffered painting and uses the at-the-money background when the dynamic data handler
' reports this strike at the money. Dispose detaches both handlers and reduces painting to
' background and borders.
Imports System.Drawing
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Options
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.CellItems

    Friend Class CellAccountItem
        Inherits SheetCellItem
        Implements IDisposable

        Private menDisplay As modOptions.OptionSheetCellItemDisplayType = modOptions.OptionSheetCellItemDisplayType.Undefined
        Private mblnDisplayAtTheMoneyOnly As Boolean = False
        Private msTag As String
        Private moAccount As Account
        Private moDynamicDataHandler As DynamicDataHandler
        Private moPosition As Position
        Private moStrikeGroup As ContractExpiryStrike
        Private moStrikeMarket As Market
        Private menCallPut As OptionsMath.CallPutType = OptionsMath.CallPutType.Undefined
        Private moConfig As OptionSheet.Config.SheetConfig
        Private mbIsDisposed As Boolean = False
        Private mblnAtTheMoney As Boolean = False

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poAccount As Account, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penCallPut As OptionsMath.CallPutType, _
           ByVal penDisplay As modOptions.OptionSheetCellItemDisplayType, ByVal poConfig As OptionSheet.Config.SheetConfig, ByVal piRow As Integer, ByVal piCol As Integer)
            MyBase.New(grid, piRow, piCol)
            ' This constructor always passes False for the at-the-money-only flag.
            Init(poAccount, poDynamicDataHandler, poStrikeGroup, penCallPut, poConfig, penDisplay, False)
        End Sub

#Region " IDisposable "

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                mbIsDisposed = True
                If moPosition IsNot Nothing Then
                    RemoveHandler moPosition.PositionUpdate, AddressOf Position_PositionUpdate
                End If
                If moDynamicDataHandler IsNot Nothing Then
                    RemoveHandler moDynamicDataHandler.Changed, AddressOf DynamicDataHandler_Changed
                End If
            End If
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property CallPut() As OptionsMath.CallPutType
            Get
                Return menCallPut
            End Get
        End Property

        Public ReadOnly Property StrikeMarket() As Market
            Get
                Return moStrikeMarket
            End Get
        End Property

        Public ReadOnly Property StrikeGroup() As ContractExpiryStrike
            Get
                Return moStrikeGroup
            End Get
        End Property

        Public Property Tag() As String
            Get
                Return msTag
            End Get
            Set(ByVal value As String)
                msTag = value
            End Set
        End Property

        Public ReadOnly Property Display() As modOptions.OptionSheetCellItemDisplayType
            Get
                Return menDisplay
            End Get
        End Property

#End Region

#Region " Private "

        ''' <summary>
        ''' The null checks all run before any field is assigned and throw inside the Try. A missing
        ''' argument is therefore only traced, and the cell is left with no account, market or
        ''' subscriptions.
        ''' </summary>
        Private Sub Init(ByVal poAccount As Account, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penCallPut As OptionsMath.CallPutType, ByVal poConfig As OptionSheet.Config.SheetConfig, _
           ByVal penDisplay As modOptions.OptionSheetCellItemDisplayType, ByVal pblnDisplayAtTheMoneyOnly As Boolean)
            Try
                '
                ' Asserts
                '
                If poAccount Is Nothing Then
                    Throw New Exception("CellAccountItem::Init poAccount cannot be nothing")
                End If
                If poDynamicDataHandler Is Nothing Then
                    Throw New Exception("CellAccountItem::Init poDynamicDataHandler cannot be nothing")
                End If
                If poStrikeGroup Is Nothing Then
                    Throw New Exception("CellAccountItem::Init poStrikeGroup cannot be nothing")
                End If
                If poConfig Is Nothing Then
                    Throw New Exception("CellAccountItem::Init poConfig cannot be nothing")
                End If

                '
                ' Set properties
                '
                moAccount = poAccount
                moDynamicDataHandler = poDynamicDataHandler
                moStrikeGroup = poStrikeGroup
                menCallPut = penCallPut
                moConfig = poConfig
                menDisplay = penDisplay
                mblnDisplayAtTheMoneyOnly = pblnDisplayAtTheMoneyOnly
                ' If GetMarket returns Nothing, moPosition stays Nothing and the paint shows no
                ' counts.
                moStrikeMarket = moStrikeGroup.GetMarket(penCallPut)

                '
                ' Subscribe to events
                '
                If moStrikeMarket IsNot Nothing Then
                    ' Kept in a field for painting, and so that Dispose can remove the same
                    ' handler.
                    moPosition = moAccount.Positions(moStrikeMarket)
                    If moPosition IsNot Nothing Then
                        AddHandler moPosition.PositionUpdate, AddressOf Position_PositionUpdate
                    End If
                End If
                If moDynamicDataHandler IsNot Nothing Then
                    AddHandler moDynamicDataHandler.Changed, AddressOf DynamicDataHandler_Changed
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Updates with pbUPLOnly set are skipped, and only the other updates cause the order
        ''' counts to repaint.
        ''' </summary>
        Private Sub Position_PositionUpdate(ByVal poPositon As Position, ByVal pbUPLOnly As Boolean)
            If Not pbUPLOnly Then
                OnUpdated()
            End If
        End Sub

        ''' <summary>
        ''' Repaints when the at-the-money strike changes, so the background switches between the
        ''' working-orders colour and the ATM colour.
        ''' </summary>
        Private Sub DynamicDataHandler_Changed(ByVal sender As Object, ByVal e As EventArgs.DynamicDataChangedEventArgs)
            If e.AtTheMoneyChanged Then
                OnUpdated()
            End If
        End Sub

#End Region

#Region " Overrides - Formatting "

        ''' <summary>
        ''' Buffered paint requests are left to the grid. Every other request is painted fully here
        ''' and marked handled, even if drawing threw, so the default cell painting never runs on
        ''' top.
        ''' </summary>
        Public Overrides Sub OnCustomPaint(ByVal grid As T4Grid.T4Grid, ByVal e As CustomDrawGridCellEventArgs)
            If Not e.IsBuffered Then
                Try
                    Dim loBackColor As Color = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.EOWorkingOrdersFormat.BackColor
                    e.DrawCellBackground()

                    Dim r1, r2, rSlash As New Rectangle
                    Dim c1, c2 As Color
                    c1 = Color.Blue
                    c2 = Color.Red
                    Dim cDot As Color = Color.Gray
                    ' The font size is the working-orders format size scaled by the sheet zoom;
                    ' for example, 8 at zoom 1.5 gives a 12-point font. The Using block disposes
                    ' the font once the text is drawn.
                    Using fontemail As Font = New Font("MS Sans Serif", SharedSettingsHost.Instance.DisplaySettings.SheetFormats.EOWorkingOrdersFormat.FontSize * SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom)

                    ' The background starts as the working-orders colour and becomes the ATM
                    ' colour when moStrikeGroup.StrikeCash is reported at the money. The border
                    ' painter later receives the same colour.
                    If moDynamicDataHandler.IsStrikeAtTheMoney(moStrikeGroup.StrikeCash) Then
                        loBackColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ATMFormat.BackColor
                    End If

                    Using lo As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
                        Using loC1Brush As New SolidBrush(c1)
                            Using loC2Brush As New SolidBrush(c2)
                                Using loCDot As New SolidBrush(cDot)
                                    Using loBckBrush As New SolidBrush(loBackColor)

                                        ' The cell is filled even when disposed, so a disposed
                                        ' cell paints as an empty coloured box with borders.
                                        e.Graphics.FillRectangle(loBckBrush, e.BoundingRect)

                                        If Not mbIsDisposed Then
                                            lo.Alignment = StringAlignment.Center
                                            lo.LineAlignment = StringAlignment.Center

                                            ' The cell is split into a left half, a 2-pixel slash
                                            ' column and a right half, each half one pixel
                                            ' narrower than half the width; a width of 80 gives 39
                                            ' + 2 + 39 = 80. The division yields a Double, which
                                            ' is converted to Integer on the way into Rectangle.
                                            r1 = New Rectangle(e.BoundingRect.Left, e.BoundingRect.Top, (e.BoundingRect.Width / 2) - 1, e.BoundingRect.Height)
                                            rSlash = New Rectangle(r1.Right, e.BoundingRect.Top, 2, e.BoundingRect.Height)
                                            r2 = New Rectangle(rSlash.Right, e.BoundingRect.Top, (e.BoundingRect.Width / 2) - 1, e.BoundingRect.Height)

                                            ' Counts are drawn only while the position has at
                                            ' least one working order. A side with zero orders is
                                            ' drawn in gray; otherwise buys are blue and sells are
                                            ' red. For example, 2 buys and 0 sells shows a blue 2,
                                            ' a gray slash and a gray 0.
                                            If moPosition IsNot Nothing AndAlso moPosition.WorkingOrders IsNot Nothing AndAlso moPosition.WorkingOrders.Count > 0 Then
                                                e.Graphics.DrawString(moPosition.WorkingBuys.ToString, fontemail, If(moPosition.WorkingBuys > 0, loC1Brush, loCDot), r1, lo)
                                                e.Graphics.DrawString("/", fontemail, loCDot, rSlash, lo)
                                                e.Graphics.DrawString(moPosition.WorkingSells.ToString, fontemail, If(moPosition.WorkingSells > 0, loC2Brush, loCDot), r2, lo)
                                            End If
                                        End If
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                    End Using
                    ' Borders are drawn after the Using blocks have released the brushes and font,
                    ' with the same back colour used for the fill.
                    MyBase.PaintCellBorders(e.Graphics, e.BoundingRect, loBackColor, Matrix.BorderSide.topandbottomVerticalBorders)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
                e.Handled = True
            End If
        End Sub

#End Region

    End Class

End Namespace
