Imports System.ComponentModel

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace AccountBoard
Public Class frmAccountBoard2
    Inherits frmCore

#Region "Form Load"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        ' Only this constructor sets the window type and icon, the localized title and the 725x300
        ' default size.
        MyBase.New(poParams, T4ClientWindow.AccountBoard, IcoResource.ICO_16x16)

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        InitializeScreenText()
        DefaultSize = New Size(725, 300)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.SuspendLayout()

        'Busy.Show is SLOOOOOOOOW!!! Instead lets set invisible here and when all done set visibile.
        Me.AccountBoardGrid.Visible = False

        Try
            LoadSettings(StartupParams.Settings)

            If StartupParams.AccountView <> AccountBoard.Definitions.AccountViewType.Undefined Then
                'account view filtering must be done BEFORE the firm names are set as the firm name selection relies on the
                'account view.
                AccountBoardGrid.AccountView = StartupParams.AccountView
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("frmAccountBoard.OnLoad(), Error: {0}", ex)
        End Try

        ' The grid is shown again even when loading settings fails, because the catch above only
        ' traces.
        Me.AccountBoardGrid.Visible = True

        Me.ResumeLayout(False)
        ' GlobalCore may be Nothing here, so the form is registered only when it exists.
        If GlobalCore IsNot Nothing Then
            GlobalCore.Forms.FormLoaded(Me)
        End If
    End Sub
#End Region

#Region "EventHandlers"

    Private Sub AccountBoardGrid_ViewDescription(pstrDescription As String) Handles AccountBoardGrid.ViewDescription
        Me.Text = pstrDescription
    End Sub

#End Region

#Region "Settings"
    ''' <param name="pblnMinimum">Whether to include everything(daily changes) or just the minimum settings. Use false when closing, application etc.</param>
    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)

        If poNode IsNot Nothing Then
            'since we are creating a single theme grid, simply asing the appropriate grid values before saving. 
            Me.AccountBoardGrid.SaveSettings(poNode, False)
        End If
    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)

        ' Display settings are applied before the grid loads its own layout from the same node.
        OnCoreSettingsChanged(DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Display)

        'since we are creating a single theme grid, simply assign the appropriate grid to our grid objects. 
        Me.AccountBoardGrid.LoadSettings(poNode)
    End Sub
#End Region

#Region "Initialize Screen Texts"
    Protected Sub InitializeScreenText()
        Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Accounts")
    End Sub
#End Region

#Region "Keystroke handling"
    Private Sub frmAccountBoard_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape clears the selection regardless of modifier keys.
        If e.KeyCode = Keys.Escape Then
            Me.AccountBoardGrid.ClearSelection()
        ElseIf (e.KeyCode And Keys.KeyCode) = Keys.F AndAlso e.Modifiers = Keys.Control Then
            Me.AccountBoardGrid.ClearSearch()
        End If
    End Sub
#End Region

End Class
End Namespace
