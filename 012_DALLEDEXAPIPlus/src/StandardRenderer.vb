''' <summary>
''' Paints tool strips, menus and their items in flat colours from the application theme instead of
''' the stock ToolStripRenderer look. Colours live in instance fields that UpdateStyle refreshes
''' from Theme.Instance at construction, on each ThemeChanged event and when a style flag changes.
''' The paint overrides read those fields through GetBackgroundColor, GetForeColor and
''' GetBorderColor, which also apply per-item overrides from items that implement
''' IToolStripItemThemeable. Four shared presets (default, borderless labels, borderless labels plus
''' drop-down buttons, and transparent back) are built on first request and then reused by every
''' caller. Each item kind gets a fill, an optional image or glyph, and usually a one-pixel border
''' drawn last so it sits on top.
''' </summary>
Public Class StandardRenderer
    Inherits ToolStripRenderer

    ''' <summary>
    ''' Base colours that subclasses may read. UpdateStyle overwrites these defaults from the theme
    ''' unless OverrideGlobalFlatStyle is set, so the values written here only last while the flag
    ''' is on.
    ''' </summary>
    Protected moBackColor As Color = SystemColors.Control
    Protected moForeColor As Color = SystemColors.ControlText
    Protected moForeColorChecked As Color = SystemColors.ControlText
    Protected moForeColorDisabled As Color = SystemColors.ControlText
    Private moDropDownBackColor As Color = SystemColors.Control

    ''' <summary>
    ''' State colours for pressed, hovered and checked items, plus the separator and border colours.
    ''' They are replaced from the theme the same way as the base colours above.
    ''' </summary>
    Private moDownBackColor As Color = Color.FromArgb(133, 146, 181)
    Private moOverBackColor As Color = Color.FromArgb(182, 189, 210)
    Private moCheckedBackcolor As Color = Color.FromArgb(221, 221, 248)
    Private moSeperatorBackcolor As Color = Color.DarkGray
    Private moCheckedBorderColor As Color = Color.DarkBlue
    Private moBorderColor As Color = Color.FromArgb(128, 128, 128)
    ''' <summary>
    ''' Lazily built presets, one per factory method below. Each one is a single instance shared by
    ''' every strip that asks for it.
    ''' </summary>
    Private Shared moRenderer As StandardRenderer
    Private Shared moBorderlessLabelRenderer As StandardRenderer
    Private Shared BorderlessDropDownRenderer As StandardRenderer
    Private Shared moTransparentRenderer As StandardRenderer
    Private msName As String = ""
    ''' <summary>
    ''' UpdateStyle runs before any paint, so a new instance starts with theme colours. The
    ''' subscription then keeps the instance in step with later theme switches.
    ''' </summary>
    Public Sub New()
        Me.UpdateStyle()
        AddHandler Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
    End Sub
    ''' <summary>
    ''' Returns the shared plain preset and creates it on first call. Every later call returns the
    ''' same object, so changing its flags or colours affects every strip that uses it.
    ''' </summary>
    Public Shared Function DefaultRenderer() As StandardRenderer
        If moRenderer Is Nothing Then
            moRenderer = New StandardRenderer
            moRenderer.Name = "moRenderer"
            moRenderer.UpdateStyle()
        End If
        Return moRenderer
    End Function
    ''' <summary>
    ''' Shared preset for labels drawn without a border. Both OnRenderLabelBackground and
    ''' OnRenderItemImage read HideLabelBorders to skip the label outline.
    ''' </summary>
    Public Shared Function DefaultBorderlessLabelRenderer() As StandardRenderer
        If moBorderlessLabelRenderer Is Nothing Then
            moBorderlessLabelRenderer = New StandardRenderer
            moBorderlessLabelRenderer.Name = "moBorderlessLabelRenderer"
            moBorderlessLabelRenderer.HideLabelBorders = True
            moBorderlessLabelRenderer.UpdateStyle()
        End If
        Return moBorderlessLabelRenderer
    End Function

    ''' <summary>
    ''' Shared preset that hides both label borders and drop-down button borders. The divider line
    ''' and arrow of a drop-down button are still drawn.
    ''' </summary>
    Public Shared Function DefaultBorderlessDropDownRenderer() As StandardRenderer
        If BorderlessDropDownRenderer Is Nothing Then
            BorderlessDropDownRenderer = New StandardRenderer
            BorderlessDropDownRenderer.Name = "BorderlessDropDownRenderer"
            BorderlessDropDownRenderer.HideLabelBorders = True
            BorderlessDropDownRenderer.HideDropDownButtonBorders = True
            BorderlessDropDownRenderer.UpdateStyle()
        End If
        Return BorderlessDropDownRenderer
    End Function
    ''' <summary>
    ''' Shared preset whose strip background stays transparent through theme changes, because
    ''' UpdateStyle only copies the theme back colour when the current one is not Transparent.
    ''' </summary>
    Public Shared Function DefaultTransparentRenderer() As StandardRenderer
        If moTransparentRenderer Is Nothing Then
            moTransparentRenderer = New StandardRenderer
            moTransparentRenderer.Name = "moTransparentRenderer"
            ' This must be set before the UpdateStyle call below. The constructor's earlier
            ' UpdateStyle already wrote the theme colour, and only the Transparent check keeps
            ' this value from then on.
            moTransparentRenderer.BackColor = Color.Transparent
            moTransparentRenderer.UpdateStyle()
        End If
        Return moTransparentRenderer
    End Function
    Public Property Name As String
        Get
            Return msName
        End Get
        Set(value As String)
            msName = value
        End Set
    End Property
    ''' <summary>
    ''' Runs on every Theme.Instance.ThemeChanged, so every live instance, including the shared
    ''' presets, re-reads its colours.
    ''' </summary>
    Private Sub OnThemeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateStyle()
    End Sub

    Private mblnOverrideGlobalFlatStyle As Boolean = False

    ''' <summary>
    ''' When True, UpdateStyle stops copying theme colours and keeps whatever the fields hold, so a
    ''' caller can set BackColor or ForeColor without a theme change undoing it.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            UpdateStyle()
        End Set
    End Property

    Private mblnHideLabelBorders As Boolean = False

    ''' <summary>
    ''' Read at paint time by the label and image renderers. The setter also restyles, although the
    ''' colours do not depend on this flag.
    ''' </summary>
    Property HideLabelBorders As Boolean
        Get
            Return mblnHideLabelBorders
        End Get
        Set(value As Boolean)
            mblnHideLabelBorders = value
            UpdateStyle()
        End Set
    End Property

    ''' <summary>
    ''' Copies the theme's flat-style colours into the fields. Errors are traced rather than thrown,
    ''' because this runs from the constructor and from event handlers. On failure, fields already
    ''' copied keep their new values and the rest keep their old ones.
    ''' </summary>
    Private Sub UpdateStyle()
        Try
            If Not OverrideGlobalFlatStyle Then
                ' A Transparent back colour is kept so the transparent preset survives theme
                ' changes. Every other colour is refreshed unconditionally.
                If moBackColor <> Color.Transparent Then moBackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                moDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                moOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                moBorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                moCheckedBackcolor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
                moForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                moForeColorChecked = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
                moDropDownBackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                moSeperatorBackcolor = Theme.Instance.Styles.SplitterDisplay.BackColor
                moForeColorDisabled = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
            End If
            ' Runs even with the override flag set. After a successful update the checked border
            ' and the normal border are therefore the same colour.
            moCheckedBorderColor = moBorderColor
        Catch ex As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("StandardRenderer::UpdateStyle Error:{0}", ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Plain field accessors with no restyle. Unless OverrideGlobalFlatStyle is set, the next
    ''' UpdateStyle replaces a value set here, except that a Transparent BackColor is kept.
    ''' </summary>
    Public Property BackColor As Color
        Get
            Return moBackColor
        End Get
        Set(value As Color)
            moBackColor = value
        End Set
    End Property
    Public Property ForeColor As Color
        Get
            Return moForeColor
        End Get
        Set(value As Color)
            moForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' The base paints first, then the whole affected area is filled. With a Transparent colour the
    ''' fill leaves the base painting visible.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBackground(e As System.Windows.Forms.ToolStripRenderEventArgs)
        MyBase.OnRenderToolStripBackground(e)
        Using Brush As New SolidBrush(moBackColor)
            e.Graphics.FillRectangle(Brush, e.AffectedBounds)
        End Using
    End Sub
    ''' <summary>
    ''' Fills the separator's content rectangle as a solid bar in the splitter colour, on top of
    ''' whatever the base drew.
    ''' </summary>
    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        MyBase.OnRenderSeparator(e)
        Using Brush As New SolidBrush(moSeperatorBackcolor)
            e.Graphics.FillRectangle(Brush, e.Item.ContentRectangle)
        End Using
    End Sub
    ''' <summary>
    ''' Paints a split button with the main part on the left, a divider 13 pixels from the right
    ''' edge, and a downward triangle in the right-hand part.
    ''' </summary>
    Protected Overrides Sub OnRenderSplitButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
        MyBase.OnRenderSplitButtonBackground(e)
        ' A themeable item's BackColorDynamic replaces the renderer colours. The pressed, hover
        ' and checked shades are then derived from it by darkening by 20 and lightening by 20 and
        ' 40.
        Dim oUserOverride As IToolStripItemThemeable = TryCast(e.Item, IToolStripItemThemeable)
        Dim oBackColor As Color = Color.Empty
        If oUserOverride IsNot Nothing Then
            oBackColor = oUserOverride.BackColorDynamic
        End If
        Dim oButton As ToolStripSplitButton = TryCast(e.Item, ToolStripSplitButton)
        If oButton IsNot Nothing Then
            Dim oRect As Rectangle
            ' GDI+ DrawRectangle covers width+1 by height+1 pixels, so the border rectangle is one
            ' pixel smaller than the item. The fills use an inset rectangle starting at (1,1) so
            ' they do not overwrite the border.
            Dim oBorderRect As New Rectangle(0, 0, oButton.Bounds.Width - 1, oButton.Bounds.Height - 1)
            Dim oBackColorBrush As New SolidBrush(moBackColor)
            Dim oFontColor As Color = GetForeColor(e.Item)
            Dim oFontBrush As New SolidBrush(oFontColor)
            Dim oBkColor As Color = moBackColor
            Dim oBkDownColor As Color = moDownBackColor
            Dim oBkOverColor As Color = moOverBackColor
            Dim oBkCheckedColor As Color = moCheckedBackcolor
            If Not oBackColor.IsEmpty Then
                oBkColor = oBackColor
                oBkDownColor = Draw.Darken(oBackColor, 20)
                oBkOverColor = Draw.Lighten(oBackColor, 20)
                oBkCheckedColor = Draw.Lighten(oBackColor, 40)
            End If
            Dim oBorderThemeColor As New Pen(moBorderColor)
            ' A selected button switches its border to the checked border colour. The old pen is
            ' disposed first so that no GDI object leaks.
            If oButton.Selected Then
                oBorderThemeColor.Dispose()
                oBorderThemeColor = New Pen(moCheckedBorderColor)
                ' When the button is pressed, the whole inner area gets the hover colour and then
                ' the left part gets the pressed colour. For a 40-wide item the inner width is 38,
                ' which becomes 27 after subtracting 11. The right strip up to the divider keeps
                ' the hover shade.
                If oButton.ButtonPressed Then
                    oRect = New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
                    oBackColorBrush.Dispose()
                    oBackColorBrush = New SolidBrush(oBkOverColor)
                    e.Graphics.FillRectangle(oBackColorBrush, oRect)
                    oRect.Width = oRect.Width - 11
                    oBackColorBrush.Dispose()
                    oBackColorBrush = New SolidBrush(oBkDownColor)
                    e.Graphics.FillRectangle(oBackColorBrush, oRect)
                Else
                    oRect = New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
                    oBackColorBrush.Dispose()
                    oBackColorBrush = New SolidBrush(oBkOverColor)
                    e.Graphics.FillRectangle(oBackColorBrush, oRect)
                End If
            Else
                ' An unselected button gets only the plain back colour, or the item's dynamic
                ' colour when it has one.
                oRect = New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
                oBackColorBrush.Dispose()
                oBackColorBrush = New SolidBrush(oBkColor)
                e.Graphics.FillRectangle(oBackColorBrush, oRect)
            End If
            Dim oTri(2) As Point

            ' VB "/" divides as floating point and Int floors the result. For a height of 22 this
            ' gives Int(19/2) = Int(9.5) = 9.
            Dim nMiddle As Integer = Int((e.Item.Bounds.Height - 3) / 2)

            ' For width 40 and nMiddle 9, the points are (36,9), (31,9) and (33,12). That is a
            ' downward triangle with its base at y=9 and its tip three pixels lower.
            oTri(1) = New Point(e.Item.Bounds.Width - 4, nMiddle)
            oTri(2) = New Point(e.Item.Bounds.Width - 9, nMiddle)
            oTri(0) = New Point(e.Item.Bounds.Width - 7, nMiddle + 3)
            ' This vertical divider separates the button part from the arrow part. For width 40 it
            ' sits at x=27.
            Dim xTop = New Point(e.Item.Bounds.Width - 13, 0)
            Dim xBottom = New Point(e.Item.Bounds.Width - 13, e.Item.Bounds.Height)
            ' The border and divider are drawn after the fills and the triangle is drawn last, so
            ' neither fill covers them.
            e.Graphics.DrawRectangle(oBorderThemeColor, oBorderRect)
            e.Graphics.DrawLine(oBorderThemeColor, xTop, xBottom)
            e.Graphics.FillPolygon(oFontBrush, oTri)

            oBorderThemeColor.Dispose()
            oBackColorBrush.Dispose()
            oFontBrush.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws the theme image of a themeable, non-special item whose display style includes an
    ''' image. It returns True only if something was drawn, which tells OnRenderItemImage to skip
    ''' its own fallback.
    ''' </summary>
    Private Function DrawImage(graphics As Graphics, item As ToolStripItem) As Boolean
        Dim bImageDrawn As Boolean = False

        Dim oThemeableItem As IToolStripItemThemeable
        oThemeableItem = TryCast(item, IToolStripItemThemeable)

        ' Items with a SpecialButton set get a drawn glyph from OnRenderButtonBackground instead
        ' of an image. Plain ToolStripItems that are not themeable always return False here.
        If oThemeableItem IsNot Nothing AndAlso oThemeableItem.SpecialButton = SpecialButtonType.None Then
            Dim img As Image = Nothing
            If item.DisplayStyle = ToolStripItemDisplayStyle.Image OrElse item.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Then
                img = oThemeableItem.GetThemeImage
                If img IsNot Nothing Then
                    Dim rectImage As Rectangle = Draw.GetImageRect(img, oThemeableItem)

                    ' With AlwaysNoChange the image is drawn at its own pixel size from the
                    ' rectangle's origin. Any other scale mode stretches the image into the
                    ' computed rectangle.
                    If oThemeableItem.ScaleMode <> ImageScaleMode.AlwaysNoChange Then
                        graphics.DrawImage(img, rectImage)
                    Else
                        graphics.DrawImageUnscaled(img, rectImage)
                    End If
                    bImageDrawn = True
                End If
            End If
        End If
        Return bImageDrawn
    End Function
    ''' <summary>
    ''' Draws an item image, preferring the theme image, then e.Image fitted proportionally, then
    ''' the base renderer. A one-pixel border is added whenever the item has an image. Exceptions
    ''' are traced so that one bad image does not stop the strip from painting.
    ''' </summary>
    Protected Overrides Sub OnRenderItemImage(ByVal e As ToolStripItemImageRenderEventArgs)
        Try
            Dim oRect As New Rectangle(0, 0, e.Item.Bounds.Width - 1, e.Item.Bounds.Height - 1)
            Dim oBorderColor As Color = GetBorderColor(e.Item)

            If Not DrawImage(e.Graphics, e.Item) Then
                ' The base renderer handles the case where there is no image or the image has zero
                ' width or height. The OrElse short-circuit means e.Image is never read when it is
                ' Nothing.
                If Not (e.Image IsNot Nothing AndAlso e.Image.Width <> 0) OrElse e.Image.Height = 0 Then
                    MyBase.OnRenderItemImage(e)
                Else
                    ' The image is fitted proportionally into the item bounds, starting 2 pixels
                    ' from the left.
                    Dim oImageRect As Rectangle = Draw.GetProportionalRect(New Rectangle(2, 0, e.Item.Bounds.Width, e.Item.Bounds.Height), e.Image.Size, True)
                    e.Graphics.DrawImage(e.Image, oImageRect)
                End If
            End If

            ' add borders for images
            If e.Image IsNot Nothing Then
                ' Every item with an image gets a border, except a label on a renderer with
                ' HideLabelBorders set.
                Dim lbl As ToolStripLabel = TryCast(e.Item, ToolStripLabel)
                If lbl Is Nothing OrElse Not HideLabelBorders Then
                    Using oBorderPen As New Pen(oBorderColor)
                        e.Graphics.DrawRectangle(oBorderPen, oRect)
                    End Using
                End If
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("StandardRenderer::OnRenderItemImage Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a ToolStripButton with its state colour, draws a special glyph if one is configured,
    ''' then draws the border last so it stays on top. Items that are not ToolStripButtons get only
    ''' the base painting.
    ''' </summary>
    Protected Overrides Sub OnRenderButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
        MyBase.OnRenderButtonBackground(e)
        Dim oButton As ToolStripButton = Nothing

        oButton = TryCast(e.Item, ToolStripButton)
        Dim oUserOverride As IToolStripItemThemeable = TryCast(e.Item, IToolStripItemThemeable)

        If oButton IsNot Nothing Then
            Dim oRect As New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
            Dim oBorderRect As New Rectangle(0, 0, oButton.Bounds.Width - 1, oButton.Bounds.Height - 1)

            Dim oItemBackgroundColor As Color = GetBackgroundColor(e.Item)
            Dim oItemForeColor As Color = GetForeColor(e.Item)
            Dim oItemBorderColor As Color = GetBorderColor(e.Item)
            Using oBrush As New SolidBrush(oItemBackgroundColor)
                Using oPen As New Pen(oItemBorderColor)
                    Using oFontPen As New Pen(oItemForeColor)

                        e.Graphics.FillRectangle(oBrush, oRect)

                        ' ApplySpecialButton returns True only for themeable items, so
                        ' oUserOverride is not Nothing when it is used here.
                        If ApplySpecialButton(e.Item) Then
                            Draw.DrawSpecialButton(e.Graphics, oUserOverride.SpecialButton, oItemForeColor, oItemBackgroundColor, oItemBorderColor, e.Item.ContentRectangle)
                        End If
                        e.Graphics.DrawRectangle(oPen, oBorderRect)

                    End Using
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Picks an item's border colour. The overmenuonly mode is used by menu items. In that mode an
    ''' unselected item returns the renderer back colour, so its border blends into an unhighlighted
    ''' background. A selected item uses the border colour, or the checked border colour while
    ''' pressed. A Nothing item returns the back colour.
    ''' </summary>
    Private Function GetBorderColor(ByVal item As ToolStripItem, Optional overmenuonly As Boolean = False) As Color
        Dim oBkColor As Color = moBackColor
        If item IsNot Nothing Then
            If overmenuonly = True Then
                If item.Selected Then
                    If item.Pressed Then
                        oBkColor = moCheckedBorderColor
                    Else
                        oBkColor = moBorderColor
                    End If
                End If
            Else
                ' In the default mode, a checked ToolStripButton uses the checked border colour
                ' and everything else uses the normal border colour.
                oBkColor = moBorderColor
                Dim button As ToolStripButton = TryCast(item, ToolStripButton)

                If button IsNot Nothing Then
                    If button.Checked Then
                        oBkColor = moCheckedBorderColor
                    End If
                End If
            End If
        End If
        Return oBkColor
    End Function
    ''' <summary>
    ''' Picks the text and glyph colour with this precedence: disabled colour first; then a
    ''' themeable item's ForeColorThemeOverride if not empty; then the checked colour for a checked
    ''' themeable item; otherwise the normal fore colour. A Nothing item gets the normal fore
    ''' colour.
    ''' </summary>
    Private Function GetForeColor(item As ToolStripItem) As Color
        Dim oForeColor As Color = moForeColor
        If item IsNot Nothing Then
            If item.Enabled Then
                Dim oUserOverride As IToolStripItemThemeable = TryCast(item, IToolStripItemThemeable)
                If oUserOverride IsNot Nothing Then
                    If Not oUserOverride.ForeColorThemeOverride.IsEmpty Then
                        oForeColor = oUserOverride.ForeColorThemeOverride
                    Else
                        If oUserOverride.Checked Then
                            oForeColor = moForeColorChecked
                        Else
                            oForeColor = moForeColor
                        End If
                    End If
                Else
                    oForeColor = moForeColor
                End If
                Dim oBackColor As Color = GetBackgroundColor(item)
            Else
                oForeColor = moForeColorDisabled
            End If

        End If
        Return oForeColor
    End Function
    ''' <summary>
    ''' Picks an item's fill colour from its state. Selected and pressed gives the pressed colour.
    ''' Selected with the cursor over it gives the hover colour. A checked ToolStripButton gives the
    ''' checked colour. Otherwise the item's BackColorThemeOverride is used, or failing that the
    ''' base colour. A Nothing item gets the renderer back colour.
    ''' </summary>
    Private Function GetBackgroundColor(ByVal item As ToolStripItem) As Color
        Dim oBackColor As Color = moBackColor
        If item IsNot Nothing Then

            ' Item.Bounds is relative to the parent strip, so the screen cursor is converted to
            ' the parent's client coordinates before the Contains test below. A selected item
            ' whose cursor has left it, for example during keyboard navigation, therefore keeps
            ' its resting colour.
            Dim oCursorPosition As Point = Cursor.Position
            oCursorPosition = item.GetCurrentParent.PointToClient(oCursorPosition)

            Dim oBkColor As Color = moBackColor
            Dim oBkOverColor As Color = moOverBackColor
            Dim oBkDownColor As Color = moDownBackColor
            Dim oBkCheckedColor As Color = moCheckedBackcolor

            Dim oUserOverride As IToolStripItemThemeable = TryCast(item, IToolStripItemThemeable)

            ' A non-empty BackColorDynamic replaces all four base shades. Here hover darkens by 20
            ' and pressed lightens by 20.
            If oUserOverride IsNot Nothing AndAlso Not oUserOverride.BackColorDynamic.IsEmpty Then
                oBkColor = oUserOverride.BackColorDynamic
                oBkOverColor = Draw.Darken(oUserOverride.BackColorDynamic, 20)
                oBkDownColor = Draw.Lighten(oUserOverride.BackColorDynamic, 20)
                oBkCheckedColor = Draw.Lighten(oUserOverride.BackColorDynamic, 40)
            End If

            ' Pressed is checked before hover, so holding the mouse down shows the pressed shade
            ' even while the cursor is inside the item.
            If item.Selected Then
                If item.Pressed Then
                    oBackColor = oBkDownColor
                Else
                    If item.Bounds.Contains(oCursorPosition) Then
                        oBackColor = oBkOverColor
                    Else
                        If oUserOverride IsNot Nothing AndAlso Not oUserOverride.BackColorThemeOverride.IsEmpty Then
                            oBackColor = oUserOverride.BackColorThemeOverride
                        Else
                            oBackColor = oBkColor
                        End If
                    End If
                End If
            Else
                ' Only ToolStripButton has a Checked state here. Other item types go straight to
                ' the override or base colour.
                Dim button As ToolStripButton = TryCast(item, ToolStripButton)
                If button IsNot Nothing AndAlso button.Checked Then
                    oBackColor = oBkCheckedColor
                Else
                    If oUserOverride IsNot Nothing AndAlso Not oUserOverride.BackColorThemeOverride.IsEmpty Then
                        oBackColor = oUserOverride.BackColorThemeOverride
                    Else
                        oBackColor = oBkColor
                    End If
                End If
            End If
        End If
        Return oBackColor
    End Function

    ''' <summary>
    ''' Paints a menu item: its opaque background, then its theme image, then a border and, for
    ''' items with children, a submenu arrow. Border and arrow only show clearly while the item is
    ''' selected, because of the overmenuonly border colour.
    ''' </summary>
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        MyBase.OnRenderMenuItemBackground(e)
        Dim oMenuItem As ToolStripMenuItem = Nothing

        oMenuItem = TryCast(e.Item, ToolStripMenuItem)
        If oMenuItem IsNot Nothing Then
            Dim oRect As New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
            Dim oBorderRect As New Rectangle(0, 0, oMenuItem.Bounds.Width - 1, oMenuItem.Bounds.Height - 1)
            Dim oItemBackgroundColor As Color = GetBackgroundColor(e.Item)
            ' Menu items are painted opaque, so the transparent preset uses the theme's opaque back
            ' colour here.
            If oItemBackgroundColor = Color.Transparent Then
                oItemBackgroundColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            End If
            ' The True argument selects the menu mode of GetBorderColor, which returns the
            ' renderer back colour for unselected items.
            Dim oItemBorderColor As Color = GetBorderColor(e.Item, True)
            ' Order matters: clearing wipes the item area, then the image is drawn, then the
            ' border and arrow go on top.
            ' Filled, not cleared: under Mono an item paints on its strip's whole surface, which Clear wiped (the items above lost their text).
            Using oBackBrush As New SolidBrush(oItemBackgroundColor)
                e.Graphics.FillRectangle(oBackBrush, New Rectangle(Point.Empty, e.Item.Size))
            End Using
            DrawImage(e.Graphics, e.Item)
            Using oBorderPen As New Pen(oItemBorderColor)
                Using oBrush As New SolidBrush(oItemBorderColor)
                    e.Graphics.DrawRectangle(oBorderPen, oBorderRect)
                    ' Only items with drop-down children get the arrow. It is drawn in a
                    ' 15-pixel-wide box starting 16 pixels from the right edge, in the border
                    ' colour.
                    If oMenuItem.DropDownItems.Count > 0 Then
                        Dim oArrowRect As New Rectangle(oMenuItem.Bounds.Width - 16, 0, 15, oMenuItem.Bounds.Height - 1)
                        Draw.DrawSpecialSymbol(e.Graphics, SpecialButtonType.Arrow, oItemBorderColor, oItemBorderColor, oArrowRect)
                    End If
                End Using
            End Using
        End If

    End Sub

#Region "Label Render"

    ''' <summary>
    ''' Fills a label with its state colour inside a one-pixel inset. The outer border is drawn only
    ''' when HideLabelBorders is False.
    ''' </summary>
    Protected Overrides Sub OnRenderLabelBackground(ByVal e As ToolStripItemRenderEventArgs)
        MyBase.OnRenderLabelBackground(e)
        Dim oLabel As ToolStripLabel = Nothing

        oLabel = TryCast(e.Item, ToolStripLabel)
        If oLabel IsNot Nothing Then
            Dim oRect As New Rectangle(1, 1, oLabel.Width - 2, oLabel.Height - 2)
            Dim oItemBackgroundColor As Color = GetBackgroundColor(e.Item)

            Using oBrush As New SolidBrush(oItemBackgroundColor)
                e.Graphics.FillRectangle(oBrush, oRect)
            End Using

            ' With borders hidden, the outer one-pixel ring is left as the base renderer painted
            ' it.
            If Not HideLabelBorders Then
                Dim oBorderRect As New Rectangle(0, 0, oLabel.Bounds.Width - 1, oLabel.Bounds.Height - 1)
                Dim oItemBorderColor As Color = GetBorderColor(e.Item)
                Using oBorderPen As New Pen(oItemBorderColor)
                    e.Graphics.DrawRectangle(oBorderPen, oBorderRect)
                End Using
            End If
        End If
    End Sub

#End Region

#Region "DropDownButton Render"

    ''' <summary>
    ''' Paints a drop-down button the same way as a split button, with a fill, a divider 13 pixels
    ''' from the right and a downward triangle. Here the colours come from the shared state helpers
    ''' rather than from a separate pressed/hover split.
    ''' </summary>
    Protected Overrides Sub OnRenderDropDownButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
        MyBase.OnRenderDropDownButtonBackground(e)
        Dim oDropDown As ToolStripDropDownButton = Nothing

        oDropDown = TryCast(e.Item, ToolStripDropDownButton)
        If oDropDown IsNot Nothing Then
            Dim oRect As New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
            Dim oBorderRect As New Rectangle(0, 0, oDropDown.Bounds.Width - 1, oDropDown.Bounds.Height - 1)

            Dim oItemForeColor As Color = GetForeColor(e.Item)
            Dim oItemBackgroundColor As Color = GetBackgroundColor(e.Item)
            Dim oItemBorderColor As Color = GetBorderColor(e.Item)
            Using oBrush As New SolidBrush(oItemBackgroundColor)
                Using oFontBrush As New SolidBrush(oItemForeColor)
                    Using oPen As New Pen(oItemBorderColor)

                        oRect = New Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2)
                        e.Graphics.FillRectangle(oBrush, oRect)

                        Dim oTri(2) As Point
                        ' Same geometry as the split button. For height 22 and width 40, nMiddle
                        ' is 9, the triangle is (36,9), (31,9), (33,12) and the divider is at
                        ' x=27.
                        Dim nMiddle As Integer = Int((e.Item.Bounds.Height - 3) / 2)
                        oTri(1) = New Point(e.Item.Bounds.Width - 4, nMiddle)
                        oTri(2) = New Point(e.Item.Bounds.Width - 9, nMiddle)
                        oTri(0) = New Point(e.Item.Bounds.Width - 7, nMiddle + 3)
                        Dim xTop = New Point(e.Item.Bounds.Width - 13, 0)
                        Dim xBottom = New Point(e.Item.Bounds.Width - 13, e.Item.Bounds.Height)
                        ' Only the outer border follows HideDropDownButtonBorders. The divider
                        ' line below is always drawn.
                        If Not HideDropDownButtonBorders Then
                            e.Graphics.DrawRectangle(oPen, oBorderRect)
                        End If
                        e.Graphics.DrawLine(oPen, xTop, xBottom)
                        e.Graphics.FillPolygon(oFontBrush, oTri)

                    End Using
                End Using
            End Using
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Backing field for a flag that is only read at paint time. Unlike the other two flags,
    ''' setting it does not call UpdateStyle.
    ''' </summary>
    Private moHideDropDownButtonBorders As Boolean = False
    Property HideDropDownButtonBorders As Boolean
        Get
            Return moHideDropDownButtonBorders
        End Get
        Set(value As Boolean)
            moHideDropDownButtonBorders = value
        End Set
    End Property

    ''' <summary>
    ''' Draws the check box area of a checked menu item: a fill in the checked colour, a border one
    ''' pixel smaller to account for GDI+ DrawRectangle's extra pixel, and then the check mark. The
    ''' base check painting is never called.
    ''' </summary>
    Protected Overrides Sub OnRenderItemCheck(ByVal e As ToolStripItemImageRenderEventArgs)
        Dim oRect As New Rectangle(e.ImageRectangle.X + 1, e.ImageRectangle.Y + 1, e.ImageRectangle.Width - 2, e.ImageRectangle.Height - 2)
        Dim oBorderRect As New Rectangle(e.ImageRectangle.X, e.ImageRectangle.Y, e.ImageRectangle.Width - 1, e.ImageRectangle.Height - 1)
        Dim oFontColor As Color = GetForeColor(e.Item)
        Dim oBorderThemeColor As Color = moBorderColor

        Using oBrush As New SolidBrush(moCheckedBackcolor)
            ' background 
            Using oPen As New Pen(oBorderThemeColor)
                Using oFontPen As New Pen(oFontColor, 1)
                    e.Graphics.FillRectangle(oBrush, oRect)
                    e.Graphics.DrawRectangle(oPen, oBorderRect)
                    ' The check mark is drawn last so it sits on top of the fill and border. The
                    ' item's Enabled state is passed in so a disabled item can be drawn
                    ' differently.
                    Draw.DrawCheck(e.Graphics, e.ImageRectangle, e.Item.Enabled)
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Only drop-down menus get an outline in the border colour. Since the base is not called,
    ''' every other strip is drawn with no border.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        Dim oDropMenu As ToolStripDropDownMenu = TryCast(e.ToolStrip, ToolStripDropDownMenu)
        If oDropMenu IsNot Nothing Then
            Dim oRect As Rectangle = New Rectangle(e.AffectedBounds.X, e.AffectedBounds.Y, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1)
            Using oBorderPen As New Pen(moBorderColor)
                e.Graphics.DrawRectangle(oBorderPen, oRect)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Replaces the base image-margin painting with a single flat colour. Graphics.Clear fills the
    ''' whole clip region it is given.
    ''' </summary>
    Protected Overrides Sub OnRenderImageMargin(ByVal e As ToolStripRenderEventArgs)
        e.Graphics.Clear(moBackColor)
    End Sub
    ''' <summary>
    ''' Left empty so that no stock arrows are drawn. Split buttons, drop-down buttons and menu
    ''' items draw their own triangles or arrows above.
    ''' </summary>
    Protected Overrides Sub OnRenderArrow(ByVal e As ToolStripArrowRenderEventArgs)
    End Sub

    ''' <summary>
    ''' Returns True for any themeable item whose SpecialButton is not the zero value. Non-themeable
    ''' items always return False.
    ''' </summary>
    Private Function ApplySpecialButton(oItem As ToolStripItem) As Boolean
        Dim bResult As Boolean = False

        Dim oThemeable As IToolStripItemThemeable = TryCast(oItem, IToolStripItemThemeable)
        If oThemeable IsNot Nothing AndAlso oThemeable.SpecialButton <> 0 Then
            bResult = True
        Else
            bResult = False
        End If

        Return bResult
    End Function
End Class
