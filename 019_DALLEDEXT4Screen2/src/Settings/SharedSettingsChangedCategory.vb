Namespace Settings
    'When updating THIS enum, update the categories in T4UserSettings class
    Public Enum SharedSettingsChangedCategory
        ''' <summary>
        ''' Members number implicitly from Undefined = 0. Appending keeps stored values; inserting a
        ''' member shifts every later one.
        ''' </summary>
        Undefined
        SheetViews
        SheetFormats
        PortfolioViews
        OptionStrategyColumns
        OptionStrategySettings
        OptionsGlobalHeatMap
        OptionsGlobalNumericDisplay
        OptionsGlobalClickTrading
        OptionsGlobalGeneral
        FastBoardViews
        PortfolioSettings
        Theme
    End Enum
End Namespace
