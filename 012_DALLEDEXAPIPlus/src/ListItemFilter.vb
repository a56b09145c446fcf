' Decides, row by row, whether the list search grid filters a row out. The constructor gives the
' RowData columns that hold the ListItem and its group caption. The search text is lowercased and
' trimmed once, to match the form of the terms that ListItem stores. A row is filtered when it is
' in the excluded recents group, when only favorites are wanted and its item is not one, or when
' none of its terms contains the search text (or ends with it, in EndsWith mode).
Option Strict On
Option Explicit On

Imports DALLEDEX.T4Grid


''' <summary>
''' Used to filter the grid view in ListSearch
''' </summary>
''' <remarks></remarks>
Public Class ListItemFilter
    Implements IRowFilter

    Private miGroupRowDataIndex As Integer = 0
    Private msRecentGroupDisplay As String = ""
    Private mstrSearch As String
    Private mblnExcludeNonFavorites As Boolean = False
    Private mblnExcludeRecentsGroup As Boolean = False
    Private miItemIndex As Integer = 0
    Private mblnEndsWith As Boolean = False

    Public Sub New(ByVal grouprowdataindex As Integer, ByVal recentgroupdisplay As String, ByVal itemindex As Integer, ByVal search As String, ByVal excluderecentsgroup As Boolean, ByVal excludenonfavorites As Boolean, ByVal endswith As Boolean)
        miGroupRowDataIndex = grouprowdataindex
        msRecentGroupDisplay = recentgroupdisplay
        miItemIndex = itemindex
        ' Normalized here once rather than for every row. A Nothing search throws at this point.
        mstrSearch = search.ToLower.Trim()
        mblnExcludeNonFavorites = excludenonfavorites
        mblnExcludeRecentsGroup = excluderecentsgroup
        mblnEndsWith = endswith
    End Sub

    Public Function IsFiltered(row As T4Grid.GridRow) As Boolean Implements IRowFilter.IsFiltered
        Dim blnFiltered As Boolean = False
        ' A row whose item column does not hold a ListItem is never filtered.
        Dim olListItem As ListItem = TryCast(row.RowData(miItemIndex), ListItem)

        If olListItem IsNot Nothing Then
            Dim strGroupDisplay As String = ""
            ' The group caption is compared exactly, with case, against the recents group caption
            ' given to the constructor.
            strGroupDisplay = row.RowData(miGroupRowDataIndex).ToString()


            If mblnExcludeRecentsGroup = True AndAlso strGroupDisplay.Equals(msRecentGroupDisplay) Then
                blnFiltered = True
            ElseIf mblnExcludeNonFavorites = True AndAlso olListItem.IsFavorite = False Then
                blnFiltered = True
            Else
                ' Starts as filtered, and the first matching term clears it. For example, with
                ' terms {"apple","grape"} and search "pl", Contains mode keeps the row through
                ' "apple", but EndsWith mode filters it. An item with no terms always stays
                ' filtered.
                blnFiltered = True
                For Each s As String In olListItem.Search
                    If mblnEndsWith = True Then
                        If s.EndsWith(mstrSearch) = True Then
                            blnFiltered = False
                            Exit For
                        End If
                    Else
                        If s.Contains(mstrSearch) Then
                            blnFiltered = False
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        Return blnFiltered
    End Function

End Class
