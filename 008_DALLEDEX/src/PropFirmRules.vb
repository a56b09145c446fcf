Option Compare Binary

''' <summary>
''' Rule bundle stored as JSON. Equality compares the serialized JSON, so rule order and every
''' serialized field count.
''' </summary>
<Serializable()>
Public Class PropFirmRules
    Implements IEquatable(Of PropFirmRules)

    ''' <summary>
    ''' Current supported schema version. Configs with a newer version are rejected by Validate.
    ''' </summary>
    Public Const CurrentSchemaVersion As Integer = 1

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Newtonsoft keeps this initializer when the JSON omits the field, so JSON without
    ''' SchemaVersion reads as version 1.
    ''' </summary>
    Property SchemaVersion As Integer = CurrentSchemaVersion
    Property Epoch As Integer = 1
    Property Rules As New List(Of PropFirmRuleConfig)

    ''' <summary>
    ''' True if the bundle has at least one enabled rule.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public ReadOnly Property HasEnabledRules As Boolean
        Get
            ' Null entries are skipped here; Validate reports them.
            Return Me.Rules IsNot Nothing AndAlso Me.Rules.Any(Function(r) r IsNot Nothing AndAlso r.Enabled)
        End Get
    End Property

    ''' <summary>
    ''' Serializes the bundle to JSON for DB storage.
    ''' Returns an empty string if the bundle is null.
    ''' </summary>
    Public Shared Function ToInvariant(poRules As PropFirmRules) As String
        If poRules Is Nothing Then Return ""
        Return Newtonsoft.Json.JsonConvert.SerializeObject(poRules, Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>
    ''' Deserializes a bundle from JSON.
    ''' Returns Nothing if psRules is nothing, empty, or whitespace.
    ''' Throws if psRules is present but malformed.
    ''' </summary>
    Public Shared Function FromInvariant(psRules As String) As PropFirmRules
        If String.IsNullOrWhiteSpace(psRules) Then Return Nothing
        Dim oRules As PropFirmRules = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PropFirmRules)(psRules)
        ' The JSON text "null" deserializes to Nothing and is returned as such.
        If oRules Is Nothing Then Return Nothing
        Return oRules
    End Function

    ''' <summary>
    ''' Returns True with poRules Nothing for blank input; only JSON that fails to deserialize gives
    ''' False. Validate is not run.
    ''' </summary>
    Public Shared Function TryParse(psRules As String, ByRef poRules As PropFirmRules, ByRef psError As String) As Boolean
        poRules = Nothing
        psError = ""
        Try
            poRules = PropFirmRules.FromInvariant(psRules)
            Return True
        Catch ex As Exception
            psError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Schema guard. Returns a list of human-readable error strings; empty list means valid.
    ''' Rejects duplicate (Type, RuleIndex) pairs: the composite PK in the DB.
    ''' Rejects unknown SchemaVersion and rule types to surface malformed configs at save time.
    ''' </summary>
    Public Function Validate() As List(Of String)
        Dim oErrors As New List(Of String)

        If Me.SchemaVersion < 1 OrElse Me.SchemaVersion > PropFirmRules.CurrentSchemaVersion Then
            oErrors.Add($"SchemaVersion {Me.SchemaVersion} is not supported (current is {PropFirmRules.CurrentSchemaVersion}).")
        End If
        If Me.Epoch < 1 Then
            oErrors.Add("Epoch must be 1 or greater.")
        End If

        ' Stop here, because the per-rule checks need a list.
        If Me.Rules Is Nothing Then
            oErrors.Add("Rules must be present (use an empty list to clear all rules).")
            Return oErrors
        End If

        Dim oSeen As New HashSet(Of String)
        For Each oRule As PropFirmRuleConfig In Me.Rules
            If oRule Is Nothing Then
                oErrors.Add("Rules must not contain null entries.")
                Continue For
            End If

            ' Without a Type, the index and duplicate checks are skipped for this entry.
            If String.IsNullOrWhiteSpace(oRule.Type) Then
                oErrors.Add("Each rule must specify a Type.")
                Continue For
            End If

            If oRule.RuleIndex < 0 Then
                oErrors.Add($"Rule '{oRule.Type}': RuleIndex must be 0 or greater.")
            End If

            ' The key looks like "TrailingDrawdown|0". A negative index still takes part, so it
            ' can be reported as both negative and duplicated.
            If Not oSeen.Add($"{oRule.Type}|{oRule.RuleIndex}") Then
                oErrors.Add($"Rule '{oRule.Type}' RuleIndex {oRule.RuleIndex} is duplicated.")
            End If

            ' The compare is binary, so "trailingdrawdown" is not recognized.
            Select Case oRule.Type
                Case PropFirmRuleTypes.TrailingDrawdown
                    Dim oParams As TrailingDrawdownParams = Nothing
                    ' Malformed params leave oParams Nothing, so the entry gets both a malformed
                    ' error and a required error.
                    Try
                        oParams = oRule.GetParams(Of TrailingDrawdownParams)()
                    Catch ex As Exception
                        oErrors.Add($"Rule '{oRule.Type}': Params are malformed ({ex.Message}).")
                    End Try
                    If oParams Is Nothing Then
                        oErrors.Add($"Rule '{oRule.Type}': Params are required.")
                    Else
                        oErrors.AddRange(oParams.Validate().Select(Function(e) $"Rule '{oRule.Type}': {e}"))
                    End If
                Case Else
                    oErrors.Add($"Rule type '{oRule.Type}' is not recognized.")
            End Select
        Next

        Return oErrors
    End Function

    ''' <summary>
    ''' Nothing serializes to "", which never equals this bundle's JSON. HasEnabledRules is
    ''' JsonIgnore, so it does not take part.
    ''' </summary>
    Public Overloads Function Equals(other As PropFirmRules) As Boolean Implements IEquatable(Of PropFirmRules).Equals
        Return DALLEDEX.PropFirmRules.ToInvariant(Me).Equals(DALLEDEX.PropFirmRules.ToInvariant(other))
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is PropFirmRules Then
            Return Me.Equals(DirectCast(obj, PropFirmRules))
        End If
        ' Other types and Nothing fall back to reference equality, which is False here.
        Return MyBase.Equals(obj)
    End Function

End Class
