Imports System.Collections.Concurrent
Imports DALLEDEX.APIPlus

Namespace ModelManagement

    ''' <summary>
    ''' This is a single process-wide instance, created by the shared constructor. The private
    ''' constructor prevents any other instance.
    ''' </summary>
    Class SnapshotCache

        Implements IDisposable

        Public Shared ReadOnly Instance As SnapshotCache

        Shared Sub New()

            Instance = New SnapshotCache

        End Sub

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Instance is assigned once in the shared constructor and is ReadOnly, so this returns
        ''' True once the type is initialised.
        ''' </summary>
        Public Shared ReadOnly Property HasInstance() As Boolean
            Get
                If Instance IsNot Nothing Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private mbIsDisposed As Boolean = False
        ''' <summary>
        ''' ConcurrentDictionary lets Add, TryGet and Clear run from several threads without a lock.
        ''' For one key, the last Add wins.
        ''' </summary>
        Private moCache As ConcurrentDictionary(Of String, ContractSnapshotData) = New ConcurrentDictionary(Of String, ContractSnapshotData)

        ' IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            If (Not Me.mbIsDisposed) Then
                mbIsDisposed = True
            End If
        End Sub

        Public Sub Add(ByVal contractkey As String, data As ContractSnapshotData)

            ' Nothing data is ignored and leaves any existing entry in place. A Nothing key throws
            ' ArgumentNullException.
            If data IsNot Nothing Then
                moCache(contractkey) = data
            End If
        End Sub

        ''' <summary>
        ''' Clear the cache
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Clear()
            moCache.Clear()
        End Sub

        ''' <summary>
        ''' Tries to set parameter "data" with the cached snapshot for the contract key;
        ''' returns false when there is no entry.
        ''' </summary>
        ''' <param name="contractkey"></param>
        ''' <param name="data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TryGetContractSnapshotData(contractkey As String, ByRef data As ContractSnapshotData) As Boolean
            Return moCache.TryGetValue(contractkey, data)
        End Function

    End Class

End Namespace
