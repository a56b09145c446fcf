''' <summary>
''' A list that keeps its items in the order added and also finds them by a string key.
''' Enumerating gives the items.
''' </summary>
Public Class HashArrayList
    Implements ICollection

    ''' <summary>
    ''' Three collections kept in step: moItems and moKeys hold the item and its key at the same
    ''' index, and moHash maps each key to that item. Every method below changes all three together
    ''' so indexes and keys keep matching.
    ''' </summary>
    Private ReadOnly moItems As New ArrayList
    Private ReadOnly moKeys As New List(Of String)
    Private ReadOnly moHash As New Dictionary(Of String, Object)

    Public Sub Add(ByVal poValue As Object, ByVal psKey As String)
        ' The dictionary is written first. A duplicate or Nothing key throws here, before either
        ' list grows, so the three collections stay aligned.
        moHash.Add(psKey, poValue)
        moItems.Add(poValue)
        moKeys.Add(psKey)
    End Sub

    Public Function Contains(ByVal psKey As String) As Boolean
        ' Checked for Nothing first, because a Dictionary lookup with a null key throws.
        Return psKey IsNot Nothing AndAlso moHash.ContainsKey(psKey)
    End Function

    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As Object
        Get
            Return moItems(piIndex)
        End Get
    End Property

    ''' <summary>The item with that key, or Nothing.</summary>
    Default Public ReadOnly Property Item(ByVal psKey As String) As Object
        Get
            Dim loValue As Object = Nothing
            ' TryGetValue leaves loValue as Nothing for an unknown key. A Nothing key skips the
            ' lookup, which would otherwise throw.
            If psKey IsNot Nothing Then moHash.TryGetValue(psKey, loValue)
            Return loValue
        End Get
    End Property

    Public Sub Remove(ByVal piIndex As Integer)
        ' The key is read at the index before anything is removed, so the hash entry goes with the
        ' list entries. An out-of-range index throws here, before any collection changes.
        moHash.Remove(moKeys(piIndex))
        moKeys.RemoveAt(piIndex)
        moItems.RemoveAt(piIndex)
    End Sub

    Public Sub Remove(ByVal psKey As String)
        ' An unknown key returns before the lists are touched. Add keeps keys unique, so IndexOf
        ' finds the one matching position.
        If psKey Is Nothing OrElse Not moHash.Remove(psKey) Then Return
        Dim liIndex As Integer = moKeys.IndexOf(psKey)
        moKeys.RemoveAt(liIndex)
        moItems.RemoveAt(liIndex)
    End Sub

    Public Sub Clear()
        moHash.Clear()
        moKeys.Clear()
        moItems.Clear()
    End Sub

    Public ReadOnly Property Count As Integer Implements ICollection.Count
        Get
            Return moItems.Count
        End Get
    End Property

    Public ReadOnly Property Values As ICollection
        Get
            ' Returns the inner list itself, not a copy, so callers see later adds and removes.
            ' CloneArrayPreserve gives a snapshot instead.
            Return moItems
        End Get
    End Property

    ''' <summary>A copy of the items, in order.</summary>
    Public Function CloneArrayPreserve() As ArrayList
        Return New ArrayList(moItems)
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        moItems.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            ' The item list's own sync root, so locking it locks the same object that guards
            ' moItems.
            Return moItems.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moItems.GetEnumerator()
    End Function

End Class
