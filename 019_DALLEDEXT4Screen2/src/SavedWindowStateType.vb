''' <summary>
''' Window state sources; Manual is explicitly 3, so Quick is 4 and 2 is unnamed.
''' </summary>
Public Enum SavedWindowStateType
    Undefined
    Saved
    Manual = 3
    Quick
End Enum
