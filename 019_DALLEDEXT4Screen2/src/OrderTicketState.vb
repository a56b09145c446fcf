''' <summary>
''' Order ticket states; Undefined is 0, the default value.
''' </summary>
Public Enum OrderTicketState
    Undefined
    Active
    Inactive
    Pinned
End Enum
