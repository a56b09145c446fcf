' A form hosting the OMG option grid. On load it sets the title, applies saved settings and then
' initialises the grid with the startup contract. Settings persist as XML attributes, including
' ConfirmX and ConfirmY, which are cleared whenever the form moves. When the keyboard ticket
' setting is on, keys go to the grid's ticket first, and Up and Down are routed through
' ProcessCmdKey so the ticket sees them. When that setting is off, Escape clears the grid
' selection instead.
Imports System.ComponentModel
Imports System.Xml

Imports DALLEDEX.T4Screen2.OptionBoard.Config

Namespace OptionBoard
    Partial Friend Class frmOptionBoard
        Inherits frmCore

        ''' <summary>
        ''' Zero means no stored position: SaveSettings writes nothing for zero, and LoadSettings
        ''' falls back to 0 when the attribute is absent.
        ''' </summary>
        Private miConfirmX As Integer = 0
        Private miConfirmY As Integer = 0

        Public Sub New()
            MyBase.New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call
        End Sub

        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.OptionBoard, IcoResource.OptionStrategy)
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            ' KeyPreview lets the form's key handlers run before the focused child control, which
            ' the ticket routing below relies on.
            KeyPreview = True
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            ' The grid stays hidden and layout suspended while settings and the contract load. Any
            ' error is only traced, after which the grid is still shown and layout resumed.
            SuspendLayout()
            OMG.Visible = False
            Try
                Me.Text = ResourceManager.GetResourceString(Me.GetType, "Option Strategy Board")
                ' Settings are applied before OMG.Init receives the startup contract.
                LoadSettings(StartupParams.Settings)
                OMG.Init(StartupParams.Contract)
            Catch ex As Exception
                Trace.WriteLine("frmOptionBoard::Display Error: " & ex.ToString, "Error")
            End Try

            OMG.Visible = True
            ResumeLayout(False)
            ' FormLoaded is only reported when GlobalCore exists.
            If Not GlobalCore Is Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        Public Property ConfirmX() As Integer
            Get
                Return miConfirmX
            End Get
            Set(ByVal Value As Integer)
                miConfirmX = Value
            End Set
        End Property

        Public Property ConfirmY() As Integer
            Get
                Return miConfirmY
            End Get
            Set(ByVal Value As Integer)
                miConfirmY = Value
            End Set
        End Property

        Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            ' Base settings are written first. A null node skips the grid and the confirm
            ' coordinates, and a minimum save writes only the grid's settings here.
            MyBase.SaveSettings(poNode, pblnMinimum)
            Try
                If Not poNode Is Nothing Then
                    OMG.SaveSettings(poNode, pblnMinimum)
                    If Not pblnMinimum Then
                        If miConfirmX <> 0 Then SaveAttribute(poNode, "ConfirmX", CStr(miConfirmX))
                        If miConfirmY <> 0 Then SaveAttribute(poNode, "ConfirmY", CStr(miConfirmY))
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("frmOptionBoard::SaveSettings Error: {0}", ex.ToString), "Error")
            End Try
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            Try
                ' Core settings of every type are applied before the grid loads its own. A
                ' non-numeric ConfirmX throws inside the Try, leaving miConfirmY at its previous
                ' value.
                OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)
                OMG.LoadSettings(poNode)
                miConfirmX = CInt(GetAttribute(poNode, "ConfirmX", CStr(0)))
                miConfirmY = CInt(GetAttribute(poNode, "ConfirmY", CStr(0)))
            Catch ex As Exception
                Trace.WriteLine(String.Format("frmOptionBoard::LoadSettings Error: {0}", ex.ToString), "Error")
            End Try
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                ' When the ticket consumes the key, the base handler is skipped and form-level
                ' KeyPress handlers never see it.
                If OMG.TicketOnKeyPress(e) Then 'If not consumed by ticket, pass up
                    MyBase.OnKeyPress(e)
                End If
            Else
                MyBase.OnKeyPress(e)
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up Then 'Let be handled by ProcessCmdKey
                    MyBase.OnKeyDown(e)
                Else
                    If OMG.TicketOnKeyDown(e) Then 'If not consumed by ticket, pass up
                        MyBase.OnKeyDown(e)
                    End If
                End If
            Else : MyBase.OnKeyDown(e)
            End If
        End Sub

        ''' <summary>
        ''' Only plain Up and Down are intercepted; modified arrows such as Shift+Up reach Case
        ''' Else. A synthesised KeyEventArgs goes to the ticket and its Handled flag is returned. On
        ''' False the base ProcessCmdKey is bypassed, so the key continues to OnKeyDown, which
        ''' passes arrows straight to the base.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                Select Case keyData
                    Case Keys.Up
                        Dim oArgs As New KeyEventArgs(Keys.Up)
                        OMG.TicketOnKeyDown(oArgs)
                        Return oArgs.Handled
                    Case Keys.Down
                        Dim oArgs As New KeyEventArgs(Keys.Down)
                        OMG.TicketOnKeyDown(oArgs)
                        Return oArgs.Handled
                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
            Else
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
        End Function

        Private Sub frmOptionBoard_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
            ' Activating the form hands focus to the grid.
            OMG.SetFocus()
        End Sub

        Private Sub frmOptionBoard_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
            ' Any move drops the stored confirm position. For example, moving the form and then
            ' saving writes no ConfirmX or ConfirmY attributes.
            miConfirmX = 0
            miConfirmY = 0
        End Sub

        Private Sub frmOptionBoard_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
            ' With the keyboard ticket on, Escape instead goes through OnKeyDown to the ticket.
            If Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                If e.KeyCode = Keys.Escape Then
                    OMG.ClearSelection()
                End If
            End If
        End Sub

        Private Sub MG_Loaded(ByVal pbSuccess As Boolean) Handles OMG.Loaded
            ' The title reports the load outcome, prefixed with the grid's description.
            If pbSuccess Then
                Text = OMG.Description & " - " & ResourceManager.GetResourceString(Me.GetType, "Option Strategy Board")
            Else
                Text = OMG.Description & " - " & ResourceManager.GetResourceString(Me.GetType, "Is Unavailable")
            End If
        End Sub

    End Class

End Namespace
