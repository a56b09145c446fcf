' Declares, as one part of a partial class, the child controls of a control that inherits
' ctlCoreBase and implements ISettings. Each field is WithEvents, so a Handles clause in the class
' can bind to that control's events, and Friend access lets code in the same assembly reach the
' fields.
Imports T4.VolBox

Partial Public Class VolumeButtons
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings


    ''' <summary>
    ''' WithEvents handlers attach only when a control is assigned to the field, and they move to
    ''' the new control on reassignment.
    ''' </summary>
    Friend WithEvents ddOrderTypes As DropDownTabStrip2
    Friend WithEvents pnlActivation As System.Windows.Forms.Panel
    Friend WithEvents txtActivation As System.Windows.Forms.TextBox
    Friend WithEvents pnlOrderSwitches As System.Windows.Forms.Panel

    Friend WithEvents bbPull As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ddcbActivation As DropDownCheckBox
    Friend WithEvents bcbMX As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents MaxShowBar As MaxShowBar
    Friend WithEvents bbEditTemplate As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bcbOrderTypeTemplates As DALLEDEX.APIPlus.BetterCheckboxButton2


    Friend WithEvents bcbAlert As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents pnlAlert As System.Windows.Forms.Panel
    Friend WithEvents bcbAlertAutoReset As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents bcbAlertGTC As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents AlertAutoResetDistanceBar1 As AlertAutoResetDistanceBar
    Friend WithEvents AlertMinVolumeBar1 As AlertMinVolumeBar
    Friend WithEvents ddTemplates As DropDownTabStrip2

    Friend WithEvents bbReverse As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pnlLeftBars As System.Windows.Forms.Panel

End Class
