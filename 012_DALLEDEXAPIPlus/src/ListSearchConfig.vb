' Saves ListSearch popup state to XML: the last search text, the favorites checkbox and
' comma-separated keys of the favorite and recent items. It also converts between those key
' strings and ListItem flags. SaveSettings replaces any ListSearchConfig element under the node
' with a new one built from attributes, and LoadSettings reads the first such element back.
' SetItemRecentsAndFavorites copies the stored keys onto items before a popup, and
' UpdateConfigRecentsAndFavorites rebuilds the strings from items afterwards. Keys are matched to
' ListItem.Key exactly, with case.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' Used to store config info for use with ListSearch.  The init of this class needs to be placed somewhere that is initialized after
''' the serialize/deserialize system is complete.  A good place is in the ConfigSettings child classes.
''' </summary>
''' <remarks></remarks>
Public Class ListSearchConfig
    Implements ISettings


    <DefaultValue("")>
    Public Property Search As String = ""

    <DefaultValue("")>
    Public Property Favorites As String = ""

    <DefaultValue(False)>
    Public Property FavoritesChecked As Boolean = False


    Private mstrRecents As String = ""

    <DefaultValue("")>
    Public Property Recents As String
        Get
            Return mstrRecents
        End Get
        Set(value As String)
            mstrRecents = value
        End Set
    End Property


    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Try

            If poNode IsNot Nothing Then
                Dim olExistingList As XmlNodeList
                Dim olOldNode As XmlNode
                Dim olSearchNode As XmlNode

                olExistingList = poNode.SelectNodes("descendant-or-self::ListSearchConfig")
                ' Removes earlier elements first, so repeated saves leave one ListSearchConfig
                ' element instead of adding more.
                For Each olOldNode In olExistingList
                    poNode.RemoveChild(olOldNode)
                Next

                ' Created in poNode's document with no namespace, so LoadSettings' unprefixed
                ' XPath finds it.
                olSearchNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "ListSearchConfig", "")

                XMLUtil.SaveAttribute(olSearchNode, "Search", Search)
                XMLUtil.SaveAttribute(olSearchNode, "Favorites", Favorites)

                ' The attribute is written only when True, and LoadSettings reads a missing
                ' attribute as False.
                If FavoritesChecked = True Then
                    XMLUtil.SaveAttribute(olSearchNode, "FavoritesChecked", "True")
                End If

                XMLUtil.SaveAttribute(olSearchNode, "Recents", Recents)

                poNode.AppendChild(olSearchNode)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        ' A Nothing node, or a node with no ListSearchConfig element, leaves all current values
        ' unchanged. A missing attribute resets that property to its default.
        If poNode IsNot Nothing Then
            Dim olSearchNode As XmlNode
            ' The first match in document order is used, which is poNode itself when it is a
            ' ListSearchConfig element.
            olSearchNode = poNode.SelectSingleNode("descendant-or-self::ListSearchConfig")

            If olSearchNode IsNot Nothing Then
                Search = XMLUtil.GetAttribute(olSearchNode, "Search", "")
                Favorites = XMLUtil.GetAttribute(olSearchNode, "Favorites", "")

                ' Only the exact text "True" sets the flag. Any other value clears
                ' FavoritesChecked.
                If XMLUtil.GetAttribute(olSearchNode, "FavoritesChecked", "False") = "True" Then
                    FavoritesChecked = True
                Else
                    FavoritesChecked = False
                End If

                Recents = XMLUtil.GetAttribute(olSearchNode, "Recents", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrites both flags on every item, setting each exactly when the item's Key appears in the
    ''' matching comma list. For example, with Favorites "a,b" and item keys "a" and "c", "a"
    ''' becomes a favorite and "c" is cleared. The ListItem setters keep the timestamps of items
    ''' that were already flagged and stamp items that are newly flagged.
    ''' </summary>
    Public Shared Sub SetItemRecentsAndFavorites(ByVal items As List(Of ListItem), ByVal config As ListSearchConfig)
        If items IsNot Nothing AndAlso config IsNot Nothing Then
            Dim olFavoriteSet As HashSet(Of String) = New HashSet(Of String)
            Dim astrFavorites As String() = Split(config.Favorites, ",")

            For Each s As String In astrFavorites
                olFavoriteSet.Add(s)
            Next

            Dim olRecentSet As HashSet(Of String) = New HashSet(Of String)
            Dim astrRecents As String() = Split(config.Recents, ",")

            For Each s As String In astrRecents
                olRecentSet.Add(s)
            Next

            For Each item As ListItem In items
                If olFavoriteSet.Contains(item.Key) = True Then
                    item.IsFavorite = True
                Else
                    item.IsFavorite = False
                End If

                If olRecentSet.Contains(item.Key) = True Then
                    item.IsRecent = True
                Else
                    item.IsRecent = False
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Lists keys in the order of the items, not by recency, so the saved Recents order tells
    ''' nothing about age. With no flagged items both strings become empty.
    ''' </summary>
    Public Shared Sub UpdateConfigRecentsAndFavorites(ByVal items As List(Of ListItem), ByVal config As ListSearchConfig)
        If items IsNot Nothing AndAlso config IsNot Nothing Then
            Dim strFavorites As New List(Of String)
            Dim strRecents As New List(Of String)

            For Each item As ListItem In items
                If item.IsFavorite = True Then
                    strFavorites.Add(item.Key)
                End If

                If item.IsRecent = True Then
                    strRecents.Add(item.Key)
                End If
            Next

            Dim astrFavorites As String() = strFavorites.ToArray
            Dim astrRecents As String() = strRecents.ToArray

            config.Recents = Join(astrRecents, ",")
            config.Favorites = Join(astrFavorites, ",")
        End If
    End Sub

End Class
