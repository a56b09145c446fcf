' Event data holding a back, fore and border colour and a border width.
Imports System.Drawing

Public Class CustomControlStyleEventArgs
  Inherits EventArgs

  Public Property BackColor As Color

  Public Property ForeColor As Color

  Public Property BorderColor As Color

  Public Property BorderWidth As Single
End Class
