' Keeps filters in a hashtable keyed by each filter's Name and tests an object against them,
' combining every filter's ColumnBelongs answer with And or Or as chosen by FilterCondition.
' Callers add filters, then call RecordBelongs for each object; the order in which filters run
' follows the hashtable's enumeration.
Imports System.Collections
Public Class FilterList
    Public Enum FilterConditionType
        [And]
        [Or]
    End Enum
    Private mhashFilters As Hashtable
    Private meFilterCondition As FilterConditionType = FilterConditionType.And
    Public Property FilterCondition As FilterConditionType
        Get
            Return meFilterCondition
        End Get
        Set(value As FilterConditionType)
            meFilterCondition = value
        End Set
    End Property
    Public Sub New()
        mhashFilters = New Hashtable
    End Sub

    ''' <summary>
    ''' With no filters the loop never runs and the result is True. Under And, the first False ends
    ''' the loop; under Or, the first True does. Otherwise the last filter's answer stands, for
    ''' example Or over False, False gives False.
    ''' </summary>
    Public Function RecordBelongs(poItem As Object) As Boolean
        Dim lblnBelongs As Boolean
        Dim lenum As IEnumerator
        lblnBelongs = True
        lenum = mhashFilters.Values.GetEnumerator()

        While lenum.MoveNext()
            Dim oFilter As IFilter = CType(lenum.Current, IFilter)

            lblnBelongs = oFilter.ColumnBelongs(poItem)

            'if And and a column does not belong, then can cancel the rest of the loop
            If meFilterCondition = FilterConditionType.And AndAlso lblnBelongs = False Then Exit While

            'if Or and the column does belong, then can cancel the rest of the loop
            If meFilterCondition = FilterConditionType.Or AndAlso lblnBelongs = True Then Exit While

        End While
        RecordBelongs = lblnBelongs
    End Function
    Public Function GetEnumerator() As IEnumerator
        Return mhashFilters.Values.GetEnumerator()
    End Function
    Public Function Item(pstrName As String) As IFilter
        Return CType(mhashFilters(pstrName), IFilter)
    End Function
    ''' <summary>
    ''' A Nothing filter or an already used name is ignored, so the first filter added under a name
    ''' stays.
    ''' </summary>
    Public Sub Add(poFilter As IFilter)
        If poFilter IsNot Nothing Then
            If Contains(poFilter.Name) = False Then
                mhashFilters.Add(poFilter.Name, poFilter)
            End If
        End If
    End Sub
    Public Function Contains(pstrName As String) As Boolean
        Return mhashFilters.Contains(pstrName)
    End Function
    Public Function Count() As Long
        Return mhashFilters.Count
    End Function
    Public Sub Remove(pstrName As String)
        ' Hashtable.Remove does nothing for an absent key and throws for a Nothing key; that
        ' exception is caught, so Remove never raises.
        Try
            mhashFilters.Remove(pstrName)
        Catch ex As Exception

        End Try

    End Sub
End Class
