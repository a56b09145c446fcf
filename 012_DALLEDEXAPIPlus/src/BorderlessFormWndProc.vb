' Answers the window hit-test message for a form without a standard frame, so the user can resize
' it from a thin band inside its edges. WndProc is shared and keeps no state. The caller passes
' the form bounds, a cursor location in the same coordinate space and the minimum size, and the
' return value tells whether message.Result was set.
Imports System.Windows.Forms

Public Class BorderlessFormWndProc
    ''' <summary>
    ''' WndProc acts on this message only and returns False for every other message.
    ''' </summary>
    Private Const WM_NCHITTEST As Integer = &H84
    ''' <summary>
    ''' Standard Windows hit-test codes, written into message.Result.
    ''' </summary>
    Private Shared HTBOTTOM As IntPtr = New IntPtr(15)
    Private Shared HTBOTTOMLEFT As IntPtr = New IntPtr(16)
    Private Shared HTBOTTOMRIGHT As IntPtr = New IntPtr(17)
    Private Shared HTCAPTION As IntPtr = New IntPtr(2)
    Private Shared HTLEFT As IntPtr = New IntPtr(10)
    Private Shared HTRIGHT As IntPtr = New IntPtr(11)
    Private Shared HTTOP As IntPtr = New IntPtr(12)
    Private Shared HTTOPLEFT As IntPtr = New IntPtr(13)
    Private Shared HTTOPRIGHT As IntPtr = New IntPtr(14)
    Private Shared HTBORDER As IntPtr = New IntPtr(18)

    'let the form resize by dragging the specified size pixels from the border
    Public Const BorderSize As Integer = 3

    ''' <summary>
    ''' Returns True only after it stores a corner or edge code in message.Result, and False leaves
    ''' the message unchanged. Corners are tested before edges, so a point near two edges reports
    ''' the diagonal resize.
    ''' </summary>
    Public Shared Function WndProc(ByVal bounds As Rectangle, ByVal location As Point, ByVal minimumsize As Size, ByRef message As Message) As Boolean
        If message.Msg = WM_NCHITTEST Then
            Dim cx As Integer = location.X
            Dim cy As Integer = location.Y
            ' A form smaller than the minimum size in either dimension gets no resize band.
            If bounds.Width >= minimumsize.Width AndAlso bounds.Height >= minimumsize.Height Then
                If (bounds.Contains(location)) Then
                    Dim top As Boolean = (Math.Abs(bounds.Y - cy) < BorderSize)
                    Dim bottom As Boolean = (Math.Abs(bounds.Bottom - cy) < BorderSize)
                    ' The minus one makes the bands uneven. With X=100 and Right=200, left matches
                    ' cx 100 and 101, and right matches 197 to 199. With Y=100 and Bottom=300, top
                    ' matches cy 100 to 102, and bottom matches 298 and 299.
                    Dim left As Boolean = (Math.Abs(bounds.X - cx - 1) < BorderSize)
                    Dim right As Boolean = (Math.Abs(bounds.Right - cx - 1) < BorderSize)

                    If (top And left) Then
                        message.Result = HTTOPLEFT
                        Return True
                    ElseIf (top And right) Then
                        message.Result = HTTOPRIGHT
                        Return True
                    ElseIf (bottom And left) Then
                        message.Result = HTBOTTOMLEFT
                        Return True
                    ElseIf (bottom And right) Then
                        message.Result = HTBOTTOMRIGHT
                        Return True
                    ElseIf (top) Then
                        message.Result = HTTOP
                        Return True
                    ElseIf (bottom) Then
                        message.Result = HTBOTTOM
                        Return True
                    ElseIf (left) Then
                        message.Result = HTLEFT
                        Return True
                    ElseIf (right) Then
                        message.Result = HTRIGHT
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function
End Class
