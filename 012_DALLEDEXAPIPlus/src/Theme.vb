' Keeps one shared theme object that holds a ThemeStyles and a ThemeConfig, which other code reads
' through Theme.Instance. UpdateStyles and UpdateConfig use reflection to copy values from another
' object into those two. They copy only writable properties that carry a given attribute, and they
' always write into the shared instance. RaiseThemeChanged tells subscribers, such as ThemeCombo,
' to read the colors again. CustomRenderStyleProperty is a grid cell paint routine: it reads
' optional style properties from the cell's value by reflection, then paints a split background, a
' border and aligned text.
#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports DALLEDEX.T4Grid

#End Region

Public Class Theme

#Region "Events"

    Public Delegate Sub ThemeChangedEventHandler(sendsender As Object, e As EventArgs)

    ''' <summary>
    ''' Handlers always receive the shared Instance as sender, whichever object raised the event.
    ''' </summary>
    Public Event ThemeChanged As ThemeChangedEventHandler

    Public Sub RaiseThemeChanged()
        RaiseEvent ThemeChanged(Instance, EventArgs.Empty)
    End Sub

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Assigned once by the shared constructor; the constructor is private, so this is the only
    ''' Theme object.
    ''' </summary>
    Public Shared ReadOnly Instance As Theme

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The runtime runs this before any shared member is first used, so Instance is set before
    ''' anyone can read it.
    ''' </summary>
    Shared Sub New()
        Instance = New Theme()
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reading Instance runs the shared constructor first, so this is True once type initialization
    ''' has completed.
    ''' </summary>
    Public Shared ReadOnly Property HasInstance As Boolean
        Get
            Return Not Instance Is Nothing
        End Get
    End Property

#End Region

#Region " Styles "

    Private moStyles As New ThemeStyles

    Public ReadOnly Property Styles() As ThemeStyles
        Get
            Return moStyles
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when existing is Nothing. Only properties marked with PropertyConfigAttribute
    ''' (inherited attributes count) and having a setter are copied. The others keep their current
    ''' values. Values are assigned as they are, so reference-type values end up shared by both
    ''' objects.
    ''' </summary>
    Public Sub UpdateStyles(existing As ThemeStyles)
        If Not existing Is Nothing Then
            Dim loProperties() As System.Reflection.PropertyInfo = existing.GetType().GetProperties()
            For Each loProperty In loProperties
                Dim loAttributes() As Object = loProperty.GetCustomAttributes(GetType(DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute), True)
                If loAttributes.Length > 0 Then
                    If loProperty.CanWrite Then
                        loProperty.SetValue(Theme.Instance.Styles, loProperty.GetValue(existing, Nothing))
                    End If
                End If
            Next
        End If
    End Sub

#End Region

#Region " Config "

    Private moConfig As New ThemeConfig

    Public ReadOnly Property Config() As ThemeConfig
        Get
            Return moConfig
        End Get
    End Property

    ''' <summary>
    ''' Classic means no theme name: Nothing, "" or only whitespace give True, and "Dark" gives
    ''' False.
    ''' </summary>
    Public Function IsClassicTheme() As Boolean
        Return String.IsNullOrWhiteSpace(Config.ThemeName)
    End Function

    ''' <summary>
    ''' Same copy as UpdateStyles, but it filters on ThemeDefaultValueAttribute. For ThemeConfig
    ''' that selects ThemeName, ShowCustomTitleBar, FrontendImages and NewWindowSubMenus. ObjectId
    ''' and the other members without the attribute are skipped.
    ''' </summary>
    Public Sub UpdateConfig(existing As ThemeConfig)
        If Not existing Is Nothing Then
            Dim loProperties() As System.Reflection.PropertyInfo = existing.GetType().GetProperties()
            For Each loProperty In loProperties
                Dim loAttributes() As Object = loProperty.GetCustomAttributes(GetType(DALLEDEX.T4Grid.Configuration.ThemeDefaultValueAttribute), True)
                If loAttributes.Length > 0 Then
                    If loProperty.CanWrite Then
                        loProperty.SetValue(Theme.Instance.Config, loProperty.GetValue(existing, Nothing))
                    End If
                End If
            Next
        End If
    End Sub

