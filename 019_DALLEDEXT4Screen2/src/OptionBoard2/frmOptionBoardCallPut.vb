' Hosts OMG in a form. During OnLoad it restores OMG's layout from the startup settings and, when
' a contract is given, initialises OMG with that contract and expiry month. Settings are kept as
' XML attributes, covering both the form's own ConfirmX and ConfirmY and whatever OMG saves
' itself. When the keyboard-ticket setting is on, key input is offered to OMG's ticket handlers
' before the form's normal processing, with arrow keys taking a separate path through
' ProcessCmdKey. The window title is set on load and replaced once OMG raises Loaded.
Imports System.Xml

Imports DALLEDEX.APIPlus
Imports DALLEDEX.CurrentGrid
Imports DALLEDEX.Definitions

Namespace OptionBoard2
    Partial Friend Class frmOptionBoardCallPut

        ''' <summary>
        ''' Stored confirm position, where zero means none. Zero is not saved, and any move of the
        ''' form resets both values to zero.
        ''' </summary>
        Private miConfirmX As Integer = 0
        Private miConfirmY As Integer = 0

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub
        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.AdvOptionBoard, IcoResource.OptionBoard)

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Lets the form's key overrides see keystrokes before the focused child control; only
            ' this constructor sets it.
            Me.KeyPreview = True
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)

            Me.SuspendLayout()

            ' OMG stays hidden while settings load and Init runs, then is shown again even if
            ' those steps threw.
            Me.OMG.Visible = False

            Try
                Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Option Board")

                LoadSettings(Me.StartupParams.Settings)

                ' Init is skipped when no contract was supplied, leaving OMG with only its loaded
                ' settings.
                If (Me.StartupParams.Contract Is Nothing = False) Then
                    Me.OMG.Init(Me.StartupParams.Contract, Me.StartupParams.ExpiryMonth)
                End If
            Catch ex As Exception
                Trace.WriteLine("frmOptionBoard::Display Error: " & ex.ToString, "Error")
            End Try

            Me.OMG.Visible = True

            Me.ResumeLayout(False)

            If (GlobalCore Is Nothing = False) Then GlobalCore.Forms.FormLoaded(Me)
        End Sub
        Public Property ConfirmX() As Integer
            Get
                Return Me.miConfirmX
            End Get
            Set(ByVal value As Integer)
                Me.miConfirmX = value
            End Set
        End Property
        Public Property ConfirmY() As Integer
            Get
                Return Me.miConfirmY
            End Get
            Set(ByVal value As Integer)
                Me.miConfirmY = value
            End Set
        End Property
        Public Overrides Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)
            Try
                If (poNode Is Nothing = False) Then
                    Me.OMG.SaveSettings(poNode, pblnMinimum)

                    ' A minimum save leaves out the confirm position. Zero values are not written
                    ' either, because LoadSettings reads a missing attribute as 0.
                    If pblnMinimum = False Then
                        If Me.miConfirmX <> 0 Then
                            SaveAttribute(poNode, "ConfirmX", CStr(Me.miConfirmX))
                        End If
                        If Me.miConfirmY <> 0 Then
                            SaveAttribute(poNode, "ConfirmY", CStr(Me.miConfirmY))
                        End If
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("frmOptionBoard::SaveSettings Error: {0}", ex.ToString), "Error")
            End Try
        End Sub
        Public Overrides Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            Try
                Me.OMG.LoadSettings(poNode)

                ' CInt throws on a non-numeric attribute, and the catch traces it. By then OMG's
                ' settings are already loaded, and the values from the failing line onward keep
                ' their previous contents.
                Me.miConfirmX = CInt(GetAttribute(poNode, "ConfirmX", CStr(0)))
                Me.miConfirmY = CInt(GetAttribute(poNode, "ConfirmY", CStr(0)))

            Catch ex As Exception
                Trace.WriteLine(String.Format("frmOptionBoard::LoadSettings Error: {0}", ex.ToString), "Error")
            End Try
        End Sub
        Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
            If (GlobalCore.Settings.OrderTicketSettings.KeyboardTicket = True) Then
                ' The base handler runs only when TicketOnKeyPress returns True; a False result
                ' swallows the key.
                If (Me.OMG.TicketOnKeyPress(e) = True) Then
                    MyBase.OnKeyPress(e)
                End If
            Else
                MyBase.OnKeyPress(e)
            End If
        End Sub
        Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
            If (GlobalCore.Settings.OrderTicketSettings.KeyboardTicket = True) Then
                ' Up and Down bypass the ticket here because ProcessCmdKey has already passed them
                ' to TicketOnKeyDown.
                If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up Then
                    MyBase.OnKeyDown(e)
                Else
                    If (Me.OMG.TicketOnKeyDown(e) = True) Then
                        MyBase.OnKeyDown(e)
                    End If
                End If
            Else
                MyBase.OnKeyDown(e)
            End If
        End Sub
        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            If (GlobalCore.Settings.OrderTicketSettings.KeyboardTicket = True) Then
                ' Arrow keys are caught at command-key level, before any control uses them. The
                ' ticket's Handled flag is returned, so an arrow the ticket ignores returns False
                ' and continues to the normal key events, where OnKeyDown sends it straight to the
                ' base.
                Select Case keyData
                    Case Keys.Up
                        Dim args As New KeyEventArgs(Keys.Up)
                        Me.OMG.TicketOnKeyDown(args)
                        Return args.Handled

                    Case Keys.Down
                        Dim args As New KeyEventArgs(Keys.Down)
                        Me.OMG.TicketOnKeyDown(args)
                        Return args.Handled

                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
            Else
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
        End Function
        Private Sub frmOptionBoard_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
            Me.OMG.SetFocus()
        End Sub
        Private Sub frmOptionBoard_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
            ' Moving the form discards the stored confirm position.
            Me.miConfirmX = 0
            Me.miConfirmY = 0
        End Sub
        Private Sub frmOptionBoard_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
            ' Escape clears OMG's selection only when the keyboard ticket is off; otherwise the
            ' key is left to the ticket handlers.
            If (GlobalCore.Settings.OrderTicketSettings.KeyboardTicket = False) Then
                If e.KeyCode = Keys.Escape Then
                    Me.OMG.ClearSelection()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Replaces the title set in OnLoad. It puts OMG's Description first and picks the "Option
        ''' Board" or "Is Unavailable" resource text by the success flag.
        ''' </summary>
        Private Sub MG_Loaded(pbSuccess As Boolean) Handles OMG.Loaded
            If pbSuccess Then
                Me.Text = String.Format("{0} - {1}", Me.OMG.Description, ResourceManager.GetResourceString(Me.GetType(), "Option Board"))
            Else
                Me.Text = String.Format("{0} - {1}", Me.OMG.Description, ResourceManager.GetResourceString(Me.GetType(), "Is Unavailable"))
            End If
        End Sub
    End Class
End Namespace
