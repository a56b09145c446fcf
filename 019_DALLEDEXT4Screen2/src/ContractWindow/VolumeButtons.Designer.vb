''' <summary>
''' The volume pad's designer fields that VolumeButtons.vb does not declare (InitializeComponent is
''' in VolumeButtons.InitializeComponent.vb), and the constructor that builds the controls.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class VolumeButtons

    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblRVolumeNet As System.Windows.Forms.Label
    Friend WithEvents numRightVolume As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblRVol As System.Windows.Forms.Label
    Friend WithEvents pnlLeftClick As System.Windows.Forms.Panel
    Friend WithEvents numLeftVolume As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblLVol As System.Windows.Forms.Label
    Friend WithEvents pnlPull As System.Windows.Forms.Panel
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents bcbTrail As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents bbFlatten As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bcbGTC As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ddcbOCOs As DALLEDEX.T4Screen2.DropDownCheckBox
    Friend WithEvents OCOBar As DALLEDEX.T4Screen2.OCOBar
    Friend WithEvents StopLimitBar As DALLEDEX.T4Screen2.StopLimitBar
    Friend WithEvents pnlOrderTypeParams As System.Windows.Forms.Panel
    Friend WithEvents AutoOCOBar As DALLEDEX.T4Screen2.AutoOCOBar
    Friend WithEvents pnlRightClick As System.Windows.Forms.Panel

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        moResizeTimer = New System.Windows.Forms.Timer()
        moResizeTimer.Interval = 50
        moResizeTimer.Enabled = True
        mblnInitialized = True
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Contract_Global)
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
