' The names the front-end's designers set the button colours under (MouseDownBackcolor,
' MouseOverBackcolor, BackgroundCheckedColor), mapped onto each control's DownBackColor,
' OverBackColor and CheckedBackColor.

Partial Public Class BetterButton2
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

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
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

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
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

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
    <System.ComponentModel.Browsable(False)>
    Public Property MouseDownBackcolor() As Color
        Get
            Return Me.DownBackColor
        End Get
        Set(ByVal value As Color)
            Me.DownBackColor = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MouseOverBackcolor() As Color
        Get
            Return Me.OverBackColor
        End Get
        Set(ByVal value As Color)
            Me.OverBackColor = value
        End Set
    End Property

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
