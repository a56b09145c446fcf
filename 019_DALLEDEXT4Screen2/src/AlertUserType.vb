' Gives alert user scope choices with display text. My (0) is the default.
Imports System.ComponentModel

Public Enum AlertUserType
    <Description("My User")> My
    <Description("All Users")> All
End Enum
