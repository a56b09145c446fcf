''' <summary>
''' Contract for a named, checkable owner of a drop-down.
''' </summary>
Public Interface IDropDownParent
    Property Checked As Boolean
    Property Name As String
End Interface
