' Marks a property with the column name that ColumnConfigBase.FilterProperty looks up in the
' layout column list, used in place of the property's own name.
Namespace Properties.Config

''' <summary>
''' AllowMultiple is False, so a property carries at most one alias, which fits FilterProperty
''' reading only the first.
''' </summary>
<System.AttributeUsage(System.AttributeTargets.Property, Inherited:=True, AllowMultiple:=False)> _
Public Class PropertyAliasAttribute
    Inherits System.Attribute

    'Name of config property to use instead column name
    Private mstrValue As String

    '*********************************************************************************
    'Constructor
    '
    '*********************************************************************************
    Public Sub New(ByVal value As String)
        Me.mstrValue = value
    End Sub

    '*********************************************************************************
    'ConfigProperty
    '
    '*********************************************************************************
    Public ReadOnly Property Value() As String
        Get
            Return Me.mstrValue
        End Get
    End Property

End Class

End Namespace
