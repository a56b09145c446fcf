''' <summary>
''' Holds the set of news categories, each a name-only NewsCategory, in a SortedList keyed by name,
''' so both name lookup and index access follow sorted key order. Process merges the category names
''' from an incoming message, adds only names not yet present and reports whether anything was
''' added, while Add overwrites any entry with the same name.
''' </summary>
Public Class NewsCategory
    Public ReadOnly Name As String

    Friend Sub New(ByVal psCategory As String)
        Name = psCategory
    End Sub
End Class

Public Class NewsCategoryList
    Private moData As NewsData
    ''' <summary>
    ''' Keys are category names compared by the default comparer; values are the NewsCategory
    ''' instances.
    ''' </summary>
    Private moSL As New SortedList
#Region "Init"

    Friend Sub New(ByVal poData As NewsData)
        moData = poData
    End Sub

#End Region ' Init

#Region "Instance Management"

    Friend Sub Add(ByVal poCategory As NewsCategory)
        moSL(poCategory.Name) = poCategory
    End Sub

#End Region ' Instance Management

#Region "Public Interface"

    ''' <summary>
    ''' Index follows sorted name order, not arrival order; an index outside 0 to Count-1 throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As NewsCategory
        Get
            Return CType(moSL.GetByIndex(index), NewsCategory)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal category As String) As NewsCategory
        Get
            ' Returns Nothing for a name that is not present rather than throwing.
            Return CType(moSL.Item(category), NewsCategory)
        End Get
    End Property

    Public Function Contains(ByVal category As String) As Boolean
        Return moSL.Contains(category)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moSL.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates and copies NewsCategory values.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moSL.Values.GetEnumerator
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer)
        moSL.Values.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return False
        End Get
    End Property

#End Region ' Public Interface

#Region "Processing"

    ''' <summary>
    ''' An exception partway through keeps the categories already added and returns the flag as it
    ''' stood, so True still signals those additions.
    ''' </summary>
    Friend Function Process(ByVal poMessage As Messages.MsgNewsCategoryList) As Boolean
        Dim blnChanged As Boolean = False

        Try
            For Each c As String In poMessage.Categories
                If Not moSL.Contains(c) Then

                    Dim po As New NewsCategory(c)
                    moSL.Add(po.Name, po)

                    blnChanged = True

                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("NewsCategoryList::Process Error: {0}", ex.ToString), gcsErrorCatagory)
        End Try

        Return blnChanged

    End Function

#End Region ' Processing

End Class
