' Hosts the AC control in a frmCore window. On load it applies saved settings, then initializes AC
' from the startup contract and account. With no account it re-initializes AC on each
' GlobalCore.AccountChanged, moving to the UI thread first, and unhooks on close. Settings save
' and load go to the base, then AC.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml

Imports T4.Core
Imports T4.T4MiniMarket

Namespace AccountContract
    Friend Class frmAccountContract

        Inherits frmCore

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal poParams As WindowStartupParams)

            MyBase.New(poParams, T4ClientWindow.AccountContract, IcoResource.AccountContract)

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            InitializeScreenText()

            CombineText = True
            AC.Dock = DockStyle.Fill
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)

            ' AC stays hidden with layout suspended while it is set up, so it does not repaint
            ' part-way.
            SuspendLayout()

            AC.Visible = False

            Try
                ' Runs before AC.Init, so AC has its settings before it is initialized.
                LoadSettings(StartupParams.Settings)

                ' With no contract, AC is never initialized and no handler is attached.
                If (StartupParams.Contract IsNot Nothing) Then
                    If (StartupParams.Account IsNot Nothing) Then
                        AC.Init(StartupParams.Contract, StartupParams.Account)
                    Else
                        AC.Init(StartupParams.Contract, Nothing)
                        ' Only the account-less case follows global account changes.
                        AddHandler GlobalCore.AccountChanged, AddressOf GlobalCore_AccountChanged
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine("frmAccountContract::Display Error: " & ex.ToString, "Error")
            End Try

            ' Outside the Try, so AC reappears even if loading failed.
            AC.Visible = True

            ResumeLayout(False)

            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        Private Sub GlobalCore_AccountChanged()
            Try
                If Me.InvokeRequired Then
                    ' AccountChanged may arrive off the UI thread, so the handler re-enters itself
                    ' on the UI thread.
                    GUIInvoke(Me, New MethodInvoker(AddressOf GlobalCore_AccountChanged), Nothing, True)
                Else
                    AC.Init(StartupParams.Contract, Nothing)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub frmAccountContract_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
            Me.Refresh()
        End Sub

        Private Sub frmAccountContract_FormClosed(ByVal sender As System.Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
            ' Removing a handler that was never added has no effect.
            If GlobalCore IsNot Nothing Then RemoveHandler GlobalCore.AccountChanged, AddressOf GlobalCore_AccountChanged
        End Sub

        Private Sub AC_ViewDescription(ByVal psText As String) Handles AC.ViewDescription
            Me.Text = psText
        End Sub

        Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)

            If poNode IsNot Nothing Then
                ' pblnMinimum is not forwarded; AC always receives False.
                AC.SaveSettings(poNode, False)
            End If
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
            MyBase.LoadSettings(poNode)

            Try
                ' poNode may be Nothing; failures are traced, leaving the base settings applied.
                AC.LoadSettings(poNode)
            Catch ex As Exception
                Trace.WriteLine(String.Format("frmAccountContract::LoadSettings Error: {0}", ex.ToString), "Error")
            End Try
        End Sub

        Protected Sub InitializeScreenText()
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Account Contract")
        End Sub

    End Class

End Namespace
