Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace OrderTemplateManagement.GridEditors

    ''' <summary>
    ''' Popup of the order template grids' Buy and Sell cells: edits the order a template places at
    ''' one price level (volume, price and time type, time offset, stop limit level, trailing and
    ''' max show). The side and the level come from the cell and stay as they are; a volume of 0
    ''' takes the order off the level (the template drops zero-volume legs). OK accepts, Cancel or
    ''' closing gives back the cell's value.
    ''' </summary>
    Public Class OrderTemplateLegEditorPopupForm
        Inherits frmThemePopup
        Implements IPopupEditorForm

        ''' <summary>
        ''' Combo items are added in this order and the selected index is mapped back through this
        ''' same array, so the two stay aligned by position; the first entry, Limit, is also the
        ''' fallback for a price type the list lacks.
        ''' </summary>
        Private Shared ReadOnly marrPriceTypes() As PriceType = {PriceType.Limit, PriceType.Market, PriceType.MIT, PriceType.Stop, PriceType.StopLimit, PriceType.SynSL}
        ''' <summary>
        ''' Same position rule as the price types: Day, at index 0, is the fallback and the start
        ''' value for an empty level.
        ''' </summary>
        Private Shared ReadOnly marrTimeTypes() As TimeType = {TimeType.Day, TimeType.GoodtillCancel, TimeType.ImmediateCancel, TimeType.MarketOpen, TimeType.CancelNoAdjust}

        ''' <summary>
        ''' The leg handed in by SetValue: the new leg takes its side and level, and GetValue
        ''' returns this object itself unless OK was accepted.
        ''' </summary>
        Private moOriginal As OrderTemplateLeg
        ''' <summary>
        ''' Starts as Cancel, so closing the popup any way other than an accepted OK returns the
        ''' original leg.
        ''' </summary>
        Private meResult As PopupResult = PopupResult.Cancel

        Private ReadOnly lblTitle As New Label With {.AutoSize = True, .Padding = New Padding(0, 0, 0, 4)}
        Private ReadOnly nudVolume As New NumericUpDown With {.Minimum = 0, .Maximum = 1000000, .Width = 90}
        Private ReadOnly cboPriceType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
        Private ReadOnly cboTimeType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
        Private ReadOnly nudTimeOffset As New NumericUpDown With {.Minimum = 0, .Maximum = 86400, .Width = 90}
        ''' <summary>
        ''' Levels may be negative; SetValue clamps a leg's level into this range.
        ''' </summary>
        Private ReadOnly nudStopLimitLevel As New NumericUpDown With {.Minimum = -1000, .Maximum = 1000, .Width = 90}
        Private ReadOnly chkTrailing As New CheckBox With {.AutoSize = True}
        Private ReadOnly nudMaxShow As New NumericUpDown With {.Minimum = 0, .Maximum = 1000000, .Width = 90}
        Private WithEvents btnOK As New Button With {.AutoSize = True}
        Private WithEvents btnCancel As New Button With {.AutoSize = True}

        Public Event ValueUpdated As EventHandler Implements IPopupEditorForm.ValueUpdated

        ''' <summary>The market the levels are ticks of.</summary>
        Public Property Market As Market
        ''' <summary>The template the leg belongs to.</summary>
        Public Property Template As OrderSubmissionTemplateBase

        ''' <summary>
        ''' The action runs after the controls are built, so the caller can set Market, Template or
        ''' anything else on a form that is already filled.
        ''' </summary>
        Public Sub New(ByVal initializeaction As Action(Of OrderTemplateLegEditorPopupForm))
            MyBase.New()
            InitializeControls()
            If initializeaction IsNot Nothing Then initializeaction(Me)
        End Sub

        Private Sub InitializeControls()
            SuspendLayout()
            FormBorderStyle = FormBorderStyle.FixedSingle
            ShowInTaskbar = False
            TopMost = True
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            Text = ""

            For Each lePriceType As PriceType In marrPriceTypes
                ' Each entry shows the resource string keyed by the enum name; only its index is
                ' read back, never its text.
                cboPriceType.Items.Add(ResourceManager.GetResourceString(Me.GetType(), lePriceType.ToString()))
            Next
            For Each leTimeType As TimeType In marrTimeTypes
                cboTimeType.Items.Add(ResourceManager.GetResourceString(Me.GetType(), leTimeType.ToString()))
            Next
            btnOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
            btnCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")

            ' Row 0 holds the title across both columns, rows 1 to 7 a label and its editor, row 8
            ' the buttons.
            Dim loTable As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Padding = New Padding(6), .Dock = DockStyle.Fill}
            loTable.Controls.Add(lblTitle, 0, 0)
            loTable.SetColumnSpan(lblTitle, 2)
            AddRow(loTable, 1, "Volume", nudVolume)
            AddRow(loTable, 2, "Price Type", cboPriceType)
            AddRow(loTable, 3, "Time Type", cboTimeType)
            AddRow(loTable, 4, "Time Offset (s)", nudTimeOffset)
            AddRow(loTable, 5, "Stop Limit Level", nudStopLimitLevel)
            AddRow(loTable, 6, "Trailing", chkTrailing)
            AddRow(loTable, 7, "Max Show", nudMaxShow)
            ' Right-to-left flow puts the first control added, Cancel, at the right edge with OK
            ' to its left.
            Dim loButtons As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill}
            loButtons.Controls.Add(btnCancel)
            loButtons.Controls.Add(btnOK)
            loTable.Controls.Add(loButtons, 0, 8)
            loTable.SetColumnSpan(loButtons, 2)
            Controls.Add(loTable)
            ' Enter clicks OK and Escape clicks Cancel, running the same handlers as the buttons.
            AcceptButton = btnOK
            CancelButton = btnCancel
            ResumeLayout(True)
        End Sub

        Private Sub AddRow(ByVal poTable As TableLayoutPanel, ByVal piRow As Integer, ByVal psLabel As String, ByVal poControl As Control)
            poTable.Controls.Add(New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left, .Text = ResourceManager.GetResourceString(Me.GetType(), psLabel)}, 0, piRow)
            poTable.Controls.Add(poControl, 1, piRow)
        End Sub

        ''' <summary>The cell's leg: its settings fill the fields (an empty level starts as a 1 lot limit day order).</summary>
        Public Sub SetValue(ByVal val As Object) Implements IPopupEditorForm.SetValue
            moOriginal = TryCast(val, OrderTemplateLeg)
            If moOriginal Is Nothing Then Exit Sub
            lblTitle.Text = String.Format("{0} {1} {2}", ResourceManager.GetResourceString(Me.GetType(), moOriginal.BuySell.ToString()), ResourceManager.GetResourceString(Me.GetType(), "level"), moOriginal.PriceLevel)
            If moOriginal.IsValid() Then
                nudVolume.Value = Math.Min(nudVolume.Maximum, moOriginal.Volume)
                ' Array.IndexOf gives -1 for a type the combo does not list; Math.Max turns that
                ' into index 0, so such a leg loads as Limit.
                cboPriceType.SelectedIndex = Math.Max(0, Array.IndexOf(marrPriceTypes, moOriginal.PriceType))
                cboTimeType.SelectedIndex = Math.Max(0, Array.IndexOf(marrTimeTypes, moOriginal.TimeType))
                ' Clamped at both ends, for example an offset of 90000 seconds loads as 86400.
                nudTimeOffset.Value = Math.Max(nudTimeOffset.Minimum, Math.Min(nudTimeOffset.Maximum, moOriginal.TimeSecondsOffset))
                ' Same clamp: a level of 1500 loads as 1000 and -1200 as -1000.
                nudStopLimitLevel.Value = Math.Max(nudStopLimitLevel.Minimum, Math.Min(nudStopLimitLevel.Maximum, moOriginal.StopLimitLevel))
                chkTrailing.Checked = moOriginal.IsTrailing
                nudMaxShow.Value = Math.Min(nudMaxShow.Maximum, moOriginal.MaxShow)
            Else
                ' Only volume and the two combos are set here; time offset, stop limit level,
                ' trailing and max show keep what the fields already hold.
                nudVolume.Value = 1
                cboPriceType.SelectedIndex = 0
                cboTimeType.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>A new leg of the same side and level with the fields' settings.</summary>
        Public Function GetValue() As Object Implements IPopupEditorForm.GetValue
            If moOriginal Is Nothing OrElse meResult <> PopupResult.Accepted Then Return moOriginal
            ' An index of -1, with nothing selected, falls back to the first entry of the array.
            Dim lePriceType As PriceType = marrPriceTypes(Math.Max(0, cboPriceType.SelectedIndex))
            Dim leTimeType As TimeType = marrTimeTypes(Math.Max(0, cboTimeType.SelectedIndex))
            Return New OrderTemplateLeg(CInt(nudVolume.Value), moOriginal.BuySell, moOriginal.PriceLevel, CInt(nudTimeOffset.Value), lePriceType,
                                        leTimeType, CInt(nudStopLimitLevel.Value), chkTrailing.Checked, CInt(nudMaxShow.Value))
        End Function

        Public ReadOnly Property PopupResult As PopupResult Implements IPopupEditorForm.PopupResult
            Get
                Return meResult
            End Get
        End Property

        ''' <summary>The combo drop-downs open outside the form: a click there still belongs to the popup.</summary>
        Public Function ContainsExPoint(ByVal pt As Point) As Boolean Implements IPopupEditorForm.ContainsExPoint
            ' The point is not checked: while either list is open, any click counts as inside the
            ' popup.
            Return (cboPriceType.DroppedDown OrElse cboTimeType.DroppedDown)
        End Function

        ''' <summary>Refuses a leg the market cannot take (market or max show orders it does not support).</summary>
        Private Sub btnOK_Click(sender As Object, e As System.EventArgs) Handles btnOK.Click
            ' Set first because GetValue builds the new leg only when the result is Accepted.
            meResult = PopupResult.Accepted
            Dim loLeg As OrderTemplateLeg = TryCast(GetValue(), OrderTemplateLeg)
            Dim lsMessage As String = ""
            ' A zero-volume leg skips the market check since it only clears the level, and without
            ' a Market there is nothing to check against.
            If loLeg IsNot Nothing AndAlso loLeg.Volume > 0 AndAlso Market IsNot Nothing AndAlso Not loLeg.IsValidForMarket(Market, lsMessage) Then
                ' Back to Cancel so GetValue keeps returning the original; the popup stays open so
                ' the fields can be changed.
                meResult = PopupResult.Cancel
                Dialogs.Confirm(Me, lsMessage, ResourceManager.GetResourceString(Me.GetType(), "Order Template"), False, True, True)
                Exit Sub
            End If
            ' Raised before Close while the result is still Accepted, so a listener calling
            ' GetValue gets the new leg.
            RaiseEvent ValueUpdated(Me, System.EventArgs.Empty)
            Close()
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As System.EventArgs) Handles btnCancel.Click
            meResult = PopupResult.Cancel
            Close()
        End Sub

    End Class

End Namespace
