' A user control that pairs an account combo box with a search button and exposes the chosen
' account to its host. An inner controller loads the accounts, resolves selections and raises the
' account-changed event, which this control re-raises as its own. The control's height follows the
' combo's height, and theme colours are applied when it initialises and whenever the theme
' changes.
Imports DALLEDEX.APIPlus

Public Class AltAccount

    Public Event AccountChanged(account As Account)

    ''' <summary>
    ''' Declared WithEvents so that its AccountChanged event reaches the handler further down.
    ''' </summary>
    Private WithEvents moAccountComboController As AccountComboController
    Public Property TradingEnabled As Boolean = False

#Region " dispose "
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'initialize screen text strings
        InitializeScreenText()

        ' The controller needs the combo and search controls, so it must be created after
        ' InitializeComponent has built them.
        moAccountComboController = New AccountComboController(cboAccount, acctSearch)

        ' The search button shows only its icon, with no caption.
        acctSearch.Text = ""
        acctSearch.ImageResource = PngResource.search_16_16
        acctSearch.DynamicImageMode = DynamicImageMode.MouseoverAndCheckected

        ' Having explicit font size and style is important. 
        ' Because base default font in base System control only have font family. 
        lblAltAccount.Font = New Drawing.Font(Me.Font.FontFamily, Me.Font.Size)
    End Sub

#End Region

    Protected Sub InitializeScreenText()
        lblAltAccount.Text = ResourceManager.GetResourceString(Me.GetType(), "Account") & ":"
    End Sub

    Public Sub Init()
        Try
            ' Loading is skipped while the control is being disposed or before GlobalCore exists,
            ' so calling Init too early does nothing.
            If Not Me.Disposing AndAlso Not GlobalCore Is Nothing Then
                moAccountComboController.Init()
                cboAccount.ApplyThemeToCombo()
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            End If
        Catch ex As Exception
            ' Failures are logged rather than rethrown, so the host form keeps loading.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Public Sub Init(ByVal defaultitem As AccountItem)
        Try
            If Not Me.Disposing AndAlso Not GlobalCore Is Nothing Then

                ' The controller is given a default item, so this overload can preset the
                ' selection.
                moAccountComboController.Init(defaultitem)

                cboAccount.ApplyThemeToCombo()
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when there is no controller. Otherwise it returns the controller's result and
    ''' its ByRef account.
    ''' </summary>
    Public Function TryGetAccount(ByRef account As Account) As Boolean
        If Not moAccountComboController Is Nothing Then
            Return moAccountComboController.TryGetAccount(account)
        End If
        Return False
    End Function

    Public Sub SelectAccount(ByVal psAccountID As String)
        If Not moAccountComboController Is Nothing Then
            moAccountComboController.SelectAccount(psAccountID)
        End If
    End Sub

    Public Sub SelectAccount(ByVal poAccount As Account)
        If Not moAccountComboController Is Nothing Then
            moAccountComboController.SelectAccount(poAccount)
        End If
    End Sub

    Private Sub cboAccount_SizeChanged(sender As Object, e As EventArgs) Handles cboAccount.SizeChanged
        UpdateDisplay()
    End Sub

    ''' <summary>
    ''' If the combo's height changes from 21 to 24, this control also becomes 24 high, so no border
    ''' gap is left.
    ''' </summary>
    Private Sub UpdateDisplay()

        If Me.Height <> cboAccount.Height Then _
           Me.Height = cboAccount.Height

    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As System.Drawing.Size) As System.Drawing.Size
        ' The width is kept as it is, and the height is never less than the combo's height.
        Return New Size(Me.Width, Math.Max(Me.Height, cboAccount.Height))
    End Function

    Private Sub moAccountComboController_AccountChanged(account As Account) Handles moAccountComboController.AccountChanged
        RaiseEvent AccountChanged(account)
    End Sub

    Protected Overrides Sub OnThemeChanged(sendsender As Object, e As System.EventArgs)
        MyBase.OnThemeChanged(sendsender, e)
        If Not Disposing Then
            Try
                cboAccount.ApplyThemeToCombo()
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                ' Passing True also repaints the child controls in the new colours.
                Invalidate(True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Sub

End Class
