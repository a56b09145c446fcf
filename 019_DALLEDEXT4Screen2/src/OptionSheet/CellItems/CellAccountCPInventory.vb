' Drives one grid cell that shows the account's net position in the call or put market of a single
' strike. Init resolves that market from the strike group and subscribes to the position's
' PositionUpdate event and the dynamic data handler's Changed event. Either handler asks the grid
' to refresh through OnUpdated, and the formatting overrides then rebuild the text and style.
' Dispose detaches both handlers, and from then on the text override renders an empty cell.
Imports System.Drawing
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Options
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.CellItems

    Friend Class CellAccountCPInventory
        Inherits SheetCellItem
        Implements IDisposable

        Private menDisplay As modOptions.OptionSheetCellItemDisplayType = modOptions.OptionSheetCellItemDisplayType.Undefined
        Private msTag As String
        Private moAccount As Account
        Private moDynamicDataHandler As DynamicDataHandler
        Private moPosition As Position
        Private moStrikeGroup As ContractExpiryStrike
        Private moStrikeMarket As Market
        Private menCallPut As OptionsMath.CallPutType = OptionsMath.CallPutType.Undefined
        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' Bad arguments don't make construction fail: Init traces the error itself, so the caller
        ''' always gets a cell back.
        ''' </summary>
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poAccount As Account, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrike As ContractExpiryStrike, ByVal penCallPut As OptionsMath.CallPutType, ByVal penDisplay As modOptions.OptionSheetCellItemDisplayType, ByVal piRow As Integer, ByVal piCol As Integer)
            MyBase.New(grid, piRow, piCol)
            Init(poAccount, poDynamicDataHandler, poStrike, penCallPut, penDisplay)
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
        ''' The null checks throw inside the Try, so a missing account, handler or strike is only
        ''' traced, and the cell stays unsubscribed with empty text.
        ''' </summary>
        Private Sub Init(ByVal poAccount As Account, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penCallPut As OptionsMath.CallPutType, ByVal penDisplay As modOptions.OptionSheetCellItemDisplayType)
            Try
                '
                ' Asserts
                '
                If poAccount Is Nothing Then
                    Throw New Exception("CellAccountCPInventory::Init poAccount cannot be nothing")
                End If
                If poDynamicDataHandler Is Nothing Then
                    Throw New Exception("CellAccountCPInventory::Init poDynamicDataHandler cannot be nothing")
                End If
                If poStrikeGroup Is Nothing Then
                    Throw New Exception("CellAccountCPInventory::Init poStrikeGroup cannot be nothing")
                End If

                '
                ' Set properties
                '
                moAccount = poAccount
                moDynamicDataHandler = poDynamicDataHandler
                moStrikeGroup = poStrikeGroup
                menCallPut = penCallPut
                menDisplay = penDisplay
                ' If GetMarket returns Nothing, no position is subscribed and
                ' OnCustomizeDisplayText leaves the cell empty.
                moStrikeMarket = moStrikeGroup.GetMarket(penCallPut)

                '
                ' Subscribe to events
                '
                If moStrikeMarket IsNot Nothing Then
                    ' The Position reference is kept so that Dispose can remove the same handler
                    ' that is added here.
                    moPosition = moAccount.Positions(moStrikeMarket)
                    If moPosition IsNot Nothing Then
                        AddHandler moPosition.PositionUpdate, AddressOf Position_PositionUpdate
                    End If
                End If
                If (moDynamicDataHandler IsNot Nothing) Then
                    AddHandler moDynamicDataHandler.Changed, AddressOf DynamicDataHandler_Changed
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Updates with pbUPLOnly set are ignored, and only the other updates trigger a refresh of
        ''' the net quantity shown.
        ''' </summary>
        Private Sub Position_PositionUpdate(ByVal poPositon As Position, ByVal pbUPLOnly As Boolean)
            If Not pbUPLOnly Then
                OnUpdated()
            End If
        End Sub

        ''' <summary>
        ''' Refreshes only when the at-the-money strike moves; other dynamic data changes don't
        ''' trigger a refresh.
        ''' </summary>
        Private Sub DynamicDataHandler_Changed(ByVal sender As Object, ByVal e As EventArgs.DynamicDataChangedEventArgs)
            If e.AtTheMoneyChanged Then
                OnUpdated()
            End If
        End Sub

#End Region

#Region " Overrides - Formatting "

        ''' <summary>
        ''' Re-reads the position from moAccount.Positions on every format pass instead of using
        ''' moPosition, and shows its Display.Net as plain text. For example, net -3 shows "-3",
        ''' while a net of 0, a disposed cell or a missing market gives an empty string. An
        ''' exception is traced and leaves the value set by the base call.
        ''' </summary>
        Public Overrides Sub OnCustomizeDisplayText(ByVal grid As T4Grid.T4Grid, ByVal e As CustomFormatTextEventArgs)
            MyBase.OnCustomizeDisplayText(grid, e)
            Try
                Dim lsText As String = ""
                If Not mbIsDisposed Then
                    If moAccount IsNot Nothing AndAlso moStrikeMarket IsNot Nothing Then
                        If moAccount.Positions(moStrikeMarket).Display.Net <> 0 Then
                            lsText = String.Format("{0}", moAccount.Positions(moStrikeMarket).Display.Net.ToString)
                        End If
                    End If
                End If
                e.FormattedValue = lsText
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub OnCustomizeDisplayStyle(ByVal grid As T4Grid.T4Grid, ByVal e As CustomCellStyleEventArgs)
            MyBase.OnCustomizeDisplayStyle(grid, e)
            ' Style values are read from the shared InventoryCPFormat settings on every pass, so a
            ' settings change shows on the next repaint without rebuilding the cell.
            Dim dblSheetZoom As Double = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
            With e.Style
                .BackColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryCPFormat.BackColor
                .ForeColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryCPFormat.FontColor
                ' CInt rounds to the nearest integer with ties to even. A font size of 10 at zoom
                ' 1.25 gives 12.5, which becomes 12, while zoom 1.35 gives 13.5, which becomes 14.
                .FontSize = CInt(SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryCPFormat.FontSize * dblSheetZoom)
                .FontStyle = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryCPFormat.FontStyle
                .TextAlignment = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.InventoryCPFormat.AlignmentStyle
            End With

        End Sub

#End Region

    End Class

End Namespace
