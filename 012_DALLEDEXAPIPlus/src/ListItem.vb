' Wraps an object for a searchable list, together with a key, a set of search terms and favorite
' and recent flags. The Search setter stores terms trimmed and lowercased, so filtering can
' compare them against lowercased search text. The flag setters record a time from
' HighResolutionDateTime.Now only when a flag turns on, and clear the time when it turns off;
' ListSearch.UpdateRecents sorts by that time. Equality depends only on the wrapped Item, which is
' how List.Contains and IndexOf in ListSearch find an entry.
Option Strict On
Option Explicit On

''' <summary>
''' Represents a distinct item to place into the ListSearch control
''' </summary>
''' <remarks></remarks>
Public Class ListItem
    Implements IEquatable(Of ListItem)

    ''' <summary>
    ''' Gets the item
    ''' </summary>
    ''' <remarks></remarks>
    Public Item As Object
    ''' <summary>
    ''' Set only by the first constructor; the display-only constructor leaves it Nothing.
    ''' ListSearchConfig matches saved favorite and recent keys against this value.
    ''' </summary>
    Public ReadOnly Key As String

    ''' <summary>
    ''' The same set instance is kept for the object's lifetime; the Search setter clears and
    ''' refills it rather than replacing it, so a reference from the getter sees later changes.
    ''' </summary>
    Private moSearch As New HashSet(Of String)
    Private mdtLastRecentChangeTime As Nullable(Of Date) = Nothing
    Private mdtLastFavoriteChangeTime As Nullable(Of Date) = Nothing

    Private mblnFav As Boolean = False
    Private mblnRecent As Boolean = False

    Public Sub New(ByVal key As String, ByVal obj As Object, ByVal ParamArray search As String())
        Item = obj
        Me.Key = key

        ' This local shadows the field. It is handed to the Search setter so that the terms are
        ' normalized. Terms that match after normalizing collapse into one, so " Foo" and "foo"
        ' both become the single entry "foo".
        Dim moSearch As New HashSet(Of String)()

        For Each s As String In search
            moSearch.Add(s)
        Next

        Me.Search = moSearch
    End Sub

    ''' <summary>
    ''' Uses the display string itself as Item and leaves Key Nothing, so this item cannot match any
    ''' saved favorite or recent key.
    ''' </summary>
    Public Sub New(ByVal display As String, ByVal ParamArray search As String())
        Item = display

        Dim moSearch As New HashSet(Of String)()

        For Each s As String In search
            moSearch.Add(s)
        Next

        Me.Search = moSearch
    End Sub

    Public Property Search As HashSet(Of String)
        Get
            Return moSearch
        End Get
        Set(value As HashSet(Of String))
            moSearch.Clear()
            For Each s As String In value
                ' Null and whitespace-only terms are dropped rather than stored.
                If Not String.IsNullOrWhiteSpace(s) Then
                    moSearch.Add(s.ToLower.Trim)
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when there is no Item, so the list never shows a blank object's
    ''' text.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        If Item IsNot Nothing Then
            Return Item.ToString
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Two ListItems are equal when their Item values are equal by Item.Equals; Key, search terms
    ''' and flags are ignored. Any argument that is not a ListItem gives False.
    ''' </summary>
    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        Dim olItem As ListItem = Nothing

        olItem = TryCast(obj, ListItem)

        If olItem IsNot Nothing Then
            If olItem.Item.Equals(Item) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sends the typed IEquatable call through the Object overload so that both give the same
    ''' answer.
    ''' </summary>
    Public Overloads Function Equals1(ByVal other As ListItem) As Boolean Implements IEquatable(Of ListItem).Equals
        Return Equals(CObj(other))
    End Function

    Public ReadOnly Property LastRecentChangeTime As Nullable(Of Date)
        Get
            Return mdtLastRecentChangeTime
        End Get
    End Property

    Public ReadOnly Property LastFavoriteChangeTime As Nullable(Of Date)
        Get
            Return mdtLastFavoriteChangeTime
        End Get
    End Property

    Private Sub UpdateRecentTime()
        mdtLastRecentChangeTime = HighResolutionDateTime.Now
    End Sub

    Private Sub UpdateLastFavoriteChangeTime()
        mdtLastFavoriteChangeTime = HighResolutionDateTime.Now
    End Sub

    Private Sub ClearRecentTime()
        mdtLastRecentChangeTime = Nothing
    End Sub

    Private Sub ClearLastFavoriteChangeTime()
        mdtLastFavoriteChangeTime = Nothing
    End Sub

    Public Property IsFavorite As Boolean
        Get
            Return mblnFav
        End Get
        Set(value As Boolean)
            ' Assigning the current value again changes nothing, so marking an item as a favorite
            ' a second time keeps its original timestamp.
            If mblnFav <> value Then
                mblnFav = value
                If mblnFav = True Then
                    UpdateLastFavoriteChangeTime()
                Else
                    ClearLastFavoriteChangeTime()
                End If
            End If
        End Set
    End Property


    Public Property IsRecent As Boolean
        Get
            Return mblnRecent
        End Get
        Set(value As Boolean)
            ' Only a change from False to True stamps a new time, which makes this item the newest
            ' recent. Setting False removes the time, so the item sorts last if it is later made
            ' recent again without a stamp.
            If mblnRecent <> value Then
                mblnRecent = value

                If mblnRecent = True Then
                    UpdateRecentTime()
                Else
                    ClearRecentTime()
                End If
            End If
        End Set
    End Property

End Class
