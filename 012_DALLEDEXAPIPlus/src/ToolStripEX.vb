''' <summary>
''' A ToolStrip that can act on a click even when its window is inactive, and that replaces the
''' built-in item tooltips with a single themed BetterTip attached to the strip. When ClickThrough
''' is on, WndProc rewrites the mouse-activation answer. On mouse moves, the strip tracks which item
''' is under the pointer. Only when that item changes does it rebuild the tooltip text and take the
''' pop delay from items that implement IToolStripItemToolTip. Clicking on an item or leaving the
''' strip hides the tooltip, and each popup recolours it from the current theme.
''' </summary>
Public Class ToolStripEX
    Inherits ToolStrip

    ''' <summary>
    ''' WM_MOUSEACTIVATE asks whether a click on an inactive window should activate it.
    ''' MA_ACTIVATEANDEAT activates the window and discards the click, while MA_ACTIVATE activates
    ''' it and passes the click on.
    ''' </summary>
    Private Const WM_MOUSEACTIVATE As UInteger = 33
    Private Const MA_ACTIVATE As Integer = 1
    Private Const MA_ACTIVATEANDEAT As Integer = 2

#Region "MouseOver"

    ''' <summary>
    ''' The last item whose text was put in the tooltip. It is cleared on mouse leave, so
    ''' re-entering the same item rebuilds its text.
    ''' </summary>
    Private moMouseOverItem As ToolStripItem = Nothing

    Private WithEvents moToolTip As BetterTip = New BetterTip()
#End Region

#Region "Properties"

    Private mblnClickThrough As Boolean = True
    Public Property ClickThrough As Boolean
        Get
            Return mblnClickThrough
        End Get
        Set(ByVal value As Boolean)
            mblnClickThrough = value
        End Set
    End Property
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        ' The tooltip waits half a second before showing. It stays visible for 2000 ms unless the
        ' hovered item supplies its own AutoPopDelay.
        Me.moToolTip.InitialDelay = 500
        Me.moToolTip.ReshowDelay = 4000
        Me.moToolTip.AutoPopDelay = 2000
        Me.moToolTip.Active = True
    End Sub

#End Region

#Region "Methods"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Base behavior
        MyBase.WndProc(m)

        ' Modification to allow click-throughs
        Try
            ' Any exception here is traced and swallowed, so message processing goes on.
            Dim intMessage As Integer

#Disable Warning BC42016 ' Conversion from 'IntPtr' to 'Integer' may result in loss of precision. Consider using the method 'ToInt64'
            ' The base WndProc has already run, so m.Result holds the answer it chose, and only
            ' that answer is examined.
            intMessage = m.Result
#Enable Warning BC42016 ' Conversion from 'IntPtr' to 'Integer' may result in loss of precision. Consider using the method 'ToInt64'

            ' Turning activate-and-eat into plain activate lets the same click reach the item. One
            ' click then both activates the window and presses the button.
            If ClickThrough AndAlso m.Msg = WM_MOUSEACTIVATE AndAlso intMessage = MA_ACTIVATEANDEAT Then
                m.Result = New IntPtr(MA_ACTIVATE)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")

        End Try

    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)

        ' Force ActionSwitch event handling
        MyBase.OnMouseEnter(e)

    End Sub

    Private mstrEnablementSuffix As String = ""
    Public Property EnablementSuffix As String
        Get
            Return Me.mstrEnablementSuffix
        End Get
        Set(value As String)
            Me.mstrEnablementSuffix = value
        End Set
    End Property

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)

        ' Force ActionSwitch event handling
        MyBase.OnMouseMove(e)

        ' The strip's own item tooltips are switched off on the first mouse move, so they never
        ' appear alongside BetterTip.
        If ShowItemToolTips Then ShowItemToolTips = False

        ' Over empty space this returns Nothing, and the previous item is kept, so the tooltip is
        ' not reset between items.
        Dim miaMouseOverItem As ToolStripItem = GetItemAt(e.Location)

        ' Mouse-over item changed...update
        If miaMouseOverItem IsNot Nothing AndAlso moMouseOverItem IsNot miaMouseOverItem Then
            moMouseOverItem = miaMouseOverItem

            Dim itmToolTip As IToolStripItemToolTip = TryCast(miaMouseOverItem, IToolStripItemToolTip)

            If itmToolTip Is Nothing Then moToolTip.AutoPopDelay = 2000 Else moToolTip.AutoPopDelay = itmToolTip.AutoPopDelay

            Dim strToolTipText As String

            ' Example: a disabled item with tooltip Save and EnablementSuffix Sign in first shows
            ' Save, a blank line, then Sign in first.
            If Not String.IsNullOrWhiteSpace(Me.EnablementSuffix) AndAlso Not Me.moMouseOverItem.Enabled Then
                strToolTipText = String.Format("{0}{1}{2}", Me.moMouseOverItem.ToolTipText, vbCrLf + vbCrLf, Me.EnablementSuffix)
            Else
                strToolTipText = Me.moMouseOverItem.ToolTipText
            End If

            ' The tooltip is attached to the strip itself rather than to each item, so one text is
            ' replaced whenever the hovered item changes.
            moToolTip.SetToolTip(Me, strToolTipText)
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)

        ' Force ActionSwitch event handling
        MyBase.OnMouseClick(e)

        Dim miaMouseClickItem As ToolStripItem = GetItemAt(e.Location)

        If miaMouseClickItem IsNot Nothing AndAlso moToolTip IsNot Nothing Then
            moToolTip.Hide(Me)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)

        ' Force ActionSwitch event handling
        MyBase.OnMouseLeave(e)

        If moToolTip IsNot Nothing Then moToolTip.Hide(Me)


        moMouseOverItem = Nothing
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        MyBase.Dispose(disposing)


        If disposing Then
            ' The strip owns the tooltip and releases it only when it is disposed explicitly.
            moToolTip.Dispose()
        End If
    End Sub

#End Region

    Private Sub moToolTip_Popup(sender As Object, e As PopupEventArgs) Handles moToolTip.Popup
        ' The colours are reapplied on every popup, so a theme change takes effect the next time
        ' the tooltip shows. The comparisons skip property sets when nothing has changed.
        If moToolTip.BackColor <> Theme.Instance.Styles.NoticeDisplay.BackColor Then
            moToolTip.BackColor = Theme.Instance.Styles.NoticeDisplay.BackColor
        End If

        If moToolTip.ForeColor <> Theme.Instance.Styles.NoticeDisplay.FontColor Then
            moToolTip.ForeColor = Theme.Instance.Styles.NoticeDisplay.FontColor
        End If
    End Sub
End Class
