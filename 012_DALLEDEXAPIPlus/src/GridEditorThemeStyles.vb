''' <summary>
''' Maps a client's ThemeStyles object into the grid's minimal interface
''' </summary>
Public Class GridEditorThemeStyles
    Implements T4Grid.IEditorThemeStyles
    ''' <summary>
    ''' The value is read through Styles on every call and never cached, so a change to the wrapped
    ''' ThemeStyles shows up on the grid's next read.
    ''' </summary>
    Public ReadOnly Property GridAppWorkspace As Color Implements T4Grid.IEditorThemeStyles.GridAppWorkspace
        Get
            Return Styles.GridAppWorkspace.BackColor
        End Get
    End Property
    ''' <summary>
    ''' The active and inactive border colors both read FlatStyleDisplay.BorderColor, so the grid
    ''' gets the same color in both states. Giving the active state its own color means reading a
    ''' different style here.
    ''' </summary>
    Public ReadOnly Property ButtonBorderColor As Color Implements T4Grid.IEditorThemeStyles.ButtonBorderColor
        Get
            Return Styles.FlatStyleDisplay.BorderColor
        End Get
    End Property
    Public ReadOnly Property ButtonBorderColorActive As Color Implements T4Grid.IEditorThemeStyles.ButtonBorderColorActive
        Get
            Return Styles.FlatStyleDisplay.BorderColor
        End Get
    End Property
    Public ReadOnly Property ButtonBackColor As Color Implements T4Grid.IEditorThemeStyles.ButtonBackColor
        Get
            Return Styles.FlatStyleDisplay.BackColor
        End Get
    End Property
    ''' <summary>
    ''' The normal, hover and pressed backgrounds come from three separate styles: FlatStyleDisplay,
    ''' FlatStyleOverDisplay and FlatStyleDownDisplay.
    ''' </summary>
    Public ReadOnly Property ButtonBackColorOver As Color Implements T4Grid.IEditorThemeStyles.ButtonBackColorOver
        Get
            Return Styles.FlatStyleOverDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property ButtonBackColorDown As Color Implements T4Grid.IEditorThemeStyles.ButtonBackColorDown
        Get
            Return Styles.FlatStyleDownDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property ButtonTextColor As Color Implements T4Grid.IEditorThemeStyles.ButtonTextColor
        Get
            Return Styles.FlatStyleDisplay.FontColor
        End Get
    End Property
    Public ReadOnly Property ButtonBackColorChecked As Color Implements T4Grid.IEditorThemeStyles.ButtonBackColorChecked
        Get
            Return Styles.FlatStyleCheckedDisplay.BackColor
        End Get
    End Property
    ''' <summary>
    ''' Only the checked background comes from FlatStyleCheckedDisplay. Checked text reuses the
    ''' unchecked FlatStyleDisplay font color.
    ''' </summary>
    Public ReadOnly Property ButtonTextColorChecked As Color Implements T4Grid.IEditorThemeStyles.ButtonTextColorChecked
        Get
            Return Styles.FlatStyleDisplay.FontColor
        End Get
    End Property
    ''' <summary>
    ''' The shadow color is borrowed from the disabled style's font color.
    ''' </summary>
    Public ReadOnly Property ButtonTextShadowColor As Color Implements T4Grid.IEditorThemeStyles.ButtonTextShadowColor
        Get
            Return Styles.FlatStyleDisabledDisplay.FontColor
        End Get
    End Property
    ''' <summary>
    ''' This flag is fixed at False whatever the wrapped styles contain.
    ''' </summary>
    Public ReadOnly Property ButtonDisplayTextShadow As Boolean Implements T4Grid.IEditorThemeStyles.ButtonDisplayTextShadow
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The control, form-text and editor-border colors all come from FlatStyleDisplay, so changing
    ''' that one style recolors all of them together.
    ''' </summary>
    Public ReadOnly Property ControlBackColor As Color Implements T4Grid.IEditorThemeStyles.ControlBackColor
        Get
            Return Styles.FlatStyleDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property ControlTextColor As Color Implements T4Grid.IEditorThemeStyles.ControlTextColor
        Get
            Return Styles.FlatStyleDisplay.FontColor
        End Get
    End Property
    Public ReadOnly Property SplitterColor As Color Implements T4Grid.IEditorThemeStyles.SplitterColor
        Get
            Return Styles.SplitterDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property FormBackColor As Color Implements T4Grid.IEditorThemeStyles.FormBackColor
        Get
            ' The form background reads FormDisplay, while the form text color reads
            ' FlatStyleDisplay.
            Return Styles.FormDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property FormTextColor As Color Implements T4Grid.IEditorThemeStyles.FormTextColor
        Get
            Return Styles.FlatStyleDisplay.FontColor
        End Get
    End Property
    Public ReadOnly Property EditorBackColor As Color Implements T4Grid.IEditorThemeStyles.EditorBackColor
        Get
            Return Styles.EditorDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property EditorTextColor As Color Implements T4Grid.IEditorThemeStyles.EditorTextColor
        Get
            Return Styles.EditorDisplay.FontColor
        End Get
    End Property
    Public ReadOnly Property EditorDisabledBackColor As Color Implements T4Grid.IEditorThemeStyles.EditorDisabledBackColor
        Get
            Return Styles.EditorDisabledDisplay.BackColor
        End Get
    End Property
    Public ReadOnly Property EditorDisabledTextColor As Color Implements T4Grid.IEditorThemeStyles.EditorDisabledTextColor
        Get
            Return Styles.EditorDisabledDisplay.FontColor
        End Get
    End Property
    Public ReadOnly Property EditorBorderColor As Color Implements T4Grid.IEditorThemeStyles.EditorBorderColor
        Get
            Return Styles.FlatStyleDisplay.BorderColor
        End Get
    End Property
    ''' <summary>
    ''' The font family is a fixed literal and ignores the theme. Only the size and style below come
    ''' from GridDisplay.
    ''' </summary>
    Public ReadOnly Property EditorFontFamily As String Implements T4Grid.IEditorThemeStyles.EditorFontFamily
        Get
            Return "Microsoft Sans Serif"
        End Get
    End Property
    Public ReadOnly Property EditorFontSize As Single Implements T4Grid.IEditorThemeStyles.EditorFontSize
        Get
            Return Styles.GridDisplay.FontSize
        End Get
    End Property
    Public ReadOnly Property EditorFontStyle As FontStyle Implements T4Grid.IEditorThemeStyles.EditorFontStyle
        Get
            Return Styles.GridDisplay.FontStyle
        End Get
    End Property

    ''' <summary>
    ''' Styles is set once by the constructor and read by every getter. If it is Nothing, each
    ''' getter throws NullReferenceException.
    ''' </summary>
    Private ReadOnly Property Styles As ThemeStyles
    Public Sub New(poStyles As ThemeStyles)
        Me.Styles = poStyles
    End Sub
End Class
