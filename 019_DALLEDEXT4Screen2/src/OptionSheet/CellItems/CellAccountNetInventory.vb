' A grid cell that shows one account's combined net position across the call and put markets of a
' single option strike. Init subscribes to position updates on each market that has a position and
' to the dynamic data handler's change event. Those events ask the base class to redraw through
' OnUpdated. On each redraw, OnCustomizeDisplayText recomputes the net total and stores it in a
' field, and OnCustomizeDisplayStyle then picks the text colour from that stored total. Dispose
' detaches the same handlers Init attached.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.APIPlus.Definitions

Namespace OptionSheet.CellItems


    Friend Class CellAccountNetInventory
        Inherits SheetCellItem
        Implements IDisposable

        Private menDisplay As modOptions.OptionSheetCellItemDisplayType = modOptions.OptionSheetCellItemDisplayType.Undefined
        Private msTag As String

        Private moAccount As Account
        Private moDynamicDataHandler As DynamicDataHandler
        Private moPositionCall As Position
        Private moPositionPut As Position
        Private moStrikeGroup As ContractExpiryStrike
        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' Net total from the most recent display-text pass; the style pass reads it to choose a
        ''' colour, so it starts at 0 (black) until text has been formatted once.
        ''' </summary>
        Private mNetInventoryForStrike As Integer? = 0

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poAccount As Account, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penDisplay As modOptions.OptionSheetCellItemDisplayType, ByVal piRow As Integer, ByVal piCol As Integer)
            MyBase.New(grid, piRow, piCol)

            Call Init(poAccount, poDynamicDataHandler, poStrikeGroup, penDisplay)
        End Sub

        ''' <summary>
        ''' The flag makes repeated calls harmless, and once it is set the text pass leaves the cell
        ''' blank.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If mbIsDisposed = False Then
                mbIsDisposed = True
                If moPositionCall IsNot Nothing Then RemoveHandler moPositionCall.PositionUpdate, AddressOf Position_PositionUpdate
                If moPositionPut IsNot Nothing Then RemoveHandler moPositionPut.PositionUpdate, AddressOf Position_PositionUpdate
                If moDynamicDataHandler IsNot Nothing Then RemoveHandler moDynamicDataHandler.Changed, AddressOf DynamicDataHandler_Changed
            End If
        End Sub

        ''' <summary>
        ''' Argument checks throw inside the Try, so a null argument is only traced: the constructor
        ''' still returns, the fields stay unset and no handlers are attached.
        ''' </summary>
        Private Sub Init(ByVal poAccount As Account, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penDisplay As modOptions.OptionSheetCellItemDisplayType)
            Try
                If poAccount Is Nothing Then Throw New Exception("CellAccountNetInventory::Init poAccount cannot be nothing")
                If poDynamicDataHandler Is Nothing Then Throw New Exception("CellAccountNetInventory::Init poDynamicDataHandler cannot be nothing")
                If poStrikeGroup Is Nothing Then Throw New Exception("CellAccountNetInventory::Init poStrikeGroup cannot be nothing")


                moAccount = poAccount
                moDynamicDataHandler = poDynamicDataHandler
                moStrikeGroup = poStrikeGroup
                menDisplay = penDisplay

                ' Positions are looked up only for markets the strike actually has, and a handler
                ' is attached only when the account returns a position for that market.
                If moStrikeGroup.CallMarket IsNot Nothing Then
                    moPositionCall = moAccount.Positions(Me.moStrikeGroup.CallMarket)
                    If moPositionCall IsNot Nothing Then AddHandler moPositionCall.PositionUpdate, AddressOf Position_PositionUpdate
                End If

                If moStrikeGroup.PutMarket IsNot Nothing Then
                    moPositionPut = moAccount.Positions(Me.moStrikeGroup.PutMarket)
                    If moPositionPut IsNot Nothing Then AddHandler moPositionPut.PositionUpdate, AddressOf Position_PositionUpdate
                End If

                If moDynamicDataHandler IsNot Nothing Then
                    AddHandler moDynamicDataHandler.Changed, AddressOf DynamicDataHandler_Changed
                End If

                ' Merges the result of GetStyle into the base style; GetStyle as shown returns a
                ' new Style with nothing set on it.
                UpdateStyle()

            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True only when the merge ran; any exception is traced and the result stays
        ''' False.
        ''' </summary>
        Private Function UpdateStyle() As Boolean
            UpdateStyle = False
            Try
                Dim loStyle As Style = Me.GetStyle()

                If MyBase.Style Is Nothing OrElse MyBase.Style.Equals(loStyle) = False Then
                    MyBase.Style.Merge(loStyle)
                    UpdateStyle = True
                End If
            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Function

        Private Function GetStyle() As Style
            GetStyle = New Style
            If mbIsDisposed = False Then
                Try
                Catch ex As Exception
                    Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End Function

        ''' <summary>
        ''' Position updates flagged as UPL-only do not trigger a redraw; every other position
        ''' update does.
        ''' </summary>
        Private Sub Position_PositionUpdate(ByVal poPositon As Position, ByVal pbUPLOnly As Boolean)
            If Not pbUPLOnly Then MyBase.OnUpdated()
        End Sub

        Private Sub DynamicDataHandler_Changed(sender As Object, e As EventArgs.DynamicDataChangedEventArgs)
            ' Only at-the-money changes cause a redraw; other dynamic data changes are ignored
            ' here.
            If e.AtTheMoneyChanged Then MyBase.OnUpdated()
        End Sub


        Public Overrides Sub OnCustomizeDisplayText(ByVal grid As T4Grid.T4Grid, ByVal e As CustomFormatTextEventArgs)
            MyBase.OnCustomizeDisplayText(grid, e)
            Try
                ' Reset on every pass so the total always reflects current positions rather than
                ' accumulating across redraws.
                mNetInventoryForStrike = 0
                Dim lsValue As String = ""
                If mbIsDisposed = False Then
                    ' Each side is added only when its net is non-zero, and the text is rewritten
                    ' after each addition. Example: call net 3 and put net -5 give a total of -2
                    ' and the text "-2". Call net 2 and put net -2 give "0", whereas two zero nets
                    ' leave the text empty.
                    If moAccount IsNot Nothing AndAlso moStrikeGroup.CallMarket IsNot Nothing AndAlso moAccount.Positions(moStrikeGroup.CallMarket).Display.Net <> 0 Then
                        mNetInventoryForStrike += moAccount.Positions(moStrikeGroup.CallMarket).Display.Net
                        lsValue = String.Format("{0}", mNetInventoryForStrike.ToString)
                    End If

                    If moAccount IsNot Nothing AndAlso moStrikeGroup.PutMarket IsNot Nothing AndAlso moAccount.Positions(moStrikeGroup.PutMarket).Display.Net <> 0 Then
                        mNetInventoryForStrike += moAccount.Positions(moStrikeGroup.PutMarket).Display.Net
                        lsValue = String.Format("{0}", mNetInventoryForStrike.ToString)
                    End If
                End If
                ' Empty text when the cell is disposed or both nets are zero.
                e.FormattedValue = lsValue
            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub OnCustomizeDisplayStyle(ByVal grid As T4Grid.T4Grid, ByVal e As CustomCellStyleEventArgs)
            MyBase.OnCustomizeDisplayStyle(grid, e)

            ' Zoom scales only the font size; for example, a format size of 10 at zoom 1.5 gives
            ' 15.
            Dim ldblZoom As Double = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
            Dim loStyle As Style = e.Style

            loStyle.BackColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryNetFormat.BackColor

            ' Uses the total stored by the last text pass, so the colour matches the number shown:
            ' buy colour for net long, sell colour for net short, black for flat.
            If mNetInventoryForStrike > 0 Then
                loStyle.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
            ElseIf mNetInventoryForStrike < 0 Then
                loStyle.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
            Else
                loStyle.ForeColor = Color.Black
            End If

            loStyle.FontSize = CSng(SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryNetFormat.FontSize * ldblZoom)
            loStyle.FontStyle = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryNetFormat.FontStyle
            loStyle.TextAlignment = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryNetFormat.AlignmentStyle
            loStyle = Nothing
        End Sub

        ''' <summary>
        ''' Always None, because the cell combines both the call and the put of the strike.
        ''' </summary>
        Public ReadOnly Property CallPut As OptionsMath.CallPutType
            Get
                Return OptionsMath.CallPutType.None
            End Get
        End Property

        ''' <summary>
        ''' Returns only the call market, even when a put market exists, and returns Nothing if the
        ''' strike has no call market.
        ''' </summary>
        Public ReadOnly Property StrikeMarket As Market
            Get
                Return moStrikeGroup.CallMarket
            End Get
        End Property

        Public ReadOnly Property StrikeGroup As ContractExpiryStrike
            Get
                Return moStrikeGroup
            End Get
        End Property

        Public Property Tag As String
            Get
                Return msTag
            End Get
            Set(value As String)
                msTag = value
            End Set
        End Property

        ''' <summary>
        ''' The display type passed to Init; it stays Undefined if Init rejected its arguments.
        ''' </summary>
        Public ReadOnly Property Display As modOptions.OptionSheetCellItemDisplayType
            Get
                Return menDisplay
            End Get
        End Property
    End Class
End Namespace
