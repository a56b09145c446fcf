''' <summary>
''' Keeps items in random order. Each added item gets a random Single key from Rnd and is stored in
''' a SortedList under that key, so index order and enumeration follow the keys, not insertion
''' order. Search, indexing and removal go to the SortedList, and Insert ignores its index and
''' behaves like Add.
''' </summary>
Public Class RandomArrayList(Of T As Class) : Implements IList(Of T)


	Private moSorted As SortedList(Of Single, T)

	''' <summary>
	''' Randomize seeds Rnd from the system timer once for each constructed generic type.
	''' </summary>
	Shared Sub New()
		Randomize()
	End Sub


	Public Sub New()
		moSorted = New SortedList(Of Single, T)
	End Sub

	Public Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
		Dim ls As Single = Rnd()
		If Not moSorted.ContainsKey(ls) Then
			moSorted.Add(ls, item)
		Else
			' On a key collision the key is shifted by the current count: 0.5 with three items
			' becomes 3.5, which is above every Rnd key in [0, 1), so the item lands near the end.
			' If that shifted key is also taken, SortedList.Add throws ArgumentException.
			moSorted.Add(ls + moSorted.Count, item)
		End If
	End Sub

	Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
		moSorted.Clear()
	End Sub

	Public Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
		Return moSorted.ContainsValue(item)
	End Function

	Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
		moSorted.Values.CopyTo(array, arrayIndex)
	End Sub

	Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
		Get
			Return moSorted.Count
		End Get
	End Property

	Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
		Get
			Return False
		End Get
	End Property

	Public Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
		' Uses the default equality comparer, so the first match in key order is removed.
		Dim lnIndex As Integer = moSorted.IndexOfValue(item)
		If lnIndex < 0 Then
			Return False
		End If
		moSorted.RemoveAt(lnIndex)
		Return True
	End Function

	Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
		Return moSorted.Values.GetEnumerator
	End Function

	Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return moSorted.Values.GetEnumerator
	End Function

	Public Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
		Return moSorted.IndexOfValue(item)
	End Function

	Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
		Add(item)
	End Sub

	Default Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
		Get
			Return moSorted.Values.Item(index)
		End Get
		Set(ByVal value As T)
			' Writes the new value under the existing key at that index, so the item keeps its
			' position.
			moSorted(moSorted.Keys(index)) = value
		End Set
	End Property


	Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
		moSorted.RemoveAt(index)
	End Sub
End Class
