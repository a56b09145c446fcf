' Hosts an order book grid in a window: it sets the grid up at load from the startup parameters,
' saves and restores the grid's settings along with a pair of confirmation coordinates, and routes
' keys to the grid's ticket handlers. OnLoad applies the stored settings first and only then
' narrows the grid to one position or one account. The confirmation coordinates are reset whenever
' the window moves. Every key handler reads the global KeyboardTicket flag at each keystroke, so
' turning the flag on or off takes effect at once.
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.Extensions
Imports System.Xml
Imports DALLEDEX.T4Screen2.Authorisation
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.WindowStartupParams

Namespace OrderBook
Friend Class frmOrderBook
    Inherits frmCore

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' KeyPreview lets the form's key overrides see keystrokes before the focused grid does. The
    ''' parameterless constructor does not set it.
    ''' </summary>
    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.new(poParams, T4ClientWindow.OrderBook, IcoResource.OrderBookIcon)
        InitializeComponent() 'This call is required by the Windows Form Designer.
        Me.KeyPreview = True
    End Sub

    ''' <summary>
    ''' Zero means no position is stored, and zero values are never written out.
    ''' </summary>
    Private miConfirmX As Integer = 0
    Private miConfirmY As Integer = 0

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        SuspendLayout()
        ' The grid is hidden and layout is suspended while it is configured. It is shown again
        ' after the Try block even if an error occurred.
        obOrderBookGrid.Visible = False
        Try
            Me.LoadSettings(StartupParams.Settings)
            ' If AccountID is empty, or the lookup yields Nothing, the grid keeps its unfiltered
            ' view.
            If StartupParams.AccountID <> "" Then
                Dim oAct As APIPlus.Account = GlobalCore.Accounts.Item(StartupParams.AccountID)
                If Not oAct Is Nothing Then
                    Dim oPos As APIPlus.Position = Nothing
                    ' The first position whose market matches MarketID wins. For example, with
                    ' positions in markets A and B and MarketID B, the grid shows only position B;
                    ' with no match it shows the whole account.
                    For Each oTempPos As APIPlus.Position In oAct.Positions
                        If StartupParams.MarketID = oTempPos.Market.MarketID Then
                            oPos = oTempPos
                            Exit For
                        End If
                    Next
                    If Not oPos Is Nothing Then
                        'we have all we need
                        obOrderBookGrid.PositionSpecific = oPos
                    Else
                        obOrderBookGrid.AccountSpecific = oAct
                    End If
                    ' The account selector is hidden because this window is bound to one account.
                    obOrderBookGrid.ShowSelectedAccount = False
                End If
            End If
            ' All is left as the grid's own default, so only a narrower view is applied.
            If StartupParams.OrderView <> OrderBookGrid.OrderViewType.All Then obOrderBookGrid.OrderView = StartupParams.OrderView
        Catch ex As Exception
            ' After a failure, the grid is still shown and the form is still registered as loaded.
            Trace.WriteLine("frmOrderBook::Display Error: " & ex.ToString, "Error")
        End Try
        obOrderBookGrid.Visible = True
        ResumeLayout()
        GlobalCore.Forms.FormLoaded(Me)
    End Sub

    Public Property ConfirmX As Integer
        Get
            Return miConfirmX
        End Get
        Set(ByVal Value As Integer)
            miConfirmX = Value
        End Set
    End Property

    Public Property ConfirmY As Integer
        Get
            Return miConfirmY
        End Get
        Set(ByVal Value As Integer)
            miConfirmY = Value
        End Set
    End Property

    Private Sub frmOrderbook_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        obOrderBookGrid.SetFocus()
    End Sub

    Private Sub obOrderBookGrid_ViewDescription(ByVal pstrDescription As String) Handles obOrderBookGrid.ViewDescription
        'update our title description
        Me.Text = pstrDescription
    End Sub

    Public Overrides Sub SaveSettings(poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        ' Settings are written only when the grid has no AccountSpecific account.
        If obOrderBookGrid.AccountSpecific Is Nothing Then
            MyBase.SaveSettings(poNode, pblnMinimum)
            'Save OrderBook Display Specific settings
            If Not poNode Is Nothing Then
                obOrderBookGrid.SaveSettings(poNode, False)

                ' A minimum save leaves out the coordinates.
                If Not pblnMinimum Then
                    'Save the confirmation coordinates
                    If miConfirmX <> 0 Then
                        SaveAttribute(poNode, "ConfirmX", CStr(miConfirmX))
                    End If
                    If miConfirmY <> 0 Then
                        SaveAttribute(poNode, "ConfirmY", CStr(miConfirmY))
                    End If
                End If
            End If
        Else
            poNode = Nothing
        End If
    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
        MyBase.loadSettings(poNode) ' base loadsettings 

        ' All core settings are applied before the grid loads its own.
        OnCoreSettingsChanged(DefaultSettings.SettingType.All)

        ' load the order book data
        obOrderBookGrid.LoadSettings(poNode)

        ' Load confirmation window settings
        miConfirmX = CInt(GetAttribute(poNode, "ConfirmX", CStr(0)))
        ' Missing attributes load as 0, meaning unset.
        miConfirmY = CInt(GetAttribute(poNode, "ConfirmY", CStr(0)))
    End Sub

    Protected Overrides Sub OnKeyPress(e As System.Windows.Forms.KeyPressEventArgs)
        If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
            ' The base handler runs only when the grid's ticket handler returns True.
            If obOrderBookGrid.TicketOnKeyPress(e) Then
                MyBase.OnKeyPress(e)
            End If
        Else
            MyBase.OnKeyPress(e)
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
        If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
            ' Arrow keys bypass the ticket handler here because ProcessCmdKey already forwards
            ' them.
            If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up Then
                MyBase.OnKeyDown(e)
            Else
                If obOrderBookGrid.TicketOnKeyDown(e) Then
                    MyBase.OnKeyDown(e)
                End If
            End If
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
            ' keyData includes modifiers, so only plain Up or Down match here, and Shift+Up falls
            ' through to the base. The return is the grid's Handled flag, so an arrow the grid
            ' ignores goes on to normal processing.
            Select Case keyData
                Case Keys.Up
                    Dim oKe = New KeyEventArgs(Keys.Up)
                    obOrderBookGrid.TicketOnKeyDown(oKe)
                    Return oKe.Handled
                Case Keys.Down
                    Dim oKe = New KeyEventArgs(Keys.Down)
                    obOrderBookGrid.TicketOnKeyDown(oKe)
                    Return oKe.Handled
                Case Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
            End Select
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    ''' <summary>
    ''' Any move clears the coordinates, so they will not be saved until they are set again.
    ''' </summary>
    Private Sub frmOrderBook_LocationChanged(sender As Object, e As System.EventArgs) Handles Me.LocationChanged
        miConfirmX = 0
        miConfirmY = 0
    End Sub

    Private Sub frmOrderBook_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
            ' When keyboard ticketing is on, Escape is left to the ticket handlers rather than
            ' clearing the selection.
            If e.KeyCode = Keys.Escape Then
                obOrderBookGrid.ClearSelection()
            End If
        End If
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' This bitmask test redraws the form and its children only when Display is among the
        ' changed flags.
        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then
            Invalidate(True)
        End If
    End Sub

    Protected Overrides Function OnTryGetFocusedOrder(ByRef order As Order) As Boolean
        ' An exception from the grid is traced and reported as no focused order.
        Try
            Return obOrderBookGrid.TryGetFocusedOrder(order)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return False
    End Function
End Class
End Namespace
