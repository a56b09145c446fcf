' Hosts the account activity grid and hands saved settings to it. OnLoad applies the settings
' first. If the startup parameters name an account, it then pins the grid to that account and
' hides account selection. Windows opened this way skip saving their settings.
Imports System.Xml

Friend Class frmAccountActivity

    Private mblnOpenedViaAccountBoard As Boolean

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub
    Public Sub New(poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.AccountActivity, IcoResource.icoAccountActivity)

        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        SuspendLayout()
        ' The grid stays hidden while settings and startup values are applied. It is shown again
        ' after the Try block, even if loading fails.
        moAccountActivityGrid.Visible = False

        Try
            LoadSettings(Me.StartupParams.Settings)

            ' This flag is later checked by SaveSettings, which skips saving for windows opened
            ' with a given account.
            If Not StartupParams.Account Is Nothing Then
                mblnOpenedViaAccountBoard = True
                moAccountActivityGrid.ShowSelectedAccount = False
                moAccountActivityGrid.Account = StartupParams.Account
            End If
            ' The grid's view is only changed when something other than All was requested.
            ' Otherwise, the view from the loaded settings stays.
            If Not StartupParams.ActivityView = AccountActivity.AccountActivityGrid.ActivityViewType.All Then
                moAccountActivityGrid.ActivityView = StartupParams.ActivityView
            End If
        Catch ex As Exception
            Trace.WriteLine("frmAccountActivity::Display Error: " & ex.ToString, TraceLevel.Error.ToString)
        End Try
        moAccountActivityGrid.Visible = True

        ResumeLayout(False)

        If Not GlobalCore Is Nothing Then
            GlobalCore.Forms.FormLoaded(Me)
        End If
    End Sub
    Private Sub frmAccountActivity_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        Try
            ' Keeps the grid filling the whole client area. Errors during resize are ignored.
            Me.moAccountActivityGrid.SetBounds(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
        Catch
            'IGNORE
        End Try
    End Sub
    Private Sub moAccountActivityGrid_ViewDescription(pstrDescription As String) Handles moAccountActivityGrid.ViewDescription

        Me.Text = pstrDescription
    End Sub
    Public Overrides Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False)
        ' In account-pinned mode, nothing is written to the node.
        If Not mblnOpenedViaAccountBoard Then
            MyBase.SaveSettings(poNode, pblnMinimum)

            If Not poNode Is Nothing Then
                moAccountActivityGrid.SaveSettings(poNode, False)
            End If
        Else
            poNode = Nothing
        End If
    End Sub
    Public Overrides Sub LoadSettings(Optional poNode As XmlNode = Nothing)
        MyBase.LoadSettings(poNode)

        ' Display settings are applied before the grid reads its own settings from the same node.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
        moAccountActivityGrid.LoadSettings(poNode)
    End Sub

End Class
