Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports T4.modOptions

Namespace OptionSheet.CellItems
    ''' <summary>
    ''' Cell with fixed text whose colours and font come from the display settings picked by its
    ''' display type.
    ''' </summary>
    Friend Class CellDynamicStyleTextItem

        Inherits SheetCellItem
        Implements IDisposable

        ''' <summary>
        ''' Kept from the constructor; the members here never read it.
        ''' </summary>
        Private moConfig As SheetConfig
        Private mstrText As String
        ''' <summary>
        ''' Fixed at construction. It picks which settings group OnCustomizeDisplayStyle copies
        ''' colours and font from: strike price, second strike price or separator.
        ''' </summary>
        Private menCellDisplayType As modOptions.OptionSheetCellItemDisplayType
        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' After Dispose the cell shows empty text.
        ''' </summary>
        Public Overrides ReadOnly Property Text As String
            Get
                ' Nothing in the class clears the flag, so once disposed the cell cannot show its
                ' text again.
                If Not mbIsDisposed Then
                    Return Me.mstrText
                End If
                Return ""
            End Get
        End Property

#Region "Constructors"

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal text As String, ByVal row As Integer, ByVal col As Integer, _
                       ByVal penCellDisplayType As OptionSheetCellItemDisplayType, ByVal poConfig As SheetConfig)
            ' The base class is given the grid and the cell position. This class only keeps the
            ' text and the display type.
            MyBase.New(grid, row, col)

            Me.moConfig = poConfig
            Me.menCellDisplayType = penCellDisplayType
            Me.mstrText = text
        End Sub

#End Region

        ''' <summary>
        ''' The base style is applied first. The display type's settings then overwrite back colour,
        ''' font colour, font size and font style, so they win over whatever the base set.
        ''' </summary>
        Public Overrides Sub OnCustomizeDisplayStyle(grid As T4Grid.T4Grid, e As T4Grid.CustomCellStyleEventArgs)
            MyBase.OnCustomizeDisplayStyle(grid, e)
            ' Zoom is read from the shared settings on every call, so a changed zoom shows on the
            ' next restyle without rebuilding the cell.
            Dim mdblLastZoom As Double = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
            Dim cs As T4Grid.Style = e.Style
            ' Font size is the setting scaled by zoom, e.g. 10 points at zoom 1.2 gives 12.
            ' Display types not listed keep the base style.
            Select Case menCellDisplayType
                Case OptionSheetCellItemDisplayType.Strike
                    cs.BackColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPriceDisplay.BackColor
                    cs.ForeColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPriceDisplay.FontColor
                    ' The size times the zoom is worked out as a Double and then narrowed to
                    ' Single for the style's font size.
                    cs.FontSize = CType(CSng(DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPriceDisplay.FontSize * mdblLastZoom), Single)
                    cs.FontStyle = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPriceDisplay.FontStyle
                ' Same four properties as the strike case, taken from the second strike-price
                ' settings group.
                Case OptionSheetCellItemDisplayType.Strike2
                    cs.BackColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPrice2Display.BackColor
                    cs.ForeColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPrice2Display.FontColor
                    cs.FontSize = CType(CSng(DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPrice2Display.FontSize * mdblLastZoom), Single)
                    cs.FontStyle = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.StrikesPrice2Display.FontStyle

                ' Separator cells use their own settings group, so separator rows can look unlike
                ' strike cells.
                Case OptionSheetCellItemDisplayType.Seperator
                    cs.BackColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SeperatorDisplay.BackColor
                    cs.ForeColor = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SeperatorDisplay.FontColor
                    cs.FontSize = CType(CSng(DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SeperatorDisplay.FontSize * mdblLastZoom), Single)
                    cs.FontStyle = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SeperatorDisplay.FontStyle
            End Select
            ' This only clears the local variable. It does not assign anything to e.Style.
            cs = Nothing
        End Sub

        ''' <summary>
        ''' This only sets the flag, which makes Text return an empty string.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' The guard makes repeated Dispose calls leave the state unchanged.
            If Not mbIsDisposed Then
                mbIsDisposed = True
            End If
        End Sub
    End Class
End Namespace
