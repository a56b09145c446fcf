' Keeps a set of named grid layouts, indexed by name in a dictionary and in insertion order in a
' list, and tracks which one is selected. Layouts must be added before LoadSettings, which applies
' only those saved GridLayout elements whose LayoutName matches an existing layout. SaveSettings
' writes each layout in list order. SelectPerfGridLayout keeps the Selected flags in step with the
' current layout.
Imports DALLEDEX.APIPlus
Imports System.Xml

Public Class PerfGridLayoutList
    Implements [ISettings]
    'list of layouts kept in collection and by hash for simplcity
    Private mhashPerfGridLayoutList As New Dictionary(Of String, PerfGridLayout)
    Private mlistPerfGridLayoutList As New List(Of PerfGridLayout)

    Private moPerfGridLayout As PerfGridLayout

    Public ReadOnly Property SelectedPerfGridLayout() As PerfGridLayout
        Get
            Return moPerfGridLayout
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return mlistPerfGridLayoutList.GetEnumerator()

    End Function

    Default Public ReadOnly Property Item(ByVal pstrLayoutName As String) As PerfGridLayout
        Get
            If Exists(pstrLayoutName) Then
                Return mhashPerfGridLayoutList.Item(pstrLayoutName)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indices past the end give Nothing; a negative index is passed on to the list, which throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As PerfGridLayout
        Get
            If index <= mlistPerfGridLayoutList.Count - 1 Then
                Return mlistPerfGridLayoutList.Item(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clears Selected on every layout before setting it on the chosen one, so at most one flag is
    ''' set afterwards. An unknown name clears the current layout but leaves the flags unchanged.
    ''' </summary>
    Public Function SelectPerfGridLayout(ByVal pstrLayoutName As String) As PerfGridLayout
        'set currently selected layout if it exists
        Dim returnLayout As PerfGridLayout = Nothing
        If Exists(pstrLayoutName) Then
            moPerfGridLayout = mhashPerfGridLayoutList.Item(pstrLayoutName)
            For Each layout As PerfGridLayout In mhashPerfGridLayoutList.Values
                layout.Selected = False
            Next
            moPerfGridLayout.Selected = True
            returnLayout = moPerfGridLayout
        Else
            moPerfGridLayout = Nothing
        End If

        Return returnLayout

    End Function

    ''' <summary>
    ''' A layout with an existing name replaces the old one in both collections and goes to the end
    ''' of the list, so a replacement changes enumeration order. Nothing and blank or whitespace
    ''' names are ignored.
    ''' </summary>
    Public Sub Add(ByVal poPerfGridLayout As PerfGridLayout)
        'can add or overwrite an entire layout
        If Not poPerfGridLayout Is Nothing Then
            If Trim(poPerfGridLayout.LayoutName) <> "" Then

                Try
                    If Exists(poPerfGridLayout.LayoutName) Then
                        Dim poLayout As PerfGridLayout = Nothing
                        If mhashPerfGridLayoutList.TryGetValue(poPerfGridLayout.LayoutName, poLayout) Then
                            mhashPerfGridLayoutList.Remove(poLayout.LayoutName)
                            mlistPerfGridLayoutList.Remove(poLayout)
                        End If
                    End If
                    mhashPerfGridLayoutList.Item(poPerfGridLayout.LayoutName) = poPerfGridLayout
                    mlistPerfGridLayoutList.Add(poPerfGridLayout)
                Catch ex As Exception
                    '''' list item already exists duplicate keys, etc
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the earliest layout still in the list; firstlayout is left untouched when the list
    ''' is empty.
    ''' </summary>
    Public Function TryGetFirstLayout(ByRef firstlayout As PerfGridLayout) As Boolean
        Dim trygetfirstlayoutSucceeded As Boolean = False
        If mlistPerfGridLayoutList.Count > 0 Then
            firstlayout = mlistPerfGridLayoutList(0)
            trygetfirstlayoutSucceeded = True
        End If
        Return trygetfirstlayoutSucceeded
    End Function

    Public Function Exists(ByVal pstrLayoutName As String) As Boolean
        Return mhashPerfGridLayoutList.ContainsKey(pstrLayoutName)
    End Function

    Public Function Count() As Long
        Return mhashPerfGridLayoutList.Count
    End Function

    Public Sub Remove(ByVal pstrLayoutName As String)

        Try
            Dim poLayout As PerfGridLayout = Nothing
            If mhashPerfGridLayoutList.TryGetValue(pstrLayoutName, poLayout) Then
                mhashPerfGridLayoutList.Remove(poLayout.LayoutName)
                mlistPerfGridLayoutList.Remove(poLayout)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saved elements whose name matches no layout are skipped. A layout whose Selected attribute
    ''' reads true becomes current; if several do, the last one read wins. Other layouts' Selected
    ''' flags are not cleared here.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing) Implements [ISettings].LoadSettings
        Dim strLayoutName As String
        Dim poLayout As PerfGridLayout

        Try
            If Not poNode Is Nothing Then
                For Each poGridLayoutNode As XmlNode In poNode.ChildNodes
                    If poGridLayoutNode.Name = "GridLayout" Then
                        strLayoutName = GetAttribute(poGridLayoutNode, "LayoutName", "")
                        poLayout = Item(strLayoutName)
                        If poLayout IsNot Nothing Then
                            poLayout.LoadSettings(poGridLayoutNode)

                            If poLayout.Selected Then
                                moPerfGridLayout = poLayout
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine("CoreGridLyoutList::LoadSettings Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each layout appends its own GridLayout child under poNode, so the node's children follow the
    ''' list order.
    ''' </summary>
    Public Sub SaveSettings(poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements [ISettings].SaveSettings
        Try
            For Each poLayout As PerfGridLayout In mlistPerfGridLayoutList
                poLayout.SaveSettings(poNode, False)
            Next
        Catch ex As Exception
            Trace.WriteLine("CoreGridLyoutList::SaveSettings Error: " & ex.ToString, "Error")
        End Try
    End Sub

End Class
