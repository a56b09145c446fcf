' Hosts the account report control AR in a client window, showing either one account from the
' startup parameters or a snapshot of all accounts. OnLoad hides AR, loads settings, hands it the
' account or account list, sets the title and then shows AR again. Settings are saved only for the
' all-accounts view.
Imports System.Windows.Forms
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Windows
Imports DALLEDEX.T4Screen2.Settings

Namespace AccountReport
Partial Public Class frmAccountReport

    ''' <summary>
    ''' This constructor does not call InitializeScreenText, so the title stays as the designer set
    ''' it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)

        MyBase.New(poParams, T4ClientWindow.AccountReport, IcoResource.AccountReports)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Sets a default title, which OnLoad later replaces.
        InitializeScreenText()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Layout is suspended after the base OnLoad. It is resumed with ResumeLayout(False), so no
        ' layout pass is forced.
        MyBase.SuspendLayout()
        'this is to assure that the Grid columns are initialized correctly when called
        'from windows automation
        AR.Visible = False
        Try
            ' Settings load before AR gets its account or list.
            LoadSettings(StartupParams.Settings)
            If StartupParams.Account IsNot Nothing Then
                AR.Account = StartupParams.Account
                ' The title becomes the account number, " - ", and then the localized "Account
                ' Reports" text.
                Dim lstrlabel As String = String.Concat(StartupParams.Account.AccountNumber, " - ")
                lstrlabel += ResourceManager.GetResourceString(Me.[GetType](), "Account Reports")
                Me.Text = lstrlabel
            Else
                ' Accounts are copied into a new ArrayList under the host read lock. This means AR
                ' receives a list of its own rather than the GlobalCore.Accounts collection.
                GlobalCore.Host.EnterReadLock("frmAccountReport::Display", -1)
                Try
                    Dim lAccounts As New ArrayList
                    For Each lAccount As Account In GlobalCore.Accounts
                        lAccounts.Add(lAccount)
                    Next
                    Me.Text = ResourceManager.GetResourceString(Me.[GetType](), "All Account Reports")
                    AR.Accounts = lAccounts
                Finally
                    ' The release happens in Finally, so the lock is freed even if enumeration
                    ' throws. Its key matches the one given to EnterReadLock.
                    GlobalCore.Host.ExitLock("frmAccountReport::Display")
                End Try
            End If
        Catch ex As Exception
            ' Errors are only traced; AR is still made visible and FormLoaded still runs.
            Trace.WriteLine("frmAccountReport::Display Error: " & ex.ToString(), "Error")
        End Try
        AR.Visible = True
        MyBase.ResumeLayout(False)
        If GlobalCore IsNot Nothing Then
            GlobalCore.Forms.FormLoaded(Me)
        End If
    End Sub
    Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
        MyBase.LoadSettings(poNode)
        Call OnCoreSettingsChanged(DefaultSettings.SettingType.All)
        AR.LoadSettings(poNode)
    End Sub
    Public Overrides Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        ' Only the all-accounts view writes settings. poNode is passed ByVal, so setting it to
        ' Nothing leaves the caller's node untouched and nothing is written.
        If AR.Account Is Nothing Then
            MyBase.SaveSettings(poNode, pblnMinimum)
            ' AR always saves with False here, whatever value pblnMinimum has.
            If poNode IsNot Nothing Then AR.SaveSettings(poNode, False)
        Else
            poNode = Nothing
        End If

    End Sub

    ''' <summary>
    ''' AR's description replaces the window title.
    ''' </summary>
    Private Sub AR_ViewDescription(pstrDescription As String) Handles AR.ViewDescription
        Me.Text = pstrDescription
    End Sub

    Protected Sub InitializeScreenText()
        Me.Text = ResourceManager.GetResourceString(Me.[GetType](), "Account Reports")
    End Sub
End Class
End Namespace
