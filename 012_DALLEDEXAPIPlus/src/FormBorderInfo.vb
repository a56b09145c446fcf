''' <summary>
''' Represents the form border for the popup form
''' </summary>
''' <remarks></remarks>

Public Class FormBorderInfo

    ''' <summary>
    ''' Defaults to a sizable border when the parameterless constructor is used.
    ''' </summary>
    Public FormBorderStyle As Windows.Forms.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
    Public FormPadding As New Padding(0)
    Public Style As Integer
    ''' <summary>
    ''' True only for instances built by the parameterless constructor; the two-argument constructor
    ''' sets it to False, and because it is ReadOnly no code outside a constructor can change it.
    ''' </summary>
    Public ReadOnly IsEmpty As Boolean = True

    Public Sub New()

    End Sub

    Public Sub New(ByVal formborderstyle As Windows.Forms.FormBorderStyle, ByVal formpadding As Padding)

        Me.FormBorderStyle = formborderstyle
        Me.FormPadding = New Padding(formpadding.Left, formpadding.Top, formpadding.Right, formpadding.Bottom)

        Me.Style = Me.Style

        Me.IsEmpty = False

    End Sub

    ''' <summary>
    ''' Both sizable styles count, so a resizable tool window also reports True; fixed styles and
    ''' None report False.
    ''' </summary>
    Public Function IsSizable() As Boolean
        Return (FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable OrElse FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow)
    End Function

End Class
