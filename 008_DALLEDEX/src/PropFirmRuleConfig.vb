Option Compare Binary

Imports Newtonsoft.Json.Linq

''' <summary>
''' One rule entry. Params stays raw JSON so the bundle round-trips params of any type; they are
''' typed only by GetParams.
''' </summary>
<Serializable()>
Public Class PropFirmRuleConfig

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Rule type tag. Matches <see cref="PropFirmRuleTypes"/>.
    ''' </summary>
    Property Type As String = ""

    ''' <summary>
    ''' Index distinguishing rules of the same type; (Type, RuleIndex) must be unique.
    ''' </summary>
    Property RuleIndex As Integer = 0

    ''' <summary>
    ''' Whether the rule is actively enforced. Set to false to stage a rule 
    ''' or temporarily disable it without deleting the config.
    ''' </summary>
    Property Enabled As Boolean = True

    ''' <summary>
    ''' Type-tagged params, stored as a raw JSON object. Deserialized into a concrete DTO by GetParams.
    ''' </summary>
    Property Params As JObject

    ''' <summary>
    ''' Deserializes <see cref="Params"/> into a concrete type.
    ''' Throws if the JSON does not match the target DTO shape.
    ''' </summary>
    Public Function GetParams(Of T As {Class, New})() As T
        ' Absent params give Nothing, which Validate reports as required.
        If Me.Params Is Nothing Then Return Nothing
        ' Newtonsoft ignores unknown members by default, so only values that do not convert throw.
        Return Me.Params.ToObject(Of T)()
    End Function

End Class
