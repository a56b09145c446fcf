Option Strict On

Imports System.Xml

''' <summary>
'''   A class that associates StackedPerfGridLayouts with settings names.
''' </summary>
Public Class StackedPerfGridLayoutList
    Implements APIPlus.ISettings

    ''' <summary>
    '''   Private variable for holding a list of StackedPerfGridLayout.
    ''' </summary>
    Private ReadOnly moLayouts As New List(Of StackedPerfGridLayout)()

    ''' <summary>
    '''   Initializes the List class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    '''   Returns the number of StackedPerfGridLayout in the List class.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return moLayouts.Count
        End Get
    End Property


    ''' <summary>
    ''' Returns the first layout flagged Selected. If none is flagged it falls back to the first
    ''' layout, so this is Nothing only when the list is empty.
    ''' </summary>
    Public ReadOnly Property SelectedLayout() As StackedPerfGridLayout
        Get

            For Each loLayout In moLayouts
                If loLayout.Selected Then
                    Return loLayout
                End If
            Next
            If moLayouts.Count > 0 Then
                Return moLayouts(0)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    '''   Returns the StackedPerfGridLayout with the given name from the List class.
    ''' </summary>
    ''' <param name="psLayoutName">Layout name.</param>
    ''' <returns>StackedPerfGridLayout.</returns>
    Default Public ReadOnly Property Layout(ByVal psLayoutName As String) As StackedPerfGridLayout
        Get
            ' Returns the first exact name match. Add keeps names unique, so there is at most
            ' one.
            For Each loLayout In moLayouts
                If loLayout.Name = psLayoutName Then
                    Return loLayout
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    '''   Returns the StackedPerfGridLayout at the given index from the List class.
    ''' </summary>
    ''' <param name="index">Layout index.</param>
    ''' <returns>StackedPerfGridLayout.</returns>
    Default Public ReadOnly Property Layout(ByVal index As Integer) As StackedPerfGridLayout
        Get
            ' An index at or past Count returns Nothing instead of throwing.
            If index < moLayouts.Count Then
                Return moLayouts(index)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    '''   Selects the layout with the given name and returns it, or Nothing if no layout matches.
    ''' </summary>
    ''' <param name="psLayoutName">Layout name.</param>
    Public Function SelectLayout(ByVal psLayoutName As String) As StackedPerfGridLayout
        ' Clears Selected on every other layout so at most one stays flagged. With no match
        ' all flags are cleared, and SelectedLayout then falls back to the first layout.
        Dim loSelectedLayout As StackedPerfGridLayout = Nothing
        For Each loLayout In moLayouts
            If loLayout.Name = psLayoutName Then
                loLayout.Selected = True
                loSelectedLayout = loLayout
            Else
                loLayout.Selected = False
            End If
        Next
        Return loSelectedLayout
    End Function

    ''' <summary>
    '''   Adds a StackedPerfGridLayout to the List class.
    ''' </summary>
    Public Sub Add(ByVal poLayout As StackedPerfGridLayout)
        ' Blank or whitespace-only names are ignored without error. A layout with an existing
        ' name replaces the old one and moves to the end of the list, so its position changes
        ' and the old layout's Selected flag goes with it.
        If Trim(poLayout.Name) <> "" Then
            Dim loExistingLayout As StackedPerfGridLayout = Nothing
            For Each loLayout In moLayouts
                If loLayout.Name = poLayout.Name Then
                    loExistingLayout = loLayout
                    Exit For
                End If
            Next
            If loExistingLayout IsNot Nothing Then
                moLayouts.Remove(loExistingLayout)
            End If
            moLayouts.Add(poLayout)
        End If
    End Sub

    ''' <summary>
    '''   see <see cref="ISettings.LoadSettings">T4.APIPlus.ISettings.LoadSettings</see>
    ''' </summary>
    ''' <param name="poNode">An XmlNode that contains to the StackedPerfGridLayout settings.</param>
    Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings

        ' Settings are applied only to layouts already added, so layouts must be added before
        ' loading. Nodes naming an unknown layout are skipped and never create one. An
        ' exception is traced, not rethrown, and stops the remaining nodes.
        Try
            If poNode IsNot Nothing Then
                For Each loChildXMLNode As XmlNode In poNode.ChildNodes
                    If loChildXMLNode.Name = "GridLayout" Then
                        Dim lsLayout As String
                        ' A missing attribute yields "", which matches nothing because Add
                        ' rejects blank names.
                        lsLayout = modGlobal.GetAttribute(loChildXMLNode, "LayoutName", "")
                        Dim loLayout As StackedPerfGridLayout
                        loLayout = Me.Layout(lsLayout)
                        If loLayout IsNot Nothing Then
                            loLayout.LoadSettings(loChildXMLNode)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("StackedPerfGridLayoutList.LoadSettings(), Error: {0}", ex)
        End Try
    End Sub


    ''' <summary>
    '''   see <see cref="ISettings.SaveSettings">T4.APIPlus.ISettings.SaveSettings</see>
    ''' </summary>
    ''' <param name="poNode">An XmlNode that contains to the StackedPerfGridLayout settings.</param>
    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        ' Each layout writes its own settings under poNode. An exception is traced and stops
        ' the layouts after it.
        Try
            For Each loLayout As StackedPerfGridLayout In Me.moLayouts
                loLayout.SaveSettings(poNode, pblnMinimum)
            Next
        Catch ex As Exception
            Tracing.ErrorTrace("StackedPerfGridLayoutList.SaveSettings(), Error: {0}", ex)
        End Try
    End Sub
End Class
