''' <summary>
''' Subclasses ToolTip without adding or changing anything, so it behaves exactly as ToolTip.
''' </summary>
Public Class BetterTip
  Inherits ToolTip
End Class
