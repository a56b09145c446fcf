' Applies the global theme colours to a form and can replace the standard window frame with a
' title bar the form paints itself. UpdateTitleBar switches between the two frames. With the
' painted bar it sets the border to None and widens the padding to leave room for the bar. Without
' it, it restores a captured border style and padding; it runs when the handle is created, when
' the title bar properties change and when the theme changes. OnResize lays out the bar and button
' rectangles, OnPaint draws the icon, the trimmed caption, the buttons and the border from them,
' and the mouse handlers hit-test the same rectangles for hover, drag, minimize, maximize, close
' and a right-click system menu. WndProc passes messages to a borderless-window helper while the
' painted bar is on, tracks activation for the border colour and handles the Center Window item
' that AddSysMenu inserts into the system menu.
Imports T4.ControlsEx
Imports T4.Definitions
Imports T4.Interfaces
Imports System.Runtime.InteropServices

Partial Public Class frmTheme
    Implements ISettings

#Region "Variables"
    ' Title bar height. 
    Private miPadding As Integer = 3
    ''' <summary>
    ''' Height of the painted title bar in pixels. It also sets the icon square (20 - 2 = 18) and
    ''' the extra top padding (3 + 20 = 23) that UpdateTitleBar reserves.
    ''' </summary>
    Private miTitleBarHeight As Integer = 20
    ''' <summary>
    ''' These rectangles are first built from Me.Width when the instance is created. OnResize
    ''' rebuilds them from the current width whenever the painted bar or system menu is in use, and
    ''' the paint and mouse code read them from there.
    ''' </summary>
    Private mrectTitleBar As New Rectangle(0, 0, Me.Width, miTitleBarHeight)
    Private mrectButtons As New Rectangle(Me.Width - 60 - miPadding, 1, 58, miTitleBarHeight - 2)
    Private mrectMinimize As New Rectangle(mrectButtons.Left, mrectButtons.Top, CInt((mrectButtons.Width / 3) - 2), mrectButtons.Height)
    Private mrectMaxRest As New Rectangle(mrectMinimize.Right + 2, mrectMinimize.Top, mrectMinimize.Width, mrectMinimize.Height)
    Private mrectClose As New Rectangle(mrectMaxRest.Right + 2, mrectMaxRest.Top, mrectMaxRest.Width, mrectMaxRest.Height)
    ''' <summary>
    ''' Icon square in the title bar. UpdateIconRect fills it once while it is empty, after which it
    ''' is kept, e.g. (1, 1, 18, 18).
    ''' </summary>
    Private mrectIconTarget As New Rectangle(0, 0, 0, 0)
    ''' <summary>
    ''' Where the cached icon is drawn, centred inside the icon square; it is recomputed each time
    ''' moIcon is rebuilt.
    ''' </summary>
    Private mrectIconCentered As New Rectangle(0, 0, 0, 0)
    Private meLastWindowState As FormWindowState? = Nothing
    Private mblnCustomTitleBar As Boolean = False
    Private mblnForceCustomTitleBar As Boolean = False
    ''' <summary>
    ''' Border style and padding the form had before the painted bar took over. It stays empty until
    ''' UpdateTitleBar captures it, and no frame switch happens while it is empty.
    ''' </summary>
    Private moInitialFormBorderInfo As New FormBorderInfo
    ''' <summary>
    ''' Icon picked for the title bar size and cached between paints. UpdateTitleBar clears it so
    ''' the next paint picks again.
    ''' </summary>
    Private moIcon As Icon = Nothing
    Private mblnDisposed As Boolean = False
#End Region

#Region "Interface & Other Methods"
    Public Sub New()
        InitializeComponent()
        'turn on double buffering
        Me.DoubleBuffered = True
        ' Repaint on every resize so the painted bar and border follow the new width.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Dim oSize As Size = New Size(100, 50)
        ' Enforces a 100x50 minimum, assigned only when the current value differs.
        If Me.MinimumSize.Equals(oSize) = False Then Me.MinimumSize = oSize
        ' Theme changes reach the form through OnThemeChanged. The handler is not attached in the
        ' designer and is removed in OnClosed, so the shared theme object stops referencing the
        ' form once it closes.
        If Not Me.DesignMode Then AddHandler Theme.Instance.ThemeChanged, AddressOf Me.OnThemeChanged
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
        If Not Me.DesignMode Then RemoveHandler Theme.Instance.ThemeChanged, AddressOf Me.OnThemeChanged
    End Sub
#End Region

#Region "Properties"
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' Only a real change invalidates, and only the title bar area, since the caption is
            ' painted there.
            If MyBase.Text <> value Then
                MyBase.Text = value
                Invalidate(mrectTitleBar)
            End If
        End Set
    End Property

    Protected ReadOnly Property TitleBarHeight As Integer
        Get
            Return miTitleBarHeight
        End Get
    End Property

    <ComponentModel.DefaultValue(False)>
    Public Property CustomTitleBar As Boolean
        Get
            Return mblnCustomTitleBar
        End Get
        Set(ByVal value As Boolean)
            ' UpdateTitleBar runs whenever the value is set.
            mblnCustomTitleBar = value
            ' Applies the frame change at once. Before the handle exists UpdateTitleBar does
            ' nothing, and OnHandleCreated runs it later.
            UpdateTitleBar()
        End Set
    End Property
    ''' <summary>
    ''' Hook for derived forms: return True and fill style to change the bar background, caption
    ''' colour or border colour. OnPaint uses only the non-empty colours in style.
    ''' </summary>
    Public Overridable Function CustomTitleBarStyle(ByRef style As StyleTitlebar) As Boolean
        Return False
    End Function

    <ComponentModel.DefaultValue(False)>
    Public Property ForceCustomTitleBar As Boolean
        Get
            Return mblnForceCustomTitleBar
        End Get
        Set(ByVal value As Boolean)
            mblnForceCustomTitleBar = value
            ' Forcing wins over both CustomTitleBar and the theme setting; see
            ' IsCustomTitleBarToBeDisplayed.
            UpdateTitleBar()
        End Set
    End Property

    ''' <summary>
    ''' When True, OnPaint uses the inactive border colour even while the window is active.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Public Property ActiveBordersDisabled As Boolean = False

    Private mblnOverrideGlobalFlatStyle As Boolean = False

    ''' <summary>
    ''' When True the form keeps its own ForeColor and BackColor. When False, the getters and
    ''' OnLayout use the theme colours.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(ByVal value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            Me.Invalidate()
        End Set
    End Property

    Private mblnShowSystemMenu As Boolean = False

    ''' <summary>
    ''' Read by OnResize, so the title bar rectangles stay current even when no painted bar is
    ''' shown.
    ''' </summary>
    Public Property ShowSystemMenu As Boolean
        Get
            Return mblnShowSystemMenu
        End Get
        Set(value As Boolean)
            mblnShowSystemMenu = value
        End Set
    End Property
#End Region

#Region "Overridden Methods"
    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
        MyBase.OnLayout(levent)
        If Me.DesignMode = False Then
            ' Writes the theme colours into the stored base values on each layout, so they follow
            ' the theme. This is skipped in the designer.
            If OverrideGlobalFlatStyle = False Then
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            End If
        End If
    End Sub

    Public Overrides Property ForeColor As Color
        Get
            ' The getter reports the theme colour unless overridden, so a value assigned through
            ' the setter only shows once OverrideGlobalFlatStyle is True.
            If OverrideGlobalFlatStyle = False Then
                Return Theme.Instance.Styles.FlatStyleDisplay.FontColor
            Else
                Return MyBase.ForeColor
            End If
        End Get

        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

    Public Overrides Property BackColor As Color
        Get
            If OverrideGlobalFlatStyle = False Then
                Return Theme.Instance.Styles.FormDisplay.BackColor
            Else
                Return MyBase.BackColor
            End If
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Protected Function IsCustomTitleBarToBeDisplayed() As Boolean
        ' Forcing alone is enough; otherwise both this form's CustomTitleBar and the global theme
        ' setting must be on.
        Return ForceCustomTitleBar OrElse (CustomTitleBar AndAlso Theme.Instance.Config.ShowCustomTitleBar)
    End Function

    Private hSysMenu As IntPtr
    ''' <summary>
    ''' WndProc adds the system-menu style when this message arrives, before default processing.
    ''' </summary>
    Private Const WMTASKBARRCLICK As Integer = &H313
    ''' <summary>
    ''' Sent when the non-client area turns active or inactive. WndProc records it to choose the
    ''' border colour.
    ''' </summary>
    Private Const WM_NCACTIVATE As Integer = &H86

    Private mblnTitleBarActive As Boolean = False

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As Int32) As Int32
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32) As Int32
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Int32,
                      ByVal y As Int32, ByVal width As Int32, ByVal height As Int32,
                      ByVal flags As Int32) As Boolean
    End Function

    ''' <summary>
    ''' Window-style index and system-menu style bit that AddSysMenu and RemoveSysMenu toggle.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_SYSMENU As Integer = &H80000

    Public Const WM_SYSCOMMAND As Integer = &H112
    Public Const MF_BYPOSITION As Integer = &H400
    ''' <summary>
    ''' Command id of the Center Window item inserted by AddSysMenu. WndProc receives it as the
    ''' wParam of WM_SYSCOMMAND.
    ''' </summary>
    Public Const CENTERMENU As Integer = 1000

    <DllImport("user32.dll", EntryPoint:="GetSystemMenu", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="TrackPopupMenu")>
    Private Shared Function TrackPopupMenu(ByVal hMenu As IntPtr, ByVal uFlags As UInt32, ByVal x As Integer, ByVal y As Integer, ByVal nReserved As Integer, ByVal hWnd As IntPtr, ByVal prcRect As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="InsertMenu")>
    Public Shared Function InsertMenu(ByVal hMenu As IntPtr, ByVal nPosition As Int32, ByVal wFlags As Int32,
ByVal wIDNewItem As IntPtr, ByVal lpNewItem As String) As Boolean
    End Function

    ''' <summary>
    ''' Once the disposed flag is set, every message goes straight to the base and all custom
    ''' handling is skipped.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If mblnDisposed Then
            MyBase.WndProc(m)
            Exit Sub
        End If

        Select Case m.Msg
            Case WMTASKBARRCLICK
                AddSysMenu()
                MyBase.WndProc(m)
            Case Else
                ' While the painted bar is shown, the message goes first to BorderlessFormWndProc
                ' with the form bounds, cursor and minimum size. If that call reports it handled
                ' the message, the base is skipped and the system-menu style is removed again. The
                ' checks below run in both cases.
                If IsCustomTitleBarToBeDisplayed() AndAlso BorderlessFormWndProc.WndProc(Me.Bounds, Cursor.Position, MyBase.MinimumSize, m) Then
                    RemoveSysMenu()
                Else
                    MyBase.WndProc(m)
                End If
                If m.Msg = WM_SYSCOMMAND Then
                    ' The Center Window item. A minimized window is restored first so that
                    ' centring acts on its normal bounds.
                    If m.WParam.ToInt32 = CENTERMENU Then
                        If Me.WindowState = FormWindowState.Minimized Then
                            Me.WindowState = FormWindowState.Normal
                        End If
                        Me.CenterToScreen()
                    End If
                End If

                If m.Msg = WM_NCACTIVATE Then
                    ' Only wParam 1 counts as active here. mblnTitleBarActive then decides which
                    ' border colour OnPaint uses.
                    If m.WParam.ToInt32 = &H1 Then
                        mblnTitleBarActive = True
                    Else
                        mblnTitleBarActive = False
                    End If

                End If
        End Select
    End Sub

    ''' <summary>
    ''' True only when the captured initial border was sizable, so a None border set for the painted
    ''' bar does not count. It is False while no border info has been captured.
    ''' </summary>
    Public Overridable Function SaveSize() As Boolean
        Dim blnRet As Boolean = False
        Select Case moInitialFormBorderInfo.FormBorderStyle
            Case FormBorderStyle.Sizable, FormBorderStyle.SizableToolWindow
                blnRet = True
        End Select
        Return blnRet
    End Function

    ''' <summary>
    ''' Does nothing until a handle exists, and nothing in the designer.
    ''' </summary>
    Protected Sub UpdateTitleBar()
        If Not Me.DesignMode AndAlso Me.IsHandleCreated Then
            ' Drops the cached icon so the next paint picks a size for the current icon.
            moIcon = Nothing
            'When SDI and MDI child forms are maximized in ui they will end up with FormBorder.None, FormWindowState.Maximized.  We don't want to save this info
            'and reapply this when the form is closed.  Otherwise general config changes that cause the client update the titlebar/border info will result in 
            'forms being unsizable until restart of T4.
            ' ** When un-maximizing a form, these events fire BEFORE the actual "resize", so FormWindowState.Normal is faulty in these events ** 
            'If the form is SDI, or floating ui, while being maximized, then save it's border info.
            If moInitialFormBorderInfo.IsEmpty AndAlso Me.HasChildren Then
                ' The snapshot is taken once, on the first call where the form has child controls,
                ' and is then kept for every later switch back.
                moInitialFormBorderInfo = New FormBorderInfo(Me.FormBorderStyle, Me.Padding)
            End If
            If Not moInitialFormBorderInfo.IsEmpty AndAlso Me.DesignMode = False Then
                ' When called from another thread, the method queues itself on the UI thread and
                ' returns.
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New MethodInvoker(AddressOf UpdateTitleBar))
                Else
                    Try
                        Dim newBorderPadding As Padding = New Padding(Me.Padding.Left, Me.Padding.Top, Me.Padding.Right, Me.Padding.Bottom)
                        Dim newFormBorderStyle As FormBorderStyle
                        Dim newIcon As Icon = Me.Icon
                        Dim blnShowInTaskbar As Boolean = Me.ShowInTaskbar
                        Dim oSize As Size
                        If Me.IsCustomTitleBarToBeDisplayed Then
                            newFormBorderStyle = FormBorderStyle.None
                            ' Padding only grows, side by side. With all sides at 0 it becomes (3,
                            ' 23, 3, 3), where the top leaves room for the 20-pixel bar plus the
                            ' 3-pixel edge; any side already larger keeps its value. If all four
                            ' sides are at least 3, the padding is left unchanged.
                            If Me.Padding.Left < miPadding OrElse Me.Padding.Top < miPadding OrElse Me.Padding.Right < miPadding OrElse Me.Padding.Bottom < miPadding Then
                                Dim siNewTopPadding As Integer = miPadding + Me.miTitleBarHeight
                                newBorderPadding = New Padding(Math.Max(miPadding, Me.Padding.Left), Math.Max(siNewTopPadding, Me.Padding.Top), Math.Max(miPadding, Me.Padding.Right), Math.Max(miPadding, Me.Padding.Bottom))
                            End If
                        Else
                            ' Painted bar off: restore the captured border style and padding.
                            newFormBorderStyle = moInitialFormBorderInfo.FormBorderStyle
                            newBorderPadding = moInitialFormBorderInfo.FormPadding
                        End If
                        If Me.FormBorderStyle.Equals(newFormBorderStyle) = False Then
                            ' Changing the border style can change the outer size. In the Normal
                            ' state the old Size is put back so the window keeps its dimensions.
                            If Me.WindowState = FormWindowState.Normal Then oSize = Me.Size
                            Me.FormBorderStyle = newFormBorderStyle
                            If Me.WindowState = FormWindowState.Normal AndAlso (Me.Size.Equals(oSize) = False) Then Me.Size = oSize
                        End If
                        If Me.Padding.Equals(newBorderPadding) = False Then Me.Padding = newBorderPadding
                        ' Clearing and reassigning the icon makes the form apply it again under
                        ' the new border style.
                        Me.Icon = Nothing
                        Me.Icon = newIcon
                    Catch ex As Exception
                        ' Errors are only traced, so a failure leaves whatever steps had already
                        ' been applied.
                        Trace.WriteLineIf(goSwitchTrace.TraceError, $"frmTheme::UpdateTitleBar Error:{ex.ToString}")
                    End Try
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        If IsHandleCreated Then
            If IsCustomTitleBarToBeDisplayed() OrElse ShowSystemMenu Then
                ' For a form 400 wide the button strip starts at 400 - 60 - 3 = 337, 58 wide
                ' and 18 high. Each button is CInt((58 - 4) / 3) = 18 wide, leaving room for the
                ' two 2-pixel gaps: minimize at 337, max/restore at 357, close at 377.
                mrectTitleBar = New Rectangle(0, 0, Me.Width, miTitleBarHeight)
                mrectButtons = New Rectangle(Me.Width - 60 - miPadding, 1, 58, mrectTitleBar.Height - 2)
                Dim buttonWidth As Integer = CInt((mrectButtons.Width - 4) / 3)
                mrectMinimize = New Rectangle(mrectButtons.Left, mrectButtons.Top, buttonWidth, mrectButtons.Height)
                mrectMaxRest = New Rectangle(mrectMinimize.Right + 2, mrectMinimize.Top, buttonWidth, mrectMinimize.Height)
                mrectClose = New Rectangle(mrectMaxRest.Right + 2, mrectMaxRest.Top, buttonWidth, mrectMaxRest.Height)
            End If
            ' Recorded after every resize once the handle exists.
            meLastWindowState = Me.WindowState
        End If
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' This is the first point at which UpdateTitleBar can act, since it needs a created
        ' handle.
        UpdateTitleBar()
    End Sub

    Public Overridable Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
        'Prevents format exception when loading in Test System Wizard.
        If Not Me.Disposing Then
            Try
                Me.UpdateTitleBar()
                If OverrideGlobalFlatStyle = False Then
                    Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                    Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                End If
                ' Child controls are invalidated too, so they repaint with the new theme.
                Me.Invalidate(True)
            Catch ex As Exception
                Trace.WriteLineIf(goSwitchTrace.TraceError, $"frmTheme::OnThemeChanged Error:{ex.ToString}")
            End Try
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Call the OnPaint method of the base class.
        MyBase.OnPaint(e)
        ' Nothing is drawn over the client area unless the painted bar is active.
        If Me.IsCustomTitleBarToBeDisplayed Then
            ' The graphics state is saved so the quality settings changed for the icon do not
            ' carry into text drawing; Finally restores it.
            Dim oGraphicsContainer As Drawing2D.GraphicsState = e.Graphics.Save()
            Try
                Dim tc As Color = Me.ForeColor
                Dim bc As Color = Color.Empty
                ' The active border colour is used only when active borders are enabled and the
                ' last WM_NCACTIVATE reported active.
                If Me.ActiveBordersDisabled = False AndAlso mblnTitleBarActive Then
                    bc = Theme.Instance.Styles.FormActiveDisplay.BorderColor
                Else
                    bc = Theme.Instance.Styles.FormDisplay.BorderColor
                End If
                Dim rText As Rectangle = New Rectangle(1, 1, 0, 0)
                UpdateIconRect()
                Dim oStyle As New StyleTitlebar
                ' A derived form may override colours; each empty colour in the style leaves the
                ' theme default in place.
                If CustomTitleBarStyle(oStyle) Then
                    If oStyle.BackColor.IsEmpty = False Then
                        Using bg As SolidBrush = New SolidBrush(oStyle.BackColor)
                            e.Graphics.FillRectangle(bg, New Rectangle(0, 0, Me.Width, miTitleBarHeight))
                        End Using
                    End If
                    If oStyle.FontColor.IsEmpty = False Then tc = oStyle.FontColor
                    If oStyle.BorderColor.IsEmpty = False Then bc = oStyle.BorderColor
                End If
                If Me.Icon IsNot Nothing AndAlso Me.ShowIcon Then
                    e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    e.Graphics.CompositingMode = Drawing2D.CompositingMode.SourceOver
                    ' The best-sized icon is picked once and cached. With an 18x18 target and a
                    ' 16x16 pick, the icon lands at x = 1 + trunc((18 - 16) / 2) + 1 = 3, and
                    ' likewise y = 3.
                    If moIcon Is Nothing Then
                        Dim icons As MultiIcon = New MultiIcon(Me.Icon)
                        moIcon = icons.GetImageBestSize(mrectIconTarget)
                        mrectIconCentered = New Rectangle(mrectIconTarget.X + CInt(Math.Truncate((mrectIconTarget.Width - moIcon.Width) / 2)) + 1, mrectIconTarget.Y + CInt(Math.Truncate((mrectIconTarget.Height - moIcon.Height) / 2)) + 1, moIcon.Width, moIcon.Height)
                    End If
                    e.Graphics.DrawIconUnstretched(moIcon, mrectIconCentered)
                    ' Restores the settings from before the icon, then saves again so Finally
                    ' still has a state to restore.
                    e.Graphics.Restore(oGraphicsContainer)
                    oGraphicsContainer = e.Graphics.Save()
                End If
                If Not String.IsNullOrWhiteSpace(Me.Text) Then
                    Dim oTextSize As SizeF = e.Graphics.MeasureString(Me.Text, Me.Font)
                    ' Centres the caption vertically in the bar, never above y = 1. A
                    ' 14-pixel-high string gives trunc((20 - 14) / 2) + 1 = 4.
                    Dim siTop As Integer = Math.Max(1, CInt(Math.Truncate(((miTitleBarHeight - oTextSize.Height) / 2)) + 1))
                    ' The caption area starts 4 pixels right of the icon square and stops before
                    ' the button strip. For a 400-wide form with a square at (1, 1, 18, 18) it
                    ' starts at x = 23 and is 400 - 18 - 58 - 15 = 309 wide.
                    rText = New Rectangle(Me.mrectIconTarget.Right + 4, siTop, Me.Width - Me.mrectIconTarget.Width - Me.mrectButtons.Width - 15, miTitleBarHeight - 2)
                    Using nb As SolidBrush = New SolidBrush(tc), sf As StringFormat = New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip)
                        sf.LineAlignment = StringAlignment.Center
                        sf.Alignment = StringAlignment.Near
                        sf.Trimming = StringTrimming.None
                        Dim useText As String = Me.Text.Trim()
                        Dim rfText As RectangleF = New RectangleF(CType(rText.X, Single), CType(rText.Y, Single), CType(rText.Width, Single), CType(rText.Height, Single))
                        ' A caption that is too wide is shortened one character at a time, with
                        ' trailing spaces trimmed, until it plus an ellipsis fits or nothing is
                        ' left. rfText then takes the measured width.
                        If Me.Text.Length > 0 AndAlso e.Graphics.MeasureString(useText, Me.Font).Width > rText.Width Then
                            Do
                                useText = useText.Remove(useText.Length - 1).Trim()
                                Dim txtTitleSize As SizeF = e.Graphics.MeasureString($"{useText}...", Me.Font)
                                rfText = New RectangleF(CType(rText.X, Single), CType(rText.Y, Single), CType(txtTitleSize.Width, Single), CType(rText.Height, Single))
                                If useText = "" Then Exit Do
                            Loop While rfText.Width > rText.Width
                        End If
                        ' An ellipsis is appended only when characters were removed.
                        If Not Me.Text.Trim().Equals(useText) Then useText = $"{useText}..."
                        e.Graphics.DrawString(useText, Me.Font, nb, rfText, sf)
                    End Using
                End If
                ' The close button is always drawn, and the middle button shows Restore while
                ' maximized. DrawButton skips Minimize and Maximize when their boxes are off.
                DrawButton(e.Graphics, SpecialButtonType.Minimize, mrectMinimize)
                If Me.WindowState = FormWindowState.Maximized Then
                    DrawButton(e.Graphics, SpecialButtonType.Restore, mrectMaxRest)
                Else
                    DrawButton(e.Graphics, SpecialButtonType.Maximize, mrectMaxRest)
                End If
                DrawButton(e.Graphics, SpecialButtonType.Close, mrectClose)
                If Theme.Instance.Config.ShowCustomTitleBar OrElse ForceCustomTitleBar Then
                    Using bp As Pen = New Pen(bc)
                        ' One-pixel frame on the inside edge of the client area. Taking 1 off
                        ' width and height keeps the right and bottom lines inside the visible
                        ' area.
                        e.Graphics.DrawRectangle(bp, New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1))
                    End Using
                End If
            Catch ex As Exception
                ' Paint errors go to trace and are not rethrown.
                Trace.WriteLine(ex.ToString)
            Finally
                e.Graphics.Restore(oGraphicsContainer)
            End Try
        End If
    End Sub

    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        ' Repaints so the border colour follows the activation change.
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnDeactivate(e As EventArgs)
        MyBase.OnDeactivate(e)
        Me.Invalidate()
    End Sub

    Private Sub DrawButton(ByVal graphics As Graphics, ByVal button As SpecialButtonType, ByVal rect As Rectangle)
        Dim bc As Color = Me.BackColor
        Dim tc As Color = Color.Black
        Dim screen As Point = Nothing

        If Me IsNot Nothing Then screen = Me.PointToClient(MousePosition)

        ' Hover or pressed colours apply only to the button under the cursor. All other buttons,
        ' and any button while mButtonState is Normal, use the plain back colour.
        If rect.Contains(screen) Then
            Select Case mButtonState
                Case ButtonState.Down
                    bc = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                Case ButtonState.Over
                    bc = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                Case Else
                    bc = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            End Select
        Else
            bc = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        End If
        tc = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        Dim canPaintButton As Boolean = False

        ' Minimize needs MinimizeBox and Maximize needs MaximizeBox; any other type, Restore and
        ' Close included, is always drawn.
        If button = SpecialButtonType.Minimize Then
            If MinimizeBox Then
                canPaintButton = True
            End If
        ElseIf button = SpecialButtonType.Maximize Then
            If MaximizeBox Then
                canPaintButton = True
            End If
        Else
            canPaintButton = True
        End If

        If canPaintButton Then Draw.DrawSpecialButton(graphics, button, Me.ForeColor, bc, tc, rect)
    End Sub

    Private Sub UpdateIconRect()
        ' Set only once, while empty and ShowIcon is on. A form with ShowIcon off keeps an empty
        ' square, so the caption starts at x = 4.
        If mrectIconTarget.IsEmpty AndAlso Me IsNot Nothing AndAlso Me.ShowIcon Then
            mrectIconTarget = New Rectangle(1, 1, miTitleBarHeight - 2, miTitleBarHeight - 2)
        End If
    End Sub

    Private mButtonState As ButtonState = ButtonState.Normal
    Private moDragPoint As Point

    ''' <summary>
    ''' Remembers the press point in client coordinates and captures the mouse, so later moves and
    ''' the release arrive here even outside the form.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Me.mButtonState = ButtonState.Down
        Dim screen As Point = Me.PointToClient(MousePosition)
        moDragPoint = screen
        Me.Capture = True
        ' The top-left square, as high as the bar (20x20), serves as the system-menu target.
        If New Rectangle(0, 0, miTitleBarHeight, miTitleBarHeight).Contains(e.Location) Then
            If e.Button = MouseButtons.Right Then
                AddSysMenu()
                Dim iwHandle = Me.Handle
                Dim evLocationScreen As Point = Me.PointToScreen(e.Location)
                Dim systemMenu = GetSystemMenu(iwHandle, False)
                ' Flag 256 makes TrackPopupMenu return the chosen command instead of posting it. A
                ' positive result is sent as WM_SYSCOMMAND, so WndProc handles it, Center Window
                ' included.
                Dim command As Integer = TrackPopupMenu(systemMenu, 256UI, evLocationScreen.X, evLocationScreen.Y, 0, iwHandle, IntPtr.Zero)
                If command > 0 Then
                    SendMessage(iwHandle, WM_SYSCOMMAND, New IntPtr(command), IntPtr.Zero)
                End If
            Else
                ' A left click in the corner removes the system-menu style again.
                RemoveSysMenu()
            End If
        End If
        If mrectTitleBar.Contains(screen) Then Me.Invalidate(mrectTitleBar)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal eventargs As EventArgs)
        MyBase.OnMouseEnter(eventargs)
        Me.mButtonState = ButtonState.Over
        If mrectTitleBar.Contains(Me.PointToClient(MousePosition)) Then Me.Invalidate(mrectTitleBar)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal eventargs As EventArgs)
        MyBase.OnMouseLeave(eventargs)
        Me.mButtonState = ButtonState.Normal
        If mrectTitleBar.Contains(Me.PointToClient(MousePosition)) Then Me.Invalidate(mrectTitleBar)
    End Sub

    Private mblnLastWithin As Boolean?
    Protected Overrides Sub OnMouseMove(ByVal mevent As MouseEventArgs)
        MyBase.OnMouseMove(mevent)
        If Me.IsCustomTitleBarToBeDisplayed Then
            ' Only moves strictly inside the bar, not on its x = 0 or y = 0 edges, update the
            ' button state.
            If mevent.X < Me.Width And mevent.Y < miTitleBarHeight And mevent.X > 0 And mevent.Y > 0 Then
                Me.mButtonState = If(mevent.Button = Windows.Forms.MouseButtons.None, ButtonState.Over, ButtonState.Down)
                Dim blnWithin As Boolean = False
                If mrectMinimize.Contains(mevent.Location) OrElse mrectMaxRest.Contains(mevent.Location) OrElse mrectClose.Contains(mevent.Location) Then blnWithin = True
                ' Repaints only when the cursor crosses into or out of the button area, not on
                ' every move. The first move always repaints because the flag starts unset.
                If mblnLastWithin.HasValue = False OrElse mblnLastWithin.Equals(blnWithin) = False Then
                    mblnLastWithin = blnWithin
                    Me.Invalidate(mrectTitleBar)
                End If
            End If
            If Me IsNot Nothing Then
                ' Drags only while the mouse is captured and the press started in the title bar
                ' outside the button strip. The new location is the cursor's screen position less
                ' the press offset, which keeps the grabbed point under the cursor when the client
                ' area starts at the form's corner, as with no border.
                If Me.Capture AndAlso mrectTitleBar.Contains(moDragPoint) AndAlso Not mrectButtons.Contains(moDragPoint) Then
                    Dim iDif As Point = New Point(MousePosition.X - moDragPoint.X, MousePosition.Y - moDragPoint.Y)
                    Me.SetDesktopLocation(iDif.X, iDif.Y)
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If Me.IsCustomTitleBarToBeDisplayed Then
            If Me IsNot Nothing Then
                Dim screen As Point = Me.PointToClient(MousePosition)
                Dim blnClickHandled As Boolean = False
                If mrectTitleBar.Contains(screen) Then
                    ' Maximizing needs MaximizeBox but restoring does not; a minimized form is
                    ' left as it is.
                    If Me.WindowState = FormWindowState.Normal AndAlso MaximizeBox Then
                        Me.WindowState = FormWindowState.Maximized
                    ElseIf Me.WindowState = FormWindowState.Maximized Then
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal mevent As MouseEventArgs)
        MyBase.OnMouseUp(mevent)
        If Me.IsCustomTitleBarToBeDisplayed Then
            Me.mButtonState = ButtonState.Over
            If Me IsNot Nothing Then
                Dim screen As Point = Me.PointToClient(MousePosition)
                Dim closed As Boolean = False
                ' A button acts only when both press and release fell inside it, so sliding off a
                ' button before release cancels it.
                Select Case True
                    Case mrectMinimize.Contains(screen) AndAlso mrectMinimize.Contains(moDragPoint)
                        If MinimizeBox Then Me.WindowState = FormWindowState.Minimized

                    Case mrectMaxRest.Contains(screen) AndAlso mrectMaxRest.Contains(moDragPoint)
                        If MaximizeBox Then
                            If Me.WindowState = FormWindowState.Maximized Then
                                Me.WindowState = FormWindowState.Normal
                            ElseIf Me.WindowState = FormWindowState.Normal Then
                                Me.WindowState = FormWindowState.Maximized
                            End If
                        End If

                    Case mrectClose.Contains(screen) AndAlso mrectClose.Contains(moDragPoint)
                        closed = True
                        Me.Close()

                End Select
                ' Capture is left untouched after Close.
                If closed = False Then Me.Capture = False
                If mrectTitleBar.Contains(screen) Then Me.Invalidate(mrectTitleBar)
            End If
        End If
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Return MyBase.CreateParams
        End Get
    End Property

    Private mblnHasSysMenu As Boolean? = Nothing
    Private mblnHasShiftMenu As Boolean = False
    ''' <summary>
    ''' Adds the system-menu style only when it is not already marked as added. mblnHasSysMenu pairs
    ''' it with RemoveSysMenu.
    ''' </summary>
    Private Sub AddSysMenu()
        Try
            If mblnDisposed = False Then
                If mblnHasSysMenu.HasValue = False OrElse mblnHasSysMenu.Value = False Then
                    mblnHasSysMenu = True
                    ' Restore the system menu functionality to the control
                    Dim style As Integer = GetWindowLong(Me.Handle, GWL_STYLE)
                    style = style Or WS_SYSMENU

                    SetWindowLong(Me.Handle, GWL_STYLE, style)

                    ' The Center Window item is inserted only once per form, at menu position 5,
                    ' however often the style is toggled. Its text comes from the resources.
                    If mblnHasShiftMenu = False Then
                        mblnHasShiftMenu = True
                        hSysMenu = GetSystemMenu(Me.Handle, False)
                        InsertMenu(hSysMenu, 5, MF_BYPOSITION, New IntPtr(CENTERMENU), ResourceManager.GetResourceString(Me.GetType, "Center Window"))
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceError, $"frmTheme::AddSysMenu Error:{ex.ToString}")
        End Try
    End Sub

    Private Sub RemoveSysMenu()
        Try
            If mblnDisposed = False Then
                ' Nothing is removed until AddSysMenu has added the style, so a window that never
                ' got it keeps its original style bits.
                If mblnHasSysMenu.HasValue AndAlso mblnHasSysMenu.Value Then
                    mblnHasSysMenu = False
                    Dim style As Integer = GetWindowLong(Me.Handle, GWL_STYLE)
                    style = style And Not WS_SYSMENU
                    SetWindowLong(Me.Handle, GWL_STYLE, style)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceError, $"frmTheme::RemoveSysMenu Error:{ex.ToString}")
        End Try
    End Sub

    ''' <summary>
    ''' Empty overridable implementations of ISettings; derived forms can supply their own.
    ''' </summary>
    Public Overridable Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings

    End Sub

    Public Overridable Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings

    End Sub
#End Region
End Class
