' Combines an account combo box and a narrow search button into one control whose height always
' follows the combo's height. The Layout handler places the combo at the left and the button in
' the last 18 pixels. Size changes on either the control or the combo rerun UpdateSize. Selection
' changes on the combo are raised again with this control as the sender.
Imports System.Windows.Forms

Public Class AccountComboSearch

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        UpdateSize()
        cboAccount.ApplyThemeToCombo()
    End Sub

    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Public ReadOnly Property Combo As BetterCombo2
        Get
            Return cboAccount
        End Get
    End Property

    Public ReadOnly Property Search As ListSearch
        Get
            Return btnSearch
        End Get
    End Property

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        UpdateSize()
    End Sub


    Private Sub cboAccount_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboAccount.SelectedIndexChanged
        ' Listeners receive this control as sender instead of the inner combo, and the original
        ' event args pass through unchanged.
        RaiseEvent SelectedIndexChanged(Me, e)
    End Sub

    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
            cboAccount.Font = value
            btnSearch.Font = value
        End Set
    End Property

    Private Sub cboAccount_SizeChanged(sender As Object, e As System.EventArgs) Handles cboAccount.SizeChanged
        UpdateSize()
    End Sub

    Private Sub UpdateSize()
        Dim sz As Size = Me.Size

        ' Heights are assigned only when they differ. Setting Me.Height re-enters through
        ' OnSizeChanged, and the second pass finds them equal and stops.
        If Not Me.Height.Equals(cboAccount.Height) Then
            Me.Height = cboAccount.Height
        End If

        If Not btnSearch.Height.Equals(cboAccount.Height) Then
            btnSearch.Height = cboAccount.Height
        End If
    End Sub

    ''' <summary>
    ''' Example: at width 200 the combo spans x 0 to 181 (width 182) and the button starts at x 182
    ''' with width 18; both heights then match the combo.
    ''' </summary>
    Private Sub AccountComboSearch_Layout(sender As System.Object, e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout
        btnSearch.Width = 18
        cboAccount.Width = Me.Width - 18
        cboAccount.Location = New Point(0, 0)
        btnSearch.Location = New Point(cboAccount.Width, 0)
        btnSearch.Height = cboAccount.Height
        Me.Height = cboAccount.Height
    End Sub
End Class
