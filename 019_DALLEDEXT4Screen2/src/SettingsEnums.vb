Imports System.ComponentModel

''' <summary>How often a contract window repaints the market data it has queued (milliseconds).</summary>
Public Enum ContractWindowFlushTimerIntervalType
    <Description("Very Fast")> VeryFast = 15
    <Description("Fast")> Fast = 50
    <Description("Normal")> Normal = 100
    <Description("Slow")> Slow = 250
End Enum

''' <summary>The text encoding of the values the DDE server hands out.</summary>
Public Enum TextEncodingType
    <Description("ASCII")> ASCII
    <Description("Unicode")> Unicode
    <Description("UTF-32")> UTF32
End Enum

''' <summary>The form of a grid report (fills, orders).</summary>
Public Enum ReportTemplateType
    <Description("Text")> Text
    <Description("PDF")> PDF
End Enum

''' <summary>Where a grid report opens.</summary>
Public Enum ReportViewerType
    <Description("Default")> [Default]
    <Description("Browser")> Browser
    <Description("HTML")> HTML
    <Description("E-mail")> Email
    <Description("E-mail Client")> EmailClient
End Enum

''' <summary>How a position's volume is shown.</summary>
Public Enum VolumeFormatType
    <Description("T4")> T4
    <Description("Net Only")> NetOnly
    <Description("Net and Buy/Sell")> NetAndBuySell
    <Description("Buy/Sell and Net")> BuySellAndNet
End Enum

''' <summary>How a background image fills its area.</summary>
Public Enum ImageBackgroundStyle
    <Description("Stretched")> Stretched
    <Description("Centered")> Centered
    <Description("Tiled")> Tiled
End Enum

''' <summary>Which trades the option/contract history shows. None (no filter) is All.</summary>
Public Enum TradeDisplayType
    <Description("All")> All = 0
    None = All
    <Description("Spreads Only")> Flyonly = 1
    <Description("Outrights Only")> Outrightonly = 2
End Enum
