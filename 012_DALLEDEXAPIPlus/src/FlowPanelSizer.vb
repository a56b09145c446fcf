''' <summary>
''' Keeps a FlowLayoutPanel's height fitted to the ToolStrips it holds. The constructor records the
''' ToolStrips that are direct children at that moment, subscribes to their LocationChanged and
''' SizeChanged events, and sizes the panel once. Each event reruns the same calculation: the lowest
''' strip bottom (Y plus preferred height under a 10000-pixel constraint) plus the panel's bottom
''' margin, but at least 20. For example, Y 30, height 25 and margin 3 give 58, and the height is
''' only assigned when it changes.
''' </summary>
Public Class FlowPanelSizer
   Private moPanel As FlowLayoutPanel
   Private moStrips As New List(Of ToolStrip)

   Public Sub New(panel As FlowLayoutPanel)
      If panel IsNot Nothing Then
         moPanel = panel
         For Each ctl As Control In moPanel.Controls
            Dim toolStrip As ToolStrip = TryCast(ctl, ToolStrip)
            If toolStrip IsNot Nothing Then
               moStrips.Add(toolStrip)
               AddHandler toolStrip.LocationChanged, AddressOf ToolstripLocationChanged
               AddHandler toolStrip.SizeChanged, AddressOf ToolstripSizeChanged
            End If
         Next
         UpdatePanelHeight()
      End If
   End Sub

   Private Sub ToolstripLocationChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
      UpdatePanelHeight()
   End Sub

   Private Sub ToolstripSizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
      UpdatePanelHeight()
   End Sub

   Private Sub UpdatePanelHeight()
      If moPanel IsNot Nothing Then
         Dim sugHeight As Integer = 20
         For Each toolStrip As ToolStrip In moStrips
            Dim stripSize As Size = toolStrip.GetPreferredSize(New Size(10000, 10000))
            sugHeight = Math.Max(sugHeight, (toolStrip.Location.Y + stripSize.Height) + moPanel.Margin.Bottom)
         Next
         If moPanel.Height <> sugHeight Then
            moPanel.Height = sugHeight
         End If
      End If
   End Sub
End Class
