' The names the front-end's designers set the button colours and kind under (MouseDownBackcolor,
' MouseOverBackcolor, BackgroundCheckedColor, SpecialButtonType), mapped onto each control's
' DownBackColor, OverBackColor, CheckedBackColor and SpecialButton.

Partial Public Class BetterButton2
    ''' <summary>
    ''' Browsable(False) keeps this name out of the Properties window, so only DownBackColor shows
    ''' there. Code that sets MouseDownBackcolor still compiles and changes the same colour.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Has no storage of its own: the getter and setter forward to OverBackColor, so each name
    ''' reads the last value set through either.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to CheckedBackColor, so any checks or side effects in that setter apply equally
    ''' through this name.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property BackgroundCheckedColor() As Color
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterCheckboxButton2
    ''' <summary>
    ''' The same three aliases as on BetterButton2, repeated because each partial class needs its
    ''' own members. Here they target this class's own DownBackColor, OverBackColor and
    ''' CheckedBackColor.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Setting either MouseOverBackcolor or OverBackColor changes the one value both names read.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid like the other aliases, so a form's designer view shows
    ''' CheckedBackColor alone.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property BackgroundCheckedColor() As Color
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterCheckboxButton3
    ''' <summary>
    ''' BetterCheckboxButton3 gets the same colour aliases, each forwarding to its own property.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes this control's OverBackColor; nothing is cached here.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes this control's CheckedBackColor; nothing is cached here.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property BackgroundCheckedColor() As Color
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
    ''' The radio button's aliases follow the same pattern, and each reads and writes the control's
    ''' own property.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to OverBackColor, so the two names can never disagree.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to CheckedBackColor and is hidden from the Properties window.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property BackgroundCheckedColor() As Color
        Get
            Return Me.CheckedBackColor
        End Get
        Set(ByVal value As Color)
            Me.CheckedBackColor = value
        End Set
    End Property
End Class

Partial Public Class BetterButton2
    ''' <summary>
    ''' Forwards to SpecialButton. A kind set under the designer's name, such as
    ''' SpecialButtonType.Close, is exactly what SpecialButton then returns.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class BetterCheckboxButton2
    ''' <summary>
    ''' The same alias for the checkbox button, kept in its SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class BetterCheckboxButton3
    ''' <summary>
    ''' The same alias for BetterCheckboxButton3, kept in its SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class BetterRadioButton2
    ''' <summary>
    ''' The same alias for the radio button, kept in its SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripBetterButton
    ''' <summary>
    ''' The tool strip items take only this SpecialButtonType alias, without the colour names. Each
    ''' one forwards to the item's own SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripBetterCheckButton
    ''' <summary>
    ''' Reads and writes the check button's SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripBetterDropDownButton
    ''' <summary>
    ''' Reads and writes the drop-down button's SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripBetterLabel
    ''' <summary>
    ''' The label takes the same alias, so a label can carry a button kind through SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripBetterMenuItem
    ''' <summary>
    ''' Reads and writes the menu item's SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripBetterSplitButton
    ''' <summary>
    ''' Reads and writes the split button's SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class

Partial Public Class ToolStripCheckButton
    ''' <summary>
    ''' ToolStripCheckButton, separate from ToolStripBetterCheckButton, gets its own copy of the
    ''' alias, forwarding to its SpecialButton.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SpecialButtonType() As SpecialButtonType
        Get
            Return Me.SpecialButton
        End Get
        Set(ByVal value As SpecialButtonType)
            Me.SpecialButton = value
        End Set
    End Property
End Class
