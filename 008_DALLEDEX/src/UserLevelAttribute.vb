''' <summary>
''' Marks a setting with the lowest user level that sees it in the settings windows.
''' </summary>
<AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
Public Class UserLevelAttribute
    Inherits Attribute

    Public Enum ConfigUserLevel
        [Default] = 0
        Beginner = 1
        BeginnerUser = 2
        Starter = 3
        User = 4
        Normal = 5
        Primary = 6
        Secondary = 7
        Advanced = 8
        TraderExtended = 9
        Expert = 10
        Professional = 11
        Admin = 12
        Login = 13
        Mandatory = 14
    End Enum

    Public ReadOnly Property Level As ConfigUserLevel

    Public Sub New(Optional ByVal peLevel As ConfigUserLevel = ConfigUserLevel.Default)
        Level = peLevel
    End Sub

End Class
