''' <summary>
''' A ToolStripBetterButton whose preferred width never falls below MinimumWidth, and MinimumWidth
''' ratchets up to each wider result. For example, a base width of 60 sets it to 60, and a later
''' base width of 40 still reports 60, so the button never shrinks.
''' </summary>
Public Class MinWidthToolStripBetterButton
   Inherits ToolStripBetterButton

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
