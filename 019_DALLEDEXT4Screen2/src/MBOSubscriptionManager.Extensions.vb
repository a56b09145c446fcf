Imports System.Runtime.CompilerServices

''' <summary>
''' ForEach over any sequence, as MBOSubscriptionManager uses it on its market dictionaries.
''' </summary>
Friend Module MBOEnumerableExtensions

    <Extension()>
    Friend Sub ForEach(Of T)(ByVal poItems As IEnumerable(Of T), ByVal poAction As Action(Of T))
        For Each loItem As T In poItems
            poAction(loItem)
        Next
    End Sub

End Module
