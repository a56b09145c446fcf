''' <summary>
''' The market tool tip that order confirmations show beside the price clicked; its view type says
''' which kind of window the order came from.
''' </summary>
Public Class T4CustomToolTip
    Public Enum MarketToolTipsViewType
        Undefined = 0
        Chart = 1
    End Enum
End Class
