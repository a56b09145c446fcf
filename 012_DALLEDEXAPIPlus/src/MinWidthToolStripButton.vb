''' <summary>
''' A ToolStripButton whose preferred width is the larger of MinimumWidth and the base width, and
''' MinimumWidth then rises to that result, so the button only ever grows. For example, widths 70
''' then 50 both report 70. It also supplies a 2000 AutoPopDelay for IToolStripItemToolTip.
''' </summary>
Public Class MinWidthToolStripButton
   Inherits ToolStripButton
   Implements IToolStripItemToolTip

   Public Property MinimumWidth As Integer
   Public Overrides Function GetPreferredSize(ByVal constrainingSize As System.Drawing.Size) As System.Drawing.Size
      Try
         Dim tsp As ToolStrip = GetCurrentParent()
         If tsp IsNot Nothing Then
            Dim bounds As Drawing.Size = MyBase.GetPreferredSize(constrainingSize)
            Dim result As New Drawing.Size(Math.Max(Me.MinimumWidth, bounds.Width), bounds.Height)
            If Me.MinimumWidth < result.Width Then
               Me.MinimumWidth = result.Width
            End If
            Return result
         End If
      Catch ex As Exception
         TraceException(TraceLevel.Error, ex, "", "")
      End Try
   End Function

   Public Property AutoPopDelay As Integer = 2000 Implements IToolStripItemToolTip.AutoPopDelay
End Class
