' Shows a modal picker that lists the open windows of supported kinds and collects a description
' for the one the user chooses. The windows are grouped under one tree node per client window
' kind. Display fills the tree, blocks until the dialog closes and returns whether OK picked a
' window. Callers should then read Form and CustomText, which return values only after such a
' pick. Selecting a window puts its title in the description box, and DefaultCustomText handlers
' may replace that text first.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.modGlobal

Public Class frmFormPicker

#Region "Private Members"
    ''' <summary>
    ''' Set True only when OK closes the dialog with a window node selected. Form and CustomText
    ''' read it, so Cancel and the title-bar close both leave them empty.
    ''' </summary>
    Private mblnFormSelected As Boolean
    ''' <summary>
    ''' The window picked when OK closed the dialog: the tree gives up its selection as the dialog closes.
    ''' </summary>
    Private mfrmSelected As frmCore
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitializeScreenText()
        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' If setup throws, the error is traced and the function ends without a Return, so it yields
    ''' False.
    ''' </summary>
    Public Function Display() As Boolean

        'add exception handling
        Try
            ' allow form to set icon top-left and in taskbar
            If GlobalCore.Host.Settings.Icon IsNot Nothing Then
                Me.Icon = GlobalCore.Host.Settings.Icon
            Else
                Me.Icon = DALLEDEX.APIPlus.Resources.GetAppIcon()
            End If

            'initialize members
            mblnFormSelected = False
            'populate controls
            DisplayForms()

            'make sure the form is on top
            Me.TopMost = True

            'show the form modal
            Me.ShowDialog()

            ' ShowDialog returns after Close from OK or Cancel, or after the user closes the
            ' window, which leaves the flag False.
            Return mblnFormSelected

        Catch oEx As Exception

            Trace.WriteLine("frmDefaultForms::Display Error: " & oEx.ToString(), "Error")

        End Try

    End Function

    ''' <summary>
    ''' Both arguments are ByRef, so a handler can replace the text that AfterSelect then trims into
    ''' the description box.
    ''' </summary>
    Public Event DefaultCustomText(ByRef poForm As frmCore, ByRef pstrCustomText As String)

#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Each top-level node gets no Tag, while each window node gets its frmCore as Tag.
    ''' BeforeSelect and the OK checks rely on that difference. For example, two charts and one
    ''' quote board give two group nodes, and the chart group holds two children.
    ''' </summary>
    Private Sub DisplayForms()

        'add exception handling
        Me.tvForms.BeginUpdate()
        Try

            'clear out old items
            tvForms.Nodes.Clear()

            tvForms.Sorted = True

            ' Stays at its default False when no supported window exists, which triggers the
            ' message below.
            Dim blnAdd As Boolean
            'add module nodes
            Dim oModules As New Hashtable
            For Each oForm As frmCore In GlobalCore.Forms
                If IsFormSupported(oForm) = True Then
                    blnAdd = True
                    ' The group label is the enum's description, while the Hashtable key is the
                    ' enum's raw string.
                    Dim strModule As String = modGlobal.GetEnumDescription(oForm.ClientWindow.ToString)
                    ' Hashtable.Item returns Nothing for a missing key, so the first window of
                    ' each kind creates its group node.
                    Dim oNode As TreeNode = CType(oModules.Item(oForm.ClientWindow.ToString), TreeNode)
                    If oNode Is Nothing Then
                        oNode = tvForms.Nodes.Add(strModule)
                        oModules.Add(oForm.ClientWindow.ToString, oNode)
                    End If

                    Dim Item As TreeNode = oNode.Nodes.Add(oForm.Text)
                    Item.Tag = oForm
                End If
            Next

            If blnAdd = False Then
                ' The label is brought in front of the empty tree so the user sees why nothing can
                ' be picked.
                Me.lblMessage.Text = ResourceManager.GetResourceString(Me.GetType, "You must have at least one window displayed.")
                Me.lblMessage.BringToFront()
                Me.lblMessage.Visible = True
            End If


        Catch oEx As Exception
            modTrace.TraceException(TraceLevel.Error, oEx, "", "")

        Finally
            ' EndUpdate runs in Finally so the tree starts redrawing again even if filling it
            ' failed.
            Me.tvForms.EndUpdate()

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rule as AfterSelect. Text made only of spaces counts as empty.
    ''' </summary>
    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        'if there is text...enable OK
        If Trim(txtName.Text).Length > 0 AndAlso Me.tvForms.SelectedNode IsNot Nothing AndAlso _
                Me.tvForms.SelectedNode.Tag IsNot Nothing Then
            Me.bbOk.Enabled = True
        Else
            Me.bbOk.Enabled = False
        End If
    End Sub

    Private Sub bbOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbOk.Click
        Try
            ' Repeats the enablement check, so OK without a window node leaves the dialog open.
            If Me.tvForms.SelectedNode IsNot Nothing AndAlso Me.tvForms.SelectedNode.Tag IsNot Nothing Then
                mblnFormSelected = True
                mfrmSelected = CType(Me.tvForms.SelectedNode.Tag, frmCore)
                Me.Close()
            End If
        Catch oEx As Exception
            modTrace.TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub

    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        mblnFormSelected = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Acts as a type whitelist: only windows of these types appear in the picker.
    ''' </summary>
    Friend Function IsFormSupported(ByVal poForm As System.Windows.Forms.Form) As Boolean

        If (TypeOf poForm Is ContractWindow.frmContract OrElse TypeOf poForm Is frmChart OrElse TypeOf poForm Is frmMarketProfile _
            OrElse TypeOf poForm Is QuoteBoard.frmQuoteBoard OrElse TypeOf poForm Is frmSpreadMatrix _
            OrElse TypeOf poForm Is OptionSheet.frmOptionSheet OrElse TypeOf poForm Is MarketHistory.frmMarketHistory _
            OrElse TypeOf poForm Is AccountBoard.frmAccountBoard2 OrElse TypeOf poForm Is FirmBoard.frmFirmBoard2 _
            OrElse TypeOf poForm Is frmAccountActivity _
            OrElse TypeOf poForm Is OrderBook.frmOrderBook OrElse TypeOf poForm Is ForwardCurves.frmForwardCurves) _
            OrElse TypeOf poForm Is OptionStrategySolver2.frmOptionStrategySolver2 Then
            Return True

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sets OK from the description text as it was before the prefill. Assigning txtName.Text below
    ''' raises TextChanged when the text differs, and that handler re-checks OK against the new
    ''' text.
    ''' </summary>
    Private Sub tvForms_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvForms.AfterSelect
        Try

            'enable the ok button
            If e.Node.Tag IsNot Nothing AndAlso Not Trim(txtName.Text) = "" Then
                Me.bbOk.Enabled = True
            Else
                Me.bbOk.Enabled = False
            End If

            'fill in custom text
            Dim pstrCustomText As String
            If e.Node.Tag IsNot Nothing Then
                Dim odForm As frmCore = CType(e.Node.Tag, frmCore)
                pstrCustomText = odForm.Text
                RaiseEvent DefaultCustomText(odForm, pstrCustomText)
            Else
                pstrCustomText = ""
            End If
            ' Trimming removes any padding the window title or a handler added.
            txtName.Text = Trim(pstrCustomText)

        Catch oEx As Exception

            modTrace.TraceException(TraceLevel.Error, oEx, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Grouping nodes have no Tag, so the selected node is always a window or Nothing.
    ''' </summary>
    Private Sub tvForms_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvForms.BeforeSelect
        'allow only windows to be selected from the track grid
        If e.Node.Tag Is Nothing Then e.Cancel = True
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the untrimmed box contents, and only after OK picked a window, so callers should
    ''' check Display's result first.
    ''' </summary>
    Public ReadOnly Property CustomText() As String
        Get
            If mblnFormSelected Then Return txtName.Text
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing unless OK picked a window, even if a node was selected before Cancel.
    ''' </summary>
    Public ReadOnly Property Form() As frmCore
        Get
            If mblnFormSelected Then Return mfrmSelected
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Called from the constructor after InitializeComponent, because the labels and buttons must
    ''' already exist.
    ''' </summary>
    Protected Sub InitializeScreenText()

        Try

            Me.lblForm.Text = ResourceManager.GetResourceString(Me.GetType, "Select existing Form", ResourceStringFormatType.InTitleCase)
            Me.lblName.Text = ResourceManager.GetResourceString(Me.GetType, "Provide a description", ResourceStringFormatType.InTitleCase)

            'button text
            Me.bbOk.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
            Me.bbCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
            Me.lblMessage.Text = ResourceManager.GetResourceString(Me.GetType, "You must have at least one window displayed.")
        Catch oEx As Exception
            modTrace.TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The base handler runs first, then the editor colours are applied to the text box and tree.
    ''' This is skipped while the form is disposing.
    ''' </summary>
    Public Overrides Sub OnThemeChanged(sender As Object, e As System.EventArgs)

        MyBase.OnThemeChanged(sender, e)

        If Not Me.Disposing Then
            Try
                Me.txtName.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
                Me.txtName.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
                Me.tvForms.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
                Me.tvForms.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

            Catch oEx As Exception
                modTrace.TraceException(TraceLevel.Error, oEx, "", "")
            End Try

        End If

    End Sub


#End Region

End Class
