<System.ComponentModel.DesignerCategory("code")>
 <System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.StatusStrip Or System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)>
Public Class ToolStripDropDownTabStrip
    Inherits ToolStripControlHost

    Public Sub New()
        MyBase.New(CreateControlInstance)
    End Sub
    Public ReadOnly Property DropDownTabStrip() As DropDownTabStrip2
        Get
            Return TryCast(Control, DropDownTabStrip2)
        End Get
    End Property

    Private Shared Function CreateControlInstance() As Control
        Dim t As New DropDownTabStrip2
        t.AutoSize = True
        Return t
    End Function

    Protected Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(96, 17)
        End Get
    End Property

    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        If IsOnOverflow Or Owner.Orientation = Orientation.Vertical Then
            Return DefaultSize
        End If
        Dim DefaultDropDownWidth As Integer = 100
        Dim DefaultDropDownHeight As Integer = 20
        If Owner.Dock = DockStyle.Top Or Owner.Dock = DockStyle.Bottom Then
            DefaultDropDownWidth = Owner.DisplayRectangle.Width
        ElseIf Owner.Parent IsNot Nothing Then
            DefaultDropDownWidth = Owner.Parent.DisplayRectangle.Width
        End If
        'Start with the available width on the owner.
        Dim width As Integer = DefaultDropDownWidth
        'take up the remaining space.
        'remove the width of the overflow button
        If Owner.OverflowButton.Visible Then
            width -= Owner.OverflowButton.Width + Owner.OverflowButton.Margin.Horizontal
        End If
        'figure out how many other tab strip controls are sharing this with us.
        Dim fillCount As Integer = 0
        For Each item As ToolStripItem In Owner.Items
            If item.IsOnOverflow Then
                Continue For
            End If
            If TypeOf item Is ToolStripDropDownTabStrip Then
                fillCount += 1
                width -= item.Margin.Horizontal
                Continue For
            End If
            width -= item.Width + item.Margin.Horizontal
        Next
        If fillCount > 1 Then
            width = CInt(width / fillCount)
        End If
        'and we don't want to get carried away..
        If width < DefaultSize.Width Then
            width = DefaultSize.Width
        End If
        Dim tabDimentions As DropDownTabStrip2.TabStripDimentions = DropDownTabStrip.GetTabStripDimentions
        width = Math.Max(Math.Min(width, tabDimentions.TotalPossibleWidth), 25) - 1
        DefaultDropDownHeight = DropDownTabStrip.PreferredSize.Height
        Return New Size(width, DefaultDropDownHeight)
    End Function

End Class
