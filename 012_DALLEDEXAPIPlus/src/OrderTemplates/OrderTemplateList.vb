' Keeps the user's order templates in a dictionary keyed by UniqueID and offers lookup,
' enumeration and an array snapshot over it. AddUpdate and Remove change the dictionary and then
' raise OrderTemplateUpdate so listeners can follow each change. Clear empties the list without
' raising the event. Enumeration and GetItems yield templates in the dictionary's value order.
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.APIPlus.OrderTemplates.EventArgs

Namespace OrderTemplates

Public Class OrderTemplateList
	Implements IEnumerable(Of OrderSubmissionTemplateBase)

#Region " Events "

    Public Event OrderTemplateUpdate(sender As Object, e As OrderTemplateEventArgs)

#End Region

#Region " Implementation "

	Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return moTemplates.Values.GetEnumerator()
	End Function

	Public Function GetEnumerator() As IEnumerator(Of OrderSubmissionTemplateBase) Implements IEnumerable(Of OrderSubmissionTemplateBase).GetEnumerator
		Return moTemplates.Values.GetEnumerator()
	End Function

	Public Sub AddUpdate(ordertemplate As OrderSubmissionTemplateBase)
		Try
			' Nothing and system templates are skipped without an event. A template whose UniqueID
			' is already stored replaces the old one, so the last write wins, and the event
			' carries False for both add and replace.
			If ordertemplate IsNot Nothing AndAlso ordertemplate.IsSystemTemplate = False Then
                moTemplates(ordertemplate.UniqueID) = ordertemplate

                RaiseEvent OrderTemplateUpdate(Me, New OrderTemplateEventArgs(ordertemplate, False))
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Public Sub Remove(ordertemplate As OrderSubmissionTemplateBase)
		Try
			' Dictionary.Remove returns False for an absent key, so the event fires only when a
			' stored template was actually removed. True in the event args marks the removal.
			If ordertemplate IsNot Nothing AndAlso moTemplates.Remove(ordertemplate.UniqueID) Then
                RaiseEvent OrderTemplateUpdate(Me, New OrderTemplateEventArgs(ordertemplate, True))
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub Clear()
        moTemplates.Clear()
    End Sub

    Default Public ReadOnly Property Item(key As String) As OrderSubmissionTemplateBase
        Get
            ' An unknown key throws KeyNotFoundException; callers unsure of the key should use
            ' TryGetValue or ContainsKey.
            Return moTemplates(key)
        End Get
    End Property

    Public Function TryGetValue(key As String, ByRef value As OrderSubmissionTemplateBase) As Boolean
        Return moTemplates.TryGetValue(key, value)
    End Function

    Public Function ContainsKey(key As String) As Boolean
        Return moTemplates.ContainsKey(key)
    End Function

    Public Function GetItems() As OrderSubmissionTemplateBase()
        ' Starts as an empty array, so an empty list, or a failure while copying, returns a
        ' zero-length array rather than Nothing.
        Dim itemarray() As OrderSubmissionTemplateBase = {}
        Try
            If moTemplates.Count > 0 Then
                ' The upper bound is Count - 1, so three templates give indexes 0 to 2, which fits
                ' CopyTo exactly.
                ReDim itemarray(moTemplates.Count - 1)
                moTemplates.Values.CopyTo(itemarray, 0)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return itemarray
    End Function

#Region " Data "

	Private ReadOnly moTemplates As New Dictionary(Of String, Templates.OrderSubmissionTemplateBase)

#End Region

#End Region

End Class

End Namespace
