' The checked state and checked back colour that Draw and Resources read through the themeable
' interfaces, mapped onto each control's own Checked and CheckedBackColor.

Partial Public Class BetterButton2
    ''' <summary>
    ''' Private, so callers reach it only through an IButtonThemeable reference, and read-only, so
    ''' code holding the interface can read the checked state but cannot change it.
    ''' </summary>
    Private ReadOnly Property ThemeableChecked As Boolean Implements IButtonThemeable.Checked
        Get
            Return Me.Checked
        End Get
    End Property

    Private Property ThemeableCheckedBackColor As Color Implements IButtonThemeable.CheckedBackColor
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            ' A colour set through the interface lands in the control's own CheckedBackColor, so
            ' the theme and the control share one stored value.
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterCheckboxButton2
    ''' <summary>
    ''' This repeats the BetterButton2 mapping, since each class implements the interface
    ''' separately.
    ''' </summary>
    Private ReadOnly Property ThemeableChecked As Boolean Implements IButtonThemeable.Checked
        Get
            Return Me.Checked
        End Get
    End Property

    Private Property ThemeableCheckedBackColor As Color Implements IButtonThemeable.CheckedBackColor
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterCheckboxButton3
    Private ReadOnly Property ThemeableChecked As Boolean Implements IButtonThemeable.Checked
        Get
            Return Me.Checked
        End Get
    End Property

    Private Property ThemeableCheckedBackColor As Color Implements IButtonThemeable.CheckedBackColor
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterRadioButton2
    ''' <summary>
    ''' The radio button is mapped the same way; its checked state comes only from its own Checked.
    ''' </summary>
    Private ReadOnly Property ThemeableChecked As Boolean Implements IButtonThemeable.Checked
        Get
            Return Me.Checked
        End Get
    End Property

    Private Property ThemeableCheckedBackColor As Color Implements IButtonThemeable.CheckedBackColor
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterPictureBox
    ''' <summary>
    ''' The picture box maps only Checked, through IImageThemeable instead of IButtonThemeable, and
    ''' supplies no checked back colour here.
    ''' </summary>
    Private ReadOnly Property ThemeableChecked As Boolean Implements IImageThemeable.Checked
        Get
            Return Me.Checked
        End Get
    End Property
End Class
