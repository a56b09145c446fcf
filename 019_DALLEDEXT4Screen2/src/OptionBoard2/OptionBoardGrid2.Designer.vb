Namespace OptionBoard2
Partial Public Class OptionBoardGrid2
    Inherits ctlCoreBase
    Implements APIPlus.ISettings

    Friend WithEvents lblTktCallPut As APIPlus.BetterLabel2
    Friend WithEvents cboAccount As APIPlus.BetterCombo2
    Friend WithEvents wsbNew As WindowSplitButton2
    Friend WithEvents TabPicker1 As T4Controls.Controls.TabPicker
    Friend WithEvents acctSearch As APIPlus.ListSearch
    Friend WithEvents numPrice As NumPicker2
    Friend WithEvents numVol As NumPicker2
    Friend WithEvents cboCallPut As APIPlus.BetterCombo2
    Friend WithEvents mnuChart As APIPlus.ToolStripBetterMenuItem
End Class
End Namespace
