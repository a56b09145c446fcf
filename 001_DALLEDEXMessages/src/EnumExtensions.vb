' Turns an enum value into its ApiNameAttribute string, or into its plain ToString text when the
' member has no such attribute.
Imports Newtonsoft.Json
Imports System.Reflection

Public Module EnumExtensions

    Public Function GetApiName(ByVal enumValue As [System].Enum) As String
        ' Undefined or combined values match no member, so the plain text is returned.
        Dim member() As MemberInfo = enumValue.GetType.GetMember(enumValue.ToString)
        If member IsNot Nothing AndAlso member.Length > 0 Then
            Dim attribs() As Object = member(0).GetCustomAttributes(GetType(ApiNameAttribute), False)
            If attribs IsNot Nothing AndAlso attribs.Length > 0 Then
                Return CType(attribs(0), ApiNameAttribute).Value
            End If
        End If
        Return enumValue.ToString()
    End Function
End Module
