' A named, colored row group that starts expanded.
Imports System
Imports System.Drawing

Public Class RowGroup
    Public Property Name As String = ""
    Public Property Color As Color = Color.Empty
    Public Property Collapsed As Boolean = False
End Class
