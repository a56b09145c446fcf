''' <summary>
''' The designer fields of the second volume pad (InitializeComponent is in
''' VolumeButtons2.Designer.vb), its constructor and Dispose.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class VolumeButtons2

    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblRVolumeNet As System.Windows.Forms.Label
    Friend WithEvents numRightVolume As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblRVol As System.Windows.Forms.Label
    Friend WithEvents pnlLeftClick As System.Windows.Forms.Panel
    Friend WithEvents numLeftVolume As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblLVol As System.Windows.Forms.Label
    Friend WithEvents OrderButtons As DALLEDEX.T4Screen2.OrderParameterButtons
    Friend WithEvents pnlPull As System.Windows.Forms.Panel
    Friend WithEvents bbPull As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents bcbTrail As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents bbFlatten As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bcbGTC As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ddcbOCOs As DALLEDEX.T4Screen2.DropDownCheckBox
    Friend WithEvents ddcbActivation As DALLEDEX.T4Screen2.DropDownCheckBox
    Friend WithEvents bcbMX As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents pnlOrderSwitches As System.Windows.Forms.Panel
    Friend WithEvents bbReverse As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ddTemplates As DALLEDEX.T4Screen2.DropDownTabStrip2
    Friend WithEvents bcbOrderTypeTemplates As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents bbEditTemplate As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bcbAlert As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ddOrderTypes As DALLEDEX.T4Screen2.DropDownTabStrip2
    Friend WithEvents OCOBar As DALLEDEX.T4Screen2.OCOBar
    Friend WithEvents StopLimitBar As DALLEDEX.T4Screen2.StopLimitBar
    Friend WithEvents pnlOrderTypeParams As System.Windows.Forms.Panel
    Friend WithEvents AutoOCOBar As DALLEDEX.T4Screen2.AutoOCOBar
    Friend WithEvents pnlLeftBars As System.Windows.Forms.Panel
    Friend WithEvents MaxShowBar As DALLEDEX.T4Screen2.MaxShowBar
    Friend WithEvents pnlActivation As System.Windows.Forms.Panel
    Friend WithEvents txtActivation As System.Windows.Forms.TextBox
    Friend WithEvents pnlRightClick As System.Windows.Forms.Panel
    Friend WithEvents pnlAlert As System.Windows.Forms.Panel
    Friend WithEvents bcbAlertAutoReset As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents AlertAutoResetDistanceBar1 As DALLEDEX.T4Screen2.AlertAutoResetDistanceBar
    Friend WithEvents AlertMinVolumeBar1 As DALLEDEX.T4Screen2.AlertMinVolumeBar

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        moOrderParameters = New OrderParameterConfig()
        OrderButtons.Init(moOrderParameters)
        moResizeTimer = New System.Windows.Forms.Timer()
        moResizeTimer.Interval = 50
        moResizeTimer.Enabled = True
        mblnInitialized = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                DeregisterContractPositionEvents()
                If moResizeTimer IsNot Nothing Then moResizeTimer.Dispose()
                If components IsNot Nothing Then components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
