''' <summary>
''' A set of values, each on or off (a multi-select filter such as the spread matrix's markets).
''' Enumerating gives the values in the order added.
''' </summary>
Public Class MuxValue
    Implements IEnumerable

    ''' <summary>
    ''' moValues keeps the order of adding and moStates the on/off flag per value. Both hold the
    ''' same set of values, matched by the values' Equals and GetHashCode.
    ''' </summary>
    Private ReadOnly moValues As New List(Of Object)
    Private ReadOnly moStates As New Dictionary(Of Object, Boolean)

    Public Property Tag As Object

    Public Sub Add(ByVal poValue As Object, ByVal pbActive As Boolean)
        ' Adding a value already present only updates its state. It keeps its first position and
        ' is never listed twice.
        If moStates.ContainsKey(poValue) Then
            moStates(poValue) = pbActive
        Else
            moValues.Add(poValue)
            moStates.Add(poValue, pbActive)
        End If
    End Sub

    Public Sub Remove(ByVal poValue As Object)
        ' The ordered list is touched only when the dictionary actually held the value, so the two
        ' never disagree.
        If moStates.Remove(poValue) Then moValues.Remove(poValue)
    End Sub

    Public Function Contains(ByVal poValue As Object) As Boolean
        Return moStates.ContainsKey(poValue)
    End Function

    Public Sub Clear()
        moValues.Clear()
        moStates.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moValues.Count
        End Get
    End Property

    ''' <summary>False for a value not in the set.</summary>
    Public Function GetState(ByVal poValue As Object) As Boolean
        Dim lbActive As Boolean = False
        ' For a value not in the set, TryGetValue sets lbActive to False.
        moStates.TryGetValue(poValue, lbActive)
        Return lbActive
    End Function

    Public Sub SetState(ByVal poValue As Object, ByVal pbActive As Boolean)
        ' Unlike Add, an unknown value is ignored here rather than inserted.
        If moStates.ContainsKey(poValue) Then moStates(poValue) = pbActive
    End Sub

    Public ReadOnly Property AllStatesActive As Boolean
        Get
            ' All returns True on an empty set, so a filter with no values counts as all active.
            Return moStates.Values.All(Function(b) b)
        End Get
    End Property

    Public ReadOnly Property ActiveValues As List(Of Object)
        Get
            ' A new list in order of adding, e.g. A on, B off, C on gives {A, C}. Changing it does
            ' not change the set.
            Return moValues.Where(Function(v) moStates(v)).ToList()
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moValues.GetEnumerator()
    End Function

End Class

''' <summary>Named constants of the API.</summary>
Public NotInheritable Class T4APIPlusConstants
    Private Sub New()
    End Sub

    Public NotInheritable Class PriceDisplayOption
        Private Sub New()
        End Sub

        Public Const SIGN As Global.DALLEDEX.PriceDisplayOption = Global.DALLEDEX.PriceDisplayOption.ShowSign
        Public Const STANDARD As Global.DALLEDEX.PriceDisplayOption = Global.DALLEDEX.PriceDisplayOption.StandardFormat
    End Class
End Class

Public Enum PositionType
    Invalid = 0
End Enum

Public Enum OutrightPositionDisplay
    None = 0
End Enum
