''' <summary>
''' Attaches one string to a field; GetApiName reads it from enum members and returns it in place of
''' the member's own name.
''' </summary>
<AttributeUsage(AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
Public NotInheritable Class ApiNameAttribute
    Inherits Attribute

    Private _Value As String

    Public ReadOnly Property Value As String
        Get
            Return _Value
        End Get
    End Property

    Public Sub New(ByVal value As String)
        Me._Value = value
    End Sub


End Class
