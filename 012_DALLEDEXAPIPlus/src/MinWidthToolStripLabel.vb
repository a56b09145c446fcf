''' <summary>
''' A ToolStripBetterLabel whose preferred width is at least MinimumWidth, which rises to every
''' wider width computed while the label sits on a ToolStrip. For example, widths 80 then 30 both
''' report 80, so the label holds its widest size.
''' </summary>
Public Class MinWidthToolStripLabel
   Inherits ToolStripBetterLabel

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
End Class
