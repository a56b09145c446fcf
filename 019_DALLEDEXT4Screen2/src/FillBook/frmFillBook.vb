' Hosts the fill book grid in a client window and stores its settings together with a remembered
' confirm position. On load, the grid is hidden while settings are applied. If the startup
' parameters name an account that GlobalCore knows, the grid is pinned to it and its
' selected-account option is hidden. Afterwards the form reports itself to GlobalCore as loaded.
' Windows pinned to an account save nothing, and moving the window resets ConfirmX and ConfirmY to
' 0.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings
Imports System.Xml

Namespace FillBook

    Class frmFillBook

        Public Sub New()

            ' This call is required by the form designer.
            InitializeComponent()

        End Sub

        Public Sub New(poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.FillBook, IcoResource.Files_16xLG)

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Lets the form see key events before the focused control receives them.
            Me.KeyPreview = True

        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)

            Me.SuspendLayout()

            ' The grid stays hidden while settings and the account are applied, and it is shown
            ' again even if loading fails, because the Catch only traces.
            Me.obFillBookGrid.Visible = False

            Try
                LoadSettings(Me.StartupParams.Settings)

                ' An ID that is not found in GlobalCore.Accounts leaves the grid unpinned, with
                ' its loaded settings.
                If Me.StartupParams.AccountID <> "" Then
                    Dim oAccount As Account = GlobalCore.Accounts(Me.StartupParams.AccountID)
                    If oAccount IsNot Nothing Then
                        Me.obFillBookGrid.AccountSpecific = oAccount
                        Me.obFillBookGrid.ShowSelectedAccount = False
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine("frmFillBook::Display Error: " & ex.ToString, "Error")
            End Try

            Me.obFillBookGrid.Visible = True

            Me.ResumeLayout(False)

            If GlobalCore Is Nothing = False Then
                GlobalCore.Forms.FormLoaded(Me)
            End If

        End Sub

        Private miConfirmX As Integer = 0
        Public Property ConfirmX() As Integer
            Get
                Return miConfirmX
            End Get
            Set(ByVal Value As Integer)
                miConfirmX = Value
            End Set
        End Property
        Private miConfirmY As Integer = 0
        Public Property ConfirmY() As Integer
            Get
                Return miConfirmY
            End Get
            Set(ByVal Value As Integer)
                miConfirmY = Value
            End Set
        End Property

        Private Sub obFillBookGrid_ViewDescription(pstrDescription As String) Handles obFillBookGrid.ViewDescription
            Me.Text = pstrDescription
        End Sub

        Public Overrides Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False)
            ' Only windows that are not tied to an account write their base, grid and
            ' confirm-position settings.
            If Me.obFillBookGrid.AccountSpecific Is Nothing Then
                MyBase.SaveSettings(poNode, pblnMinimum)
                If poNode Is Nothing = False Then
                    Me.obFillBookGrid.SaveSettings(poNode, False)
                    If pblnMinimum = False Then
                        ' Zero means no stored position, so the attribute is left out and reads
                        ' back as 0 through the default in LoadSettings.
                        If miConfirmX <> 0 Then SaveAttribute(poNode, "ConfirmX", CStr(miConfirmX))
                        If miConfirmY <> 0 Then SaveAttribute(poNode, "ConfirmY", CStr(miConfirmY))
                    End If
                End If
            Else
                poNode = Nothing
            End If
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            OnCoreSettingsChanged(DefaultSettings.SettingType.All)
            Me.obFillBookGrid.LoadSettings(poNode)
            ' A missing attribute falls back to "0", and a non-numeric value makes CInt throw.
            miConfirmX = CInt(GetAttribute(poNode, "ConfirmX", CStr(0)))
            miConfirmY = CInt(GetAttribute(poNode, "ConfirmY", CStr(0)))
        End Sub

        ''' <summary>
        ''' Any move of the window discards the stored confirm position, so it is not saved unless
        ''' it is set again.
        ''' </summary>
        Private Sub frmFillBook_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
            miConfirmX = 0
            miConfirmY = 0
        End Sub

    End Class

End Namespace
