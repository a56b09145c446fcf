' Shows either a strip of scrolling market tickers or a temporary notification line in the same
' area. Core notifications can arrive on any thread; they are marshalled to the GUI thread, added
' to a history drop-down capped at 500 entries, and shown in the label until the notification
' timer fires or the label is clicked, which brings the tickers back. Tickers are kept both as
' child controls of the panel and in a keyed list by market ID, and Add, Remove and Clear throw
' unless called on the GUI thread so both stay in step. A second timer scrolls the strip by moving
' the left-most ticker's offset.
Imports DALLEDEX.APIPlus
Imports T4.Management
Imports System.Configuration.ConfigurationManager

Partial Public Class ctlStatusBar
    Inherits ctlCoreBase

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The handler is attached only when a core exists, so without one the bar never receives
        ' notifications.
        If GlobalCore IsNot Nothing Then AddHandler GlobalCore.Notification, AddressOf OnCoreNotification
        ' Applies the display colours once at construction, as if a display setting change had
        ' arrived.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)

    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)

        ' SettingType is a set of flags, so this passes whenever the Display bit is included, even
        ' when other bits are combined with it.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then

            If GlobalCore IsNot Nothing Then
                lblNotification.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            End If

            ' Passing True also repaints the child controls, so the border drawn in OnPaint and
            ' the label both pick up the new colours.
            Me.Invalidate(True)

        End If

    End Sub

    Protected Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)

        MyBase.OnThemeChanged(sender, e)

        ' Under the classic theme each existing ticker overrides the global flat style and gets a
        ' transparent background; Add sets only the override for new tickers.
        For Each lctlTicker As Ticker In Me.pnlTickers.Controls

            If Theme.Instance.IsClassicTheme Then
                lctlTicker.OverrideGlobalFlatStyle = True
                lctlTicker.BackColor = Color.Transparent
            Else
                lctlTicker.OverrideGlobalFlatStyle = False
            End If

        Next


    End Sub

    Private moImage As System.Drawing.Image

    Private Sub OnCoreNotification(ByVal psText As String, ByVal pbImportant As Boolean)

        ' Notification throws when it is not on the GUI thread, so the core's call is routed
        ' through GUIInvoke with the text and importance flag as arguments.
        GUIInvoke(Me, New Core.NotificationEventHandler(AddressOf Notification), New Object() {psText, pbImportant}, False)

    End Sub ' OnCoreNotification


    Public Sub Notification( _
    ByVal psText As String, _
    Optional ByVal pbImportant As Boolean = False _
    )


        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

        ' For example, text "Filled" received at 2:05:09 PM becomes "2:05:09 PM: Filled".
        Dim lsMessage As String = String.Format("{0:h:mm:ss tt}: {1}", HighResolutionDateTime.Now, psText)

        ' The newest entry goes first; once the count passes 500, the oldest entry at the end is
        ' dropped, so the history never holds more than 500.
        cboNotification.Items.Insert(0, lsMessage)

        If cboNotification.Items.Count > 500 Then
            cboNotification.Items.RemoveAt(cboNotification.Items.Count - 1)
        End If

        ' The label and panel share the same docked area (see Load), so only one of them is
        ' visible at a time.
        pnlTickers.Visible = False
        lblNotification.Text = lsMessage
        lblNotification.Visible = True

        If Me.tmrNotification IsNot Nothing Then
            ' The display time is read from settings on every notification, so a changed setting
            ' applies to the next message.
            Me.tmrNotification.Interval = Settings.SharedSettingsHost.Instance.DisplaySettings.NotificationTime
            Me.tmrNotification.Start()
        End If

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        MyBase.OnPaint(e)

        If GlobalCore IsNot Nothing Then

            Using lBorderColor = New Pen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor)

                ' Width and height are reduced by one because DrawRectangle draws its right and
                ' bottom edges one pixel past the rectangle; a 200 by 20 client draws from 0 to
                ' 199.
                Dim r As New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)
                e.Graphics.DrawRectangle(lBorderColor, r)

            End Using

        End If

    End Sub

    Private Sub ctlStatusBar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Try

            If Me.Width > 0 Then

                ' The drop-down list spans the bar minus the button but is never narrower than 10
                ' pixels; width 300 with a 20-pixel button gives 280.
                cboNotification.DropDownWidth = Math.Max(Me.Width - bbDropDown.Width, 10)

            End If

        Catch ex As Exception

            TraceException(TraceLevel.Error, ex, "", "")

        End Try

    End Sub

    Private Sub tmrNotification_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrNotification.Tick
        Me.EndNotification()
    End Sub

    Private Sub EndNotification()

        ' Stopping the timer makes it fire once per notification; the swap back happens only while
        ' the label is showing.
        tmrNotification.Stop()

        If lblNotification.Visible Then
            lblNotification.Visible = False
            pnlTickers.Visible = True
        End If

    End Sub

    Private Sub ctlStatusBar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not DesignMode Then

            lblNotification.Visible = False
            lblNotification.Dock = DockStyle.Fill
            lblNotification.Text = ""
            pnlTickers.Visible = True
            pnlTickers.Dock = DockStyle.Fill

            ' Puts the combo behind the docked label and panel in the z-order.
            cboNotification.SendToBack()

            ' TICKER TIMER
            tmrTicker.Interval = Settings.SharedSettingsHost.Instance.DisplaySettings.TickerScrollInterval
            tmrTicker.Start()

        End If


    End Sub

    Private moHal As New HashArrayList()

    Public Function Add(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String) As Ticker


        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

        Dim lctl As Ticker

        Try

            ' At most 25 tickers, the same limit passed to the market picker; a market ID already
            ' present returns Nothing.
            If pnlTickers.Controls.Count < 25 AndAlso Not moHal.Contains(psMarketID) Then

                lctl = New Ticker

                If Theme.Instance.IsClassicTheme Then
                    lctl.OverrideGlobalFlatStyle = True
                End If

                lctl.LoadMarket(psExchangeID, psContractID, psMarketID)

                moHal.Add(lctl, psMarketID)

                ' With Dock Left, controls further back are docked further left, so bringing the
                ' new ticker to the front places it at the right end and at index 0 of the panel's
                ' controls.
                lctl.Dock = DockStyle.Left

                pnlTickers.Controls.Add(lctl)

                AddHandler lctl.ChildClick, AddressOf Tickers_Click

                lctl.Offset = 0

                lctl.BringToFront()

                Add = lctl

            Else

                Add = Nothing

            End If

        Catch ex As Exception

            TraceException(TraceLevel.Error, ex, "", "")

            Add = Nothing

        End Try

    End Function

    Public Sub Remove(ByVal index As Integer)

        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

        Dim lctl As Ticker = Me(index)
        pnlTickers.Controls.Remove(lctl)
        RemoveHandler lctl.ChildClick, AddressOf Tickers_Click
        ' This index refers to the keyed list, whose order is insertion order rather than the
        ' panel's control order.
        moHal.Remove(index)
        lctl.Dispose()

    End Sub

    Public Sub Remove(ByVal MarketID As String)

        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

        Dim lctl As Ticker = Me(MarketID)
        pnlTickers.Controls.Remove(lctl)
        RemoveHandler lctl.ChildClick, AddressOf Tickers_Click
        moHal.Remove(MarketID)

    End Sub

    Public Sub Clear()
        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        ' Removing index 0 repeatedly until the keyed list is empty also takes each ticker out of
        ' the panel.
        While moHal.Count > 0
            Remove(0)
        End While
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moHal.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator

        Return moHal.GetEnumerator

    End Function

    Public Default ReadOnly Property Item(ByVal index As Integer) As Ticker
        Get

            Return moHal(index)

        End Get
    End Property

    Public Default ReadOnly Property Item(ByVal MarketID As String) As Ticker
        Get

            Return moHal.Item(MarketID)

        End Get
    End Property

    Private Sub pnlTickers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTickers.Click

        SelectTickers()

    End Sub

    Private Sub Tickers_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SelectTickers()

    End Sub

    Private Sub SelectTickers()

        Try

            Dim lsl As New List(Of Market)
            Dim lctl As Ticker
            Dim x As Integer

            For x = 0 To moHal.Count - 1

                lctl = Me(x)

                If lctl IsNot Nothing AndAlso lctl.Market IsNot Nothing Then
                    lsl.Add(lctl.Market)
                End If

            Next

            ' The picker receives the current markets as the preselection and is limited to 25
            ' choices.
            Dim lselected As List(Of Market) = GlobalCore.Host.MarketData.MarketPickerMulti(ResourceManager.GetResourceString(Me.GetType, "Select Ticker Markets"), ResourceManager.GetResourceString(Me.GetType, "Select the markets to display", ResourceStringFormatType.Colon), lsl, Nothing, 25)

            ' This is a reference comparison: only when the picker returns a different list are
            ' all tickers cleared and re-added in the returned order.
            If lselected IsNot lsl Then
                Me.Clear()

                Dim lcM As Market

                For x = 0 To lselected.Count - 1

                    lcM = lselected(x)

                    If lcM IsNot Nothing Then
                        Me.Add(lcM.Exchange.ExchangeID, lcM.Contract.ContractID, lcM.MarketID)
                    End If

                Next
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Private Sub lblNotification_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNotification.Click
        Me.EndNotification()
    End Sub

    Private Sub tmrTicker_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTicker.Tick


        If pnlTickers.Width < GetTickerMaxWidth() Then
            Try
                ' The last control is the back-most one, which is docked at the left edge.
                Dim lctlTicker As Ticker = pnlTickers.Controls(pnlTickers.Controls.Count - 1)

                If lctlTicker IsNot Nothing Then


                    ' When its width is within one movement step it moves to the front, re-docking
                    ' at the right end with offset reset; otherwise its Offset drops by one step,
                    ' e.g. a step of 3 takes 0 to -3 to -6.
                    If lctlTicker.Width <= Settings.SharedSettingsHost.Instance.DisplaySettings.TickerScrollMovement Then
                        lctlTicker.BringToFront()
                        lctlTicker.Offset = 0
                    Else
                        lctlTicker.Offset -= Settings.SharedSettingsHost.Instance.DisplaySettings.TickerScrollMovement
                    End If

                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        Else

        End If


    End Sub

    ''' <summary>
    ''' Right edge of the front ticker plus how far the left ticker has scrolled; front Left 400,
    ''' Width 150 and back Offset -30 give 580, so a panel narrower than 580 keeps scrolling.
    ''' </summary>
    Private Function GetTickerMaxWidth() As Integer

        If pnlTickers.Controls.Count > 0 Then
            Dim lctlTicker As Ticker = pnlTickers.Controls(pnlTickers.Controls.Count - 1)
            Dim lctlFrist As Control = pnlTickers.Controls(0)

            Return lctlFrist.Left + lctlFrist.Width + Math.Abs(lctlTicker.Offset)
        Else
            Return 0
        End If

    End Function

    Private Sub bbDropDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbDropDown.Click

        ' Opens the notification history list.
        Me.cboNotification.DroppedDown = True

    End Sub

End Class
