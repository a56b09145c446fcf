''' <summary>
''' An empty class: its body adds no fields, methods or handlers.
''' </summary>
Public Class frmTest

End Class
