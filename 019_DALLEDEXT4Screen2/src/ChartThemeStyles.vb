' Adapts the application's shared theme to the chart library's style interface, so charts draw
' with the same colours and font settings as the rest of the screen. Each colour, font size, font
' style and title bar flag is looked up again on the global theme instance every time it is read.
' Nothing is cached, so a theme change shows up on the chart's next read without building a new
' object. Only the font family is fixed when the object is created. That one family serves the
' time scale, the price scale and the chart content alike.
Imports System.Drawing

Public Class ChartThemeStyles
    Implements T4Chart.IThemeStyles
    ''' <summary>
    ''' This is set once by the constructor and never reassigned, so all three font family
    ''' properties always return the same value.
    ''' </summary>
    Private msFontFmaily As String

    ''' <summary>
    ''' The family passed in here is returned unchanged, so the caller decides which typeface charts
    ''' use; the theme only supplies sizes and styles.
    ''' </summary>
    Public Sub New(psFontFamily As String)
        msFontFmaily = psFontFamily
    End Sub

    ''' <summary>
    ''' The chart's bid colour comes from the bid display's alternate back colour, not its main back
    ''' colour; the main back colour is exposed separately as the background.
    ''' </summary>
    Public ReadOnly Property BidColor As Color Implements T4Chart.IThemeStyles.BidColor
        Get
            Return APIPlus.Theme.Instance.Styles.BidDisplay.AlternateBackColor
        End Get
    End Property

    ''' <summary>
    ''' Bid and offer each map three theme colours: the alternate back colour, the back colour and
    ''' the plot colour.
    ''' </summary>
    Public ReadOnly Property BidBackgroundColor As Color Implements T4Chart.IThemeStyles.BidBackgroundColor
        Get
            Return APIPlus.Theme.Instance.Styles.BidDisplay.BackColor
        End Get
    End Property

    Public ReadOnly Property BidPlotColor As Color Implements T4Chart.IThemeStyles.BidPlotColor
        Get
            Return APIPlus.Theme.Instance.Styles.BidDisplay.PlotColor
        End Get
    End Property

    Public ReadOnly Property OfferColor As Color Implements T4Chart.IThemeStyles.OfferColor
        Get
            Return APIPlus.Theme.Instance.Styles.OfferDisplay.AlternateBackColor
        End Get
    End Property

    Public ReadOnly Property OfferBackgroundColor As Color Implements T4Chart.IThemeStyles.OfferBackgroundColor
        Get
            Return APIPlus.Theme.Instance.Styles.OfferDisplay.BackColor
        End Get
    End Property

    Public ReadOnly Property OfferPlotColor As Color Implements T4Chart.IThemeStyles.OfferPlotColor
        Get
            Return APIPlus.Theme.Instance.Styles.OfferDisplay.PlotColor
        End Get
    End Property

    ''' <summary>
    ''' Trade exposes only the alternate back colour and the plot colour, with no background
    ''' property.
    ''' </summary>
    Public ReadOnly Property TradeColor As Color Implements T4Chart.IThemeStyles.TradeColor
        Get
            Return APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor
        End Get
    End Property

    Public ReadOnly Property TradePlotColor As Color Implements T4Chart.IThemeStyles.TradePlotColor
        Get
            Return APIPlus.Theme.Instance.Styles.TradeDisplay.PlotColor
        End Get
    End Property

    ''' <summary>
    ''' For settlement, the main back colour serves as the colour, since there is no alternate or
    ''' background pair.
    ''' </summary>
    Public ReadOnly Property SettlementColor As Color Implements T4Chart.IThemeStyles.SettlementColor
        Get
            Return APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
        End Get
    End Property

    Public ReadOnly Property SettlementPlotColor As Color Implements T4Chart.IThemeStyles.SettlementPlotColor
        Get
            Return APIPlus.Theme.Instance.Styles.SettlementDisplay.PlotColor
        End Get
    End Property

    ''' <summary>
    ''' Positive and negative values take the display's font colour rather than a back colour, which
    ''' suits text that marks gains and losses.
    ''' </summary>
    Public ReadOnly Property PositiveValueColor As Color Implements T4Chart.IThemeStyles.PositiveValueColor
        Get
            Return APIPlus.Theme.Instance.Styles.PositiveDisplay.FontColor
        End Get
    End Property

    Public ReadOnly Property NegativeValueColor As Color Implements T4Chart.IThemeStyles.NegativeValueColor
        Get
            Return APIPlus.Theme.Instance.Styles.NegativeDisplay.FontColor
        End Get
    End Property

    Public ReadOnly Property GridColumnHighlightColor As Color Implements T4Chart.IThemeStyles.GridColumnHighlightColor
        Get
            Return APIPlus.Theme.Instance.Styles.GridColumnHighlightDisplay.BackColor
        End Get
    End Property

    Public ReadOnly Property ChartTimeScaleFontFamily As String Implements T4Chart.IThemeStyles.ChartTimeScaleFontFamily
        Get
            Return msFontFmaily
        End Get
    End Property

    ''' <summary>
    ''' Sizes and styles are read separately for each of the time scale, price scale and content
    ''' areas, so each area can differ in size and weight while sharing one family.
    ''' </summary>
    Public ReadOnly Property ChartTimeScaleFontSize As Single Implements T4Chart.IThemeStyles.ChartTimeScaleFontSize
        Get
            Return APIPlus.Theme.Instance.Styles.ChartTimeScaleStyle.FontSize
        End Get
    End Property

    Public ReadOnly Property ChartTimeScaleFontStyle As FontStyle Implements T4Chart.IThemeStyles.ChartTimeScaleFontStyle
        Get
            Return APIPlus.Theme.Instance.Styles.ChartTimeScaleStyle.FontStyle
        End Get
    End Property

    Public ReadOnly Property ChartPriceScaleFontFamily As String Implements T4Chart.IThemeStyles.ChartPriceScaleFontFamily
        Get
            Return msFontFmaily
        End Get
    End Property

    Public ReadOnly Property ChartPriceScaleFontSize As Single Implements T4Chart.IThemeStyles.ChartPriceScaleFontSize
        Get
            Return APIPlus.Theme.Instance.Styles.ChartPriceScaleStyle.FontSize
        End Get
    End Property

    Public ReadOnly Property ChartPriceScaleFontStyle As FontStyle Implements T4Chart.IThemeStyles.ChartPriceScaleFontStyle
        Get
            Return APIPlus.Theme.Instance.Styles.ChartPriceScaleStyle.FontStyle
        End Get
    End Property

    Public ReadOnly Property ChartContentFontFamily As String Implements T4Chart.IThemeStyles.ChartContentFontFamily
        Get
            Return msFontFmaily
        End Get
    End Property

    Public ReadOnly Property ChartContentFontSize As Single Implements T4Chart.IThemeStyles.ChartContentFontSize
        Get
            Return APIPlus.Theme.Instance.Styles.ChartContentStyle.FontSize
        End Get
    End Property

    Public ReadOnly Property ChartContentFontStyle As FontStyle Implements T4Chart.IThemeStyles.ChartContentFontStyle
        Get
            Return APIPlus.Theme.Instance.Styles.ChartContentStyle.FontStyle
        End Get
    End Property

    ''' <summary>
    ''' This is read from the theme's config section rather than its styles, unlike every other
    ''' property here.
    ''' </summary>
    Public ReadOnly Property ShowCustomTitlebar As Boolean Implements T4Chart.IThemeStyles.ShowCustomTitlebar
        Get
            Return APIPlus.Theme.Instance.Config.ShowCustomTitleBar
        End Get
    End Property
End Class
