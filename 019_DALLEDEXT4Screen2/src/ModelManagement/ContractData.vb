' Holds a list of contract data records under a string identifier, and For Each over a
' ContractData walks those records directly through the non-generic enumerator. Each record keeps
' an integer expiry, a Deleted value and a string payload, all fixed at construction.
Option Strict On

Imports System.Collections
Imports System.Collections.Generic
Imports DALLEDEX.APIPlus

Namespace ModelManagement
    Public Class ContractData
        Implements IEnumerable

        Public ReadOnly UniqueID As String
        Public ReadOnly Data As List(Of ContractDataRecord)

        Public Sub New(uniqueid As String, data As List(Of ContractDataRecord))
            ' A null, empty or whitespace-only id is stored as an empty string, so UniqueID is
            ' never Nothing.
            If Not String.IsNullOrWhiteSpace(uniqueid) Then Me.UniqueID = uniqueid Else Me.UniqueID = ""
            ' The caller's list is held by reference, so later changes to it show through Data and
            ' through enumeration.
            Me.Data = data
        End Sub

        ''' <summary>
        ''' Items come back typed as Object, in list order.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Data.GetEnumerator
        End Function
    End Class

    Public Class ContractDataRecord
        Public ReadOnly Expiry As Integer
        Public ReadOnly Deleted As Deleted
        Public ReadOnly Data As String

        Sub New(expiry As Integer, deleted As Deleted, data As String)
            Me.Expiry = expiry
            Me.Data = data
            Me.Deleted = deleted
        End Sub

    End Class


End Namespace
