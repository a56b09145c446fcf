' Button that opens a popup search form over its items and keeps the chosen item between popups.
' On a click, the favorites and recents stored in Config are applied to the items, and the form is
' filled and shown just below the button. When the popup closes, its selection is copied back,
' SelectedItemChanged is raised if the reference differs, and the item flags, search text and
' favorites checkbox are written back into Config. Without a Config, only the selection carries
' over from one popup to the next. UpdateRecents keeps at most five recent items.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Util

''' <summary>
''' Control which displays selected item in the form of a button.  Clicking the button displays a form to search all available items and choose
''' one to select.  The selected item is stored in moSelectedItem.  This stored item is preserved between multiple popups.
''' </summary>
''' <remarks></remarks>
Public Class ListSearch
    Inherits BetterButton2
    Implements IEnumerable


    ''' <summary>
    ''' Holds the ListItem instances themselves, so flags set by the config helpers or the popup
    ''' stay on them between clicks.
    ''' </summary>
    Private moItems As New List(Of ListItem)

    ''' <summary>
    ''' Raised when moSelectedItem changes due to being selected in the popup.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SelectedItemChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private mdtMostRecentFavoriteChange As Nullable(Of Date) = Nothing
    Private mblnRecentsApplied As Boolean = False
    Private moConfig As ListSearchConfig

    Private mstrItemGroupDescription As String = "All"
    Private moSelectedItem As ListItem

    Public Property Config As ListSearchConfig
        Get
            Return moConfig
        End Get
        Set(value As ListSearchConfig)
            moConfig = value
        End Set
    End Property

    Public Sub SetItems(ByVal list As List(Of DALLEDEX.APIPlus.ListItem))
        ' A Nothing list is ignored and the current items are kept. The elements are copied, so
        ' later changes to the caller's list do not affect this one.
        If list IsNot Nothing Then
            moItems.Clear()
            moItems.AddRange(list)
        End If
    End Sub

    Public Sub Add(ByVal item As ListItem)
        ' No duplicate check is made; an equal item can be added twice.
        moItems.Add(item)
    End Sub


    Public Property ItemGroupDescription As String
        Get
            Return mstrItemGroupDescription
        End Get
        Set(value As String)
            mstrItemGroupDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Overrides the click event to create and display the popup control.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)

        Try


            Dim moListSearch As New frmListSearch()
            moListSearch.OverrideGlobalFlatStyle = Me.OverrideGlobalFlatStyle
            moListSearch.ItemGroupDescription = mstrItemGroupDescription
            moListSearch.Config = moConfig
            ' Passes the previous selection so the popup can start on it.
            moListSearch.SelectedItem = moSelectedItem

            ' With no Config, the popup keeps its own defaults for search text and the favorites
            ' checkbox.
            If moConfig IsNot Nothing Then
                moListSearch.Search = moConfig.Search
                moListSearch.FavoritesChecked = moConfig.FavoritesChecked
            End If

            ' Must run before SetItems so the popup shows the flags loaded from Config. With a
            ' Nothing Config the helper leaves the flags as they are.
            ListSearchConfig.SetItemRecentsAndFavorites(moItems, moConfig)
            moListSearch.SetItems(moItems)

            Dim olOwner As Form = Me.FindForm

            mdtMostRecentFavoriteChange = HighResolutionDateTime.Now
            ' Location is relative to the parent, so the parent converts the button's bottom-left
            ' corner to screen coordinates. The result arrives in mPopupHelper_PopupClosed.
            PopupHelper.ShowPopup(olOwner, moListSearch, Me.Parent.PointToScreen(New Point(Me.Location.X, Me.Location.Y + Me.Height)), AddressOf mPopupHelper_PopupClosed)
        Catch ex As Exception
            ' Failures while opening are traced, not rethrown, so a click never raises an
            ' exception to the caller.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Private Sub mPopupHelper_PopupClosed(sender As Object, e As PopupHelper.PopupClosedEventArgs)
        Dim olPopup As frmListSearch = TryCast(e.Popup, frmListSearch)
        If olPopup IsNot Nothing Then


            Dim olItem As ListItem = olPopup.SelectedItem
            ' Compares references, not Equals. A Nothing result also replaces an existing
            ' selection and raises the event.
            If olItem IsNot moSelectedItem Then
                moSelectedItem = olItem
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            End If

            If moConfig IsNot Nothing Then
                ' Writes the flag changes back to Config together with the popup's search text and
                ' checkbox, so the next click restores the same state.
                ListSearchConfig.UpdateConfigRecentsAndFavorites(moItems, moConfig)

                moConfig.Search = olPopup.Search
                moConfig.FavoritesChecked = olPopup.FavoritesChecked
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks the item up by Equals, which matches on the wrapped Item, and keeps the list's own
    ''' instance so its flags match what the popup shows. An item that is not found clears the
    ''' selection. No SelectedItemChanged event is raised here.
    ''' </summary>
    Public Sub SetSelectedItem(ByVal item As ListItem, ByVal forcerecent As Boolean)
        If moItems.Contains(item) Then
            moSelectedItem = moItems(moItems.IndexOf(item))
            If forcerecent Then
                moSelectedItem.IsRecent = True
            End If
            UpdateRecents(moItems)
        Else
            moSelectedItem = Nothing
        End If
    End Sub

    Public ReadOnly Property SelectedItem As ListItem
        Get
            Return moSelectedItem
        End Get
    End Property

    ''' <summary>
    ''' Sorts the recent items newest first by LastRecentChangeTime, with timeless items last, then
    ''' clears IsRecent from the sixth item on. For example, with seven recents the two oldest lose
    ''' the flag, and their times are cleared as well.
    ''' </summary>
    Public Shared Sub UpdateRecents(ByVal items As List(Of ListItem))
        Try

            If items IsNot Nothing Then
                Dim olItemsNoRecent As New List(Of ListItem)
                Dim olItemsRecent As New List(Of ListItem)

                For Each item As ListItem In items
                    If item.IsRecent = True Then
                        olItemsRecent.Add(item)
                    End If
                Next

                olItemsRecent.Sort(Function(x, y)
                                       If x.LastRecentChangeTime Is Nothing AndAlso y.LastRecentChangeTime Is Nothing Then
                                           Return 0
                                       ElseIf x.LastRecentChangeTime Is Nothing Then
                                           Return 1
                                       ElseIf y.LastRecentChangeTime Is Nothing Then
                                           Return -1
                                       Else
                                           ' Compares y against x so that the order is descending,
                                           ' newest first.
                                           Return y.LastRecentChangeTime.Value.CompareTo(x.LastRecentChangeTime.Value)
                                       End If
                                   End Function)

                ' With five or fewer recents the loop body never runs.
                For i As Integer = 5 To olItemsRecent.Count - 1
                    Dim olItem As ListItem = olItemsRecent(i)
                    olItem.IsRecent = False
                Next
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the internal list directly; calling Add during enumeration makes the
        ' enumerator throw.
        Return moItems.GetEnumerator

    End Function

End Class
