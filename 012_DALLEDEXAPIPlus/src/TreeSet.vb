Imports DALLEDEX.T4Grid.Types

''' <summary>
''' A set kept in its comparer's order, read by index and looked up by a key that the comparer's
''' non-generic Compare accepts (ContractExpiryStrike.Comparer compares strikes with Doubles).
''' </summary>
Public Class TreeSet(Of T)
    Implements IEnumerable(Of T)

    Private ReadOnly moItems As New List(Of T)
    Private ReadOnly moComparer As IComparer(Of T)

    Public Sub New(ByVal poComparer As IComparer(Of T))
        moComparer = If(poComparer, Comparer(Of T).Default)
    End Sub

    ''' <summary>Adds the item in order; False (and no change) when an equal item is there.</summary>
    Public Function Add(ByVal item As T) As Boolean
        Dim i As Integer = moItems.BinarySearch(item, moComparer)
        If i >= 0 Then Return False
        moItems.Insert(Not i, item)
        Return True
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As T
        Get
            Return moItems(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moItems.Count
        End Get
    End Property

    Private Function CompareKey(ByVal item As T, ByVal key As Object) As Integer
        If TypeOf key Is T Then Return moComparer.Compare(item, DirectCast(key, T))
        Return DirectCast(moComparer, IComparer).Compare(item, key)
    End Function

    ''' <summary>The index of the item equal to key, else the complement of where it would go.</summary>
    Private Function Find(ByVal key As Object) As Integer
        Dim lo As Integer = 0
        Dim hi As Integer = moItems.Count - 1
        While lo <= hi
            Dim mid As Integer = lo + (hi - lo) \ 2
            Dim c As Integer = CompareKey(moItems(mid), key)
            If c = 0 Then Return mid
            If c < 0 Then lo = mid + 1 Else hi = mid - 1
        End While
        Return Not lo
    End Function

    Public Function TryFindValue(ByVal key As Object, ByRef value As T) As Boolean
        Dim i As Integer = Find(key)
        If i < 0 Then Return False
        value = moItems(i)
        Return True
    End Function

    ''' <summary>
    ''' The items on either side of key: the item itself at both ends when it is there, the
    ''' first or last item at both ends when key lies outside, the empty range when the set is.
    ''' </summary>
    Public Function TryFindNearestItems(ByVal key As Object, ByRef poRange As Range(Of T)) As Boolean
        If moItems.Count = 0 Then
            poRange = Range(Of T).Empty
            Return False
        End If
        Dim i As Integer = Find(key)
        If i >= 0 Then
            poRange = New Range(Of T)(moItems(i), moItems(i))
        Else
            Dim ins As Integer = Not i
            If ins = 0 Then
                poRange = New Range(Of T)(moItems(0), moItems(0))
            ElseIf ins >= moItems.Count Then
                poRange = New Range(Of T)(moItems(moItems.Count - 1), moItems(moItems.Count - 1))
            Else
                poRange = New Range(Of T)(moItems(ins - 1), moItems(ins))
            End If
        End If
        Return True
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return moItems.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moItems.GetEnumerator()
    End Function
End Class
