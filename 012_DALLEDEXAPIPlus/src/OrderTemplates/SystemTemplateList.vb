' Holds the four built-in order templates (reverse and flatten, for a position and for an account)
' in a lookup keyed by template type, and offers them through a type indexer, enumeration, an
' array copy and typed properties. The constructor creates each template once as a field and
' registers it through AddUpdate, so the lookup and the typed properties share the same instances.
' Remove and Clear change only the lookup, and the typed properties keep returning their field
' instances.
Imports System.Collections.Generic
Imports DALLEDEX.Serialization
Imports DALLEDEX.APIPlus.OrderTemplates.Templates

Namespace OrderTemplates
  Public Class SystemTemplateList
    Implements IEnumerable(Of OrderTemplateBase)

#Region " Private Members "
    ''' <summary>
    ''' The enum TemplateType is stored as its integer value, so there is at most one template per
    ''' type, and adding a second template of the same type replaces the first.
    ''' </summary>
    Private ReadOnly moTemplates As New Dictionary(Of Integer, OrderTemplateBase)
    Private ReadOnly moReverseTemplate As New ReversePositionTemplate
    Private ReadOnly moFlattenTemplate As New FlattenPositionTemplate
    Private ReadOnly moReverseAccountTemplate As New ReverseAccountTemplate
    Private ReadOnly moFlattenAccountTemplate As New FlattenAccountTemplate
#End Region

#Region " Constructors "
    Public Sub New()
      AddUpdate(moReverseTemplate)
      AddUpdate(moFlattenTemplate)
      AddUpdate(moReverseAccountTemplate)
      AddUpdate(moFlattenAccountTemplate)
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Inserts or replaces by type. A Nothing template or one whose IsSystemTemplate is False is
    ''' ignored, and any exception is traced instead of thrown.
    ''' </summary>
    Private Sub AddUpdate(ByVal ordertemplate As OrderTemplateBase)
      Try
        If ordertemplate IsNot Nothing AndAlso ordertemplate.IsSystemTemplate Then
          moTemplates(ordertemplate.TemplateType) = ordertemplate
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub

    Public Sub Remove(ByVal ordertemplate As OrderTemplateBase)
      Try
        If ordertemplate IsNot Nothing Then
          ' Removal matches by type only, so a different instance of the same type still removes
          ' the stored one.
          If moTemplates.Remove(ordertemplate.TemplateType) Then
          End If
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' After Clear, Item throws for every type, while FlattenPositionTemplate and the other typed
    ''' properties still return their fields.
    ''' </summary>
    Public Sub Clear()
      moTemplates.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of OrderTemplateBase) Implements IEnumerable(Of OrderTemplateBase).GetEnumerator
      Return moTemplates.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return moTemplates.Values.GetEnumerator
    End Function
#End Region

#Region " Shared Methods "
#End Region

#Region " Indexors "
    ''' <summary>
    ''' Uses the dictionary indexer, so a type that is not present throws KeyNotFoundException.
    ''' Probe with TryGetValue or ContainsKey first.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal type As OrderTemplateType) As OrderTemplateBase
      Get
        Return moTemplates.Item(type)
      End Get
    End Property

    Public Function TryGetValue(ByVal type As OrderTemplateType, ByRef value As OrderTemplateBase) As Boolean
      Return moTemplates.TryGetValue(type, value)
    End Function

    Public ReadOnly Property FlattenPositionTemplate() As FlattenPositionTemplate
      Get
        Return moFlattenTemplate
      End Get
    End Property

    Public ReadOnly Property ReversePositionTemplate() As ReversePositionTemplate
      Get
        Return moReverseTemplate
      End Get
    End Property

    Public ReadOnly Property FlattenAccountTemplate() As FlattenAccountTemplate
      Get
        Return moFlattenAccountTemplate
      End Get
    End Property

    Public ReadOnly Property ReverseAccountTemplate() As ReverseAccountTemplate
      Get
        Return moReverseAccountTemplate
      End Get
    End Property

    Public Function ContainsKey(ByVal type As OrderTemplateType) As Boolean
      Return moTemplates.ContainsKey(type)
    End Function

    Public Function GetItems() As OrderTemplateBase()
      ' Declaring the bound as -1 gives a zero-length array, so an empty list returns an empty
      ' array and never Nothing.
      Dim aArray(-1) As OrderTemplateBase
      Try
        If moTemplates.Count > 0 Then
          ReDim aArray(moTemplates.Count - 1)
          ' The copy is a snapshot in the dictionary's value order, so later Remove or Clear calls
          ' do not change it.
          moTemplates.Values.CopyTo(aArray, 0)
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return aArray
    End Function
#End Region

  End Class
End Namespace
