''' <summary>
''' A time entry of the activation dialog: none (when allowed), a date and time, or a time-lapse
''' in seconds from now. ValueChanged is raised on any change by the user.
''' </summary>
Public Class ActivationTime
    Inherits ctlCoreBase

    ''' <summary>
    ''' Carries no data; listeners read ActivationTimeType, DateTime or TimeLapse.
    ''' </summary>
    Public Event ValueChanged()

    Private WithEvents rbNone As System.Windows.Forms.RadioButton
    Private WithEvents rbDateTime As System.Windows.Forms.RadioButton
    Private WithEvents rbTimeLapse As System.Windows.Forms.RadioButton
    Private WithEvents dtpDateTime As System.Windows.Forms.DateTimePicker
    Private WithEvents numTimeLapse As System.Windows.Forms.NumericUpDown
    Private lblSeconds As System.Windows.Forms.Label
    Private mblnAllowNone As Boolean = True
    ''' <summary>
    ''' True while a setter changes the controls, so the change handlers skip ValueChanged; only
    ''' user edits raise it.
    ''' </summary>
    Private mblnSetting As Boolean

    Public Sub New()
        MyBase.New()
        Me.SuspendLayout()
        rbNone = New RadioButton() With {.Text = ResourceManager.GetResourceString(Me.GetType(), "None"), .Location = New Point(0, 0), .AutoSize = True}
        rbDateTime = New RadioButton() With {.Text = ResourceManager.GetResourceString(Me.GetType(), "At"), .Location = New Point(0, 26), .Size = New Size(60, 20)}
        rbTimeLapse = New RadioButton() With {.Text = ResourceManager.GetResourceString(Me.GetType(), "After"), .Location = New Point(0, 52), .Size = New Size(60, 20)}
        dtpDateTime = New DateTimePicker() With {.Location = New Point(62, 24), .Size = New Size(136, 20),
                                                 .Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm:ss"}
        ' The time-lapse ranges from 0 to 86400 seconds.
        numTimeLapse = New NumericUpDown() With {.Location = New Point(62, 50), .Size = New Size(70, 20), .Minimum = 0, .Maximum = 86400}
        lblSeconds = New Label() With {.Text = ResourceManager.GetResourceString(Me.GetType(), "seconds"), .Location = New Point(136, 53), .AutoSize = True}
        Me.Controls.AddRange(New Control() {rbNone, rbDateTime, rbTimeLapse, dtpDateTime, numTimeLapse, lblSeconds})
        Me.Size = New Size(200, 76)
        Me.ResumeLayout(False)
        ' Goes through the setter, so the control starts on None with both inputs disabled and
        ' without raising ValueChanged.
        ActivationTimeType = ActivationTimeType.None
    End Sub

    ''' <summary>False hides the None choice (a time is then required).</summary>
    Public Property AllowNone() As Boolean
        Get
            Return mblnAllowNone
        End Get
        Set(ByVal value As Boolean)
            mblnAllowNone = value
            rbNone.Visible = value
            ' Hiding None while it is selected moves the choice to TimeLapse, so a hidden choice
            ' never stays selected.
            If Not value AndAlso rbNone.Checked Then ActivationTimeType = ActivationTimeType.TimeLapse
        End Set
    End Property

    Public Property ActivationTimeType() As ActivationTimeType
        Get
            ' When no button is checked, the result is None.
            If rbDateTime.Checked Then Return ActivationTimeType.DateTime
            If rbTimeLapse.Checked Then Return ActivationTimeType.TimeLapse
            Return ActivationTimeType.None
        End Get
        Set(ByVal value As ActivationTimeType)
            mblnSetting = True
            ' A value that is none of the three leaves every button unchecked, and the getter then
            ' returns None.
            rbNone.Checked = (value = ActivationTimeType.None)
            rbDateTime.Checked = (value = ActivationTimeType.DateTime)
            rbTimeLapse.Checked = (value = ActivationTimeType.TimeLapse)
            dtpDateTime.Enabled = rbDateTime.Checked
            numTimeLapse.Enabled = rbTimeLapse.Checked
            mblnSetting = False
        End Set
    End Property

    ''' <summary>The date and time (before the picker's minimum, the minimum is shown).</summary>
    Public Property DateTime() As Date
        Get
            Return dtpDateTime.Value
        End Get
        Set(ByVal value As Date)
            mblnSetting = True
            ' Values above the picker's MaxDate are also clamped. DateTimePicker.Value throws on a
            ' date outside MinDate to MaxDate.
            If value < dtpDateTime.MinDate Then value = dtpDateTime.MinDate
            If value > dtpDateTime.MaxDate Then value = dtpDateTime.MaxDate
            dtpDateTime.Value = value
            mblnSetting = False
        End Set
    End Property

    ''' <summary>The time-lapse in whole seconds.</summary>
    Public Property TimeLapse() As Integer
        Get
            ' CInt rounds the Decimal Value; with the default of no decimal places, the value is
            ' already whole.
            Return CInt(numTimeLapse.Value)
        End Get
        Set(ByVal value As Integer)
            mblnSetting = True
            ' Clamped because NumericUpDown.Value throws outside Minimum to Maximum. For example,
            ' 100000 becomes 86400 and -5 becomes 0.
            numTimeLapse.Value = Math.Max(numTimeLapse.Minimum, Math.Min(numTimeLapse.Maximum, value))
            mblnSetting = False
        End Set
    End Property

    ''' <summary>
    ''' One user choice fires CheckedChanged on both the button turning off and the one turning on.
    ''' Only the one turning on raises ValueChanged, so each choice gives one event.
    ''' </summary>
    Private Sub Choice_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbNone.CheckedChanged, rbDateTime.CheckedChanged, rbTimeLapse.CheckedChanged
        If mblnSetting Then Exit Sub
        dtpDateTime.Enabled = rbDateTime.Checked
        numTimeLapse.Enabled = rbTimeLapse.Checked
        If DirectCast(sender, RadioButton).Checked Then RaiseEvent ValueChanged()
    End Sub

    Private Sub Value_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpDateTime.ValueChanged, numTimeLapse.ValueChanged
        If Not mblnSetting Then RaiseEvent ValueChanged()
    End Sub

End Class
