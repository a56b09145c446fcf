Option Strict On

Option Explicit On

Imports System
Imports System.Collections.Generic
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.APIPlus.OrderTemplates.EventArgs

Namespace OrderTemplates
''' <summary>
''' Holds user templates keyed by UniqueID, so only one template per ID is kept. Enumeration follows
''' the dictionary and its order is not guaranteed.
''' </summary>
Public Class OrderTemplateList
    Implements IEnumerable(Of OrderSubmissionTemplateBase)

    Public Event OrderTemplateUpdate(ByVal sender As Object, ByVal e As OrderTemplateEventArgs)
    Private moTemplates As Dictionary(Of String, OrderSubmissionTemplateBase)

    Public Sub New()
        moTemplates = New Dictionary(Of String, OrderSubmissionTemplateBase)
    End Sub

    ''' <summary>
    ''' Adds the specified OrderSubmissionTemplateBase to the collection or replaces the one with the same uniqueid, then raises an update event
    ''' </summary>
    ''' <param name="ordertemplate"></param>
    ''' <remarks></remarks>
    Public Sub AddUpdate(ByVal ordertemplate As OrderSubmissionTemplateBase)
        ' Exceptions, including any thrown by event handlers, are traced and never reach the
        ' caller.
        Try
            If ordertemplate Is Nothing Then Return
            ' System templates are never stored or announced.
            If ordertemplate.IsSystemTemplate Then Return

            'Add it or update it in the dictionary
            Me.moTemplates(ordertemplate.UniqueID) = ordertemplate

            'Fire the event
            RaiseEvent OrderTemplateUpdate(Me, New OrderTemplateEventArgs(ordertemplate, False))

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the order template and fires the OrderTemplateUpdate event if a template with the uniqueid is in the collection
    ''' </summary>
    ''' <param name="ordertemplate"></param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal ordertemplate As OrderSubmissionTemplateBase)
        Try
            If ordertemplate Is Nothing Then Return

            'Remove it from the dictionary
            Dim nRemoved As Boolean = Me.moTemplates.Remove(ordertemplate.UniqueID)

            'Fire the OrderTemplateUpdate event flagged as a removal
            If nRemoved Then RaiseEvent OrderTemplateUpdate(Me, New OrderTemplateEventArgs(ordertemplate, True))

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Raises no OrderTemplateUpdate event, so listeners are not told which templates went away.
    ''' </summary>
    Public Sub Clear()
        Me.moTemplates.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of OrderSubmissionTemplateBase) Implements IEnumerable(Of OrderSubmissionTemplateBase).GetEnumerator
        Return Me.moTemplates.Values.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.moTemplates.Values.GetEnumerator()
    End Function

    Default Public ReadOnly Property Item(ByVal key As String) As OrderSubmissionTemplateBase
        Get
            ' Throws KeyNotFoundException when the key is absent; TryGetValue probes without
            ' throwing.
            Return Me.moTemplates(key)
        End Get
    End Property

    Public Function TryGetValue(ByVal key As String, ByRef value As OrderSubmissionTemplateBase) As Boolean
        Return Me.moTemplates.TryGetValue(key, value)
    End Function

    Public Function ContainsKey(ByVal key As String) As Boolean
        Return Me.moTemplates.ContainsKey(key)
    End Function

    Public Function GetItems() As OrderSubmissionTemplateBase()
        ' With no templates this declares results(-1), a zero-length array, so callers get an
        ' empty array rather than Nothing.
        Dim results(Me.moTemplates.Count - 1) As OrderSubmissionTemplateBase
        Try
            If Me.moTemplates.Count > 0 Then Me.moTemplates.Values.CopyTo(results, 0)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return results
    End Function

End Class
End Namespace