#End Region

#Region " Custom Styling Methods "

    ''' <summary>
    ''' Returns Nothing (the default of T) if the object is Nothing, the name is empty, or the
    ''' property is missing. It also returns Nothing if the property type is neither T itself nor
    ''' the value type wrapped by a Nullable T. Example: T = Color? and a property of type Color
    ''' returns the color, while a String property returns Nothing.
    ''' </summary>
    Private Shared Function GetStylePropertyValue(Of T)(oObject As Object, psPropertyName As String) As T
        Dim loRetVal As T
        If oObject IsNot Nothing AndAlso Not String.IsNullOrEmpty(psPropertyName) Then
            Dim loProperty As System.Reflection.PropertyInfo = oObject.GetType().GetProperty(psPropertyName)
            If loProperty IsNot Nothing Then
                Dim loType As Type = GetType(T)
                If loType.Equals(loProperty.PropertyType) Then
                    loRetVal = loProperty.GetValue(oObject)

                ElseIf loProperty.PropertyType.IsValueType Then
                    ' A non-generic T with a value-type property that did not match falls through
                    ' here, and loRetVal keeps its default.
                    If loType.IsGenericType Then
                        Dim loInnerType As Type = Nullable.GetUnderlyingType(loType)
                        If loInnerType IsNot Nothing AndAlso loInnerType.Equals(loProperty.PropertyType) Then
                            loRetVal = loProperty.GetValue(oObject)
                        Else
                            'if T is nullable and doesn't match the underlying type what are we doing here
                            loRetVal = Nothing
                        End If
                    End If
                Else
                    loRetVal = Nothing
                End If
            End If
        End If
        Return loRetVal
    End Function

    ''' <summary>
    ''' This draws the grid cell with the necessary background color permutations while also honoring
    ''' all the built in T4 custom settings such as font size, format, etc.
    ''' </summary>
    Public Shared Sub CustomRenderStyleProperty(e As CustomDrawGridCellEventArgs)
        ' The standard background goes down first so the custom fills below are painted over it.
        e.DrawCellBackground()

        ' loRect is the cell inset by 2 px on each side. loTopRect is its left half. For a cell
        ' 100 px wide, loRect is 96 px and loTopRect is 100/2 - 4 = 46 px wide.
        Dim loRect As New Rectangle(e.BoundingRect.X + 2, e.BoundingRect.Y + 2, e.BoundingRect.Width - 4, e.BoundingRect.Height - 4)
        Dim loTopRect As New Rectangle(e.BoundingRect.X + 2, e.BoundingRect.Y + 2, CInt(e.BoundingRect.Width / 2) - 4, e.BoundingRect.Height - 4)

        ' Every style value comes from the object in this cell's row data, so any object exposing
        ' these property names can style its own cell.
        Dim nUpperColor As Color? = GetStylePropertyValue(Of Color?)(e.Row.RowData(e.Column.DataIndex), "BackColor")
        Dim nLowerColor As Color? = GetStylePropertyValue(Of Color?)(e.Row.RowData(e.Column.DataIndex), "AlternateBackColor")

        Dim nBorderColor As Color? = GetStylePropertyValue(Of Color?)(e.Row.RowData(e.Column.DataIndex), "BorderColor")
        Dim nFontColor As Color? = GetStylePropertyValue(Of Color?)(e.Row.RowData(e.Column.DataIndex), "FontColor")
        Dim nAlignmentStyle As TextAlignment? = GetStylePropertyValue(Of TextAlignment?)(e.Row.RowData(e.Column.DataIndex), "AlignmentStyle")
        Dim nFontSize As Integer? = GetStylePropertyValue(Of Integer?)(e.Row.RowData(e.Column.DataIndex), "FontSize")
        Dim nFontStyle As FontStyle? = GetStylePropertyValue(Of FontStyle?)(e.Row.RowData(e.Column.DataIndex), "FontStyle")

        ' BackColor fills the whole inset area and AlternateBackColor then covers the left half,
        ' which gives a two-color swatch. The border is drawn after both fills so it stays
        ' visible.
        If nUpperColor.HasValue Then
            Using usb As New SolidBrush(nUpperColor)
                e.Graphics.FillRectangle(usb, loRect)
            End Using
        End If
        If nLowerColor.HasValue Then
            Using usb As New SolidBrush(nLowerColor)
                e.Graphics.FillRectangle(usb, loTopRect)
            End Using
        End If
        If nBorderColor.HasValue Then
            Using usp As New Pen(nBorderColor)
                e.Graphics.DrawRectangle(usp, loRect)
            End Using
        End If


        ' Draw the text
        Dim loForeColor As Color = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        ' A FontColor on the cell object overrides the theme's flat display font color.
        If nFontColor.HasValue Then
            loForeColor = nFontColor
        End If

        ' Without an AlignmentStyle, text is vertically centered and left aligned.
        Dim loVerticalAlign As StringAlignment = StringAlignment.Center
        Dim loHorizontalAlign As StringAlignment = StringAlignment.Near
        If nAlignmentStyle.HasValue Then
            Select Case nAlignmentStyle.Value
                Case TextAlignment.AlignBottomCenter, TextAlignment.AlignBottomLeft, TextAlignment.AlignBottomRight, TextAlignment.AlignBottomHorizontal
                    loVerticalAlign = StringAlignment.Far
                Case TextAlignment.AlignMiddleCenter, TextAlignment.AlignMiddleLeft, TextAlignment.AlignMiddleRight, TextAlignment.AlignMiddleHorizontal
                    loVerticalAlign = StringAlignment.Center
                Case TextAlignment.AlignTopCenter, TextAlignment.AlignTopLeft, TextAlignment.AlignTopRight, TextAlignment.AlignTopHorizontal
                    loVerticalAlign = StringAlignment.Near
            End Select

            ' The Horizontal variants share the left-alignment case, so they align the same way as
            ' the Left variants.
            Select Case nAlignmentStyle.Value
                Case TextAlignment.AlignMiddleCenter, TextAlignment.AlignTopCenter, TextAlignment.AlignBottomCenter
                    loHorizontalAlign = StringAlignment.Center
                Case TextAlignment.AlignMiddleLeft, TextAlignment.AlignMiddleHorizontal, TextAlignment.AlignTopLeft, TextAlignment.AlignTopHorizontal, TextAlignment.AlignBottomLeft, TextAlignment.AlignBottomHorizontal
                    loHorizontalAlign = StringAlignment.Near
                Case TextAlignment.AlignMiddleRight, TextAlignment.AlignTopRight, TextAlignment.AlignBottomRight
                    loHorizontalAlign = StringAlignment.Far
            End Select
        End If

        Dim lnFontSize As Single = e.Style.FontSize
        If nFontSize.HasValue Then
            lnFontSize = nFontSize.Value
        End If
        ' A zero size from the grid style falls back to 8, because a Font cannot be built with
        ' size 0.
        If lnFontSize = 0 Then
            lnFontSize = 8
        End If

        Dim loFontStyle As FontStyle = e.Style.FontStyle
        If nFontStyle.HasValue Then
            loFontStyle = nFontStyle.Value
        End If
        ' The formatted cell value is passed through ResourceManager.GetResourceString, keyed by
        ' the Theme type, before drawing.
        Dim lsDisplayText As String = ResourceManager.GetResourceString(Instance.GetType(), e.FormattedCellValue)
        ' The text stays on one line, is neither wrapped nor trimmed, and is not clipped to
        ' loRect.
        Dim loFlags As StringFormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.FitBlackBox Or StringFormatFlags.NoClip Or StringFormatFlags.LineLimit
        Using nsf As New StringFormat(loFlags)
            Using sb As New SolidBrush(loForeColor)
                Using lf As New Font(e.Style.FontFamily, lnFontSize, loFontStyle)
                    nsf.Trimming = StringTrimming.None
                    nsf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
                    nsf.LineAlignment = loVerticalAlign
                    nsf.Alignment = loHorizontalAlign
                    e.Graphics.DrawString(lsDisplayText, lf, sb, loRect, nsf)
                End Using
            End Using
        End Using

        ' The cell border is drawn last, over the custom fills. Handled is set so the grid treats
        ' this cell as already drawn.
        e.DrawCellBorder()
        e.Handled = True
    End Sub

#End Region

End Class
