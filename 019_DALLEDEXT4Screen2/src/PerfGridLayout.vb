' Holds one named grid layout: the full column set in display order, the subset that is sorted and
' the subset that is grouped, and persists it as a GridLayout XML element. SaveSettings writes the
' visible column names and widths in list order, plus comma-separated sort names, directions and
' group flags. LoadSettings reads them back, first hiding every non-hidden column and then
' re-showing the listed ones and moving them to the front. SyncTo copies widths, visibility, sort
' direction and order from another layout by column name. The nested PerfGridColumnList keeps an
' ordered list and a name lookup in step.
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports System.ComponentModel

Public Class PerfGridLayout
    Implements [ISettings]
    Private moColumns As New PerfGridColumnList 'visible and invisible
    Private mstrLayoutName As String
    ''' <summary>
    ''' Sorted columns in the order they were loaded or synced; SaveSettings writes them out in this
    ''' order.
    ''' </summary>
    Private moSortedCols As New PerfGridColumnList
    Private moGroupedCols As New PerfGridColumnList

    ''' <summary>
    ''' When False, group flags are neither written by SaveSettings nor read by LoadSettings.
    ''' </summary>
    Private mblnSaveGrouped As Boolean = True
    Private mblnSeparateCatagories As Boolean

    Public Event GroupColChanged(ByVal poCol As PerfGridColumn)

    ''' <summary>
    ''' Matches columns by name, walking the source layout in its DisplayIndex order. Source columns
    ''' with DisplayIndex -1 are ignored, and a later column with the same DisplayIndex replaces an
    ''' earlier one. Each matched column takes the source width, visibility and sort direction,
    ''' joins SortedColumns when the source direction is non-zero, and is placed at the next free
    ''' position. Names absent from this layout are skipped. Errors go to TraceException, and
    ''' whatever was synced before the error remains.
    ''' </summary>
    Public Sub SyncTo(layout As PerfGridLayout)
        'assumption is performance grid view for this object exists
        Try

            If layout IsNot Nothing Then
                Dim leftmostcolindex As Integer = 0

                Dim sortedcols As New SortedList(Of Integer, PerfGridColumn)
                For Each poGridColumn As PerfGridColumn In layout.Columns
                    If poGridColumn.DisplayIndex > -1 Then
                        sortedcols(poGridColumn.DisplayIndex) = poGridColumn
                    End If
                Next

                ' Rebuilt from scratch so that SortedColumns ends up in the source's display order
                ' rather than keeping its previous contents.
                moSortedCols.Clear()

                For Each item As PerfGridColumn In sortedcols.Values
                    Dim col As PerfGridColumn = Columns.Item(item.Name)
                    If col IsNot Nothing Then

                        If col.Width <> item.Width Then
                            col.Width = item.Width
                        End If

                        ' Visible goes through the shadowing setter, so a change here raises
                        ' VisibleColChanged.
                        If col.Visible <> item.Visible Then
                            col.Visible = item.Visible
                        End If

                        If col.SortDirection <> item.SortDirection Then
                            col.SortDirection = item.SortDirection
                        End If

                        If item.SortDirection <> 0 Then
                            moSortedCols.Add(col)
                        End If

                        ' Placement walks forward from the cursor leftmostcolindex. A visible
                        ' column here that the source layout lacks stays in place, and the cursor
                        ' steps past it; at the first other column, the matched column is moved
                        ' into that slot. Example: this layout is [A, B, C], with A visible and
                        ' unknown to the source, and the source order is C then B. C skips A and
                        ' lands at 1, giving [A, C, B]; B then lands at 2.
                        If item.DataIndex > -1 Then
                            For i As Integer = leftmostcolindex To Columns.Count - 1
                                Dim moveCol As PerfGridColumn = Columns.Item(i)
                                If moveCol.Visible AndAlso layout.Columns.Item(moveCol.Name) Is Nothing Then
                                    'we don't want to reorder columns beyond those defined in the layout
                                    leftmostcolindex += 1
                                    Continue For
                                Else
                                    'move item
                                    'set display index first because that controls actual placement
                                    col.DisplayIndex = leftmostcolindex
                                    ' Insert ignores a name already in the list, so the column
                                    ' must be removed before it can be reinserted at the cursor.
                                    moColumns.Remove(col)
                                    moColumns.Insert(leftmostcolindex, col)
                                    leftmostcolindex += 1
                                    ' Stop after one move so each matched column claims exactly
                                    ' one slot.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Sub New(pstrLayoutName As String)
        mstrLayoutName = pstrLayoutName
        Clear()
    End Sub

    ''' <summary>
    ''' Empties all three lists; the column objects are not touched, so their own visibility, width
    ''' and sort state stay as they were.
    ''' </summary>
    Public Sub Clear()
        moColumns.Clear()
        moGroupedCols.Clear()
        moSortedCols.Clear()
    End Sub

    'ordered by sorted columns
    Public ReadOnly Property SortedColumns() As PerfGridColumnList
        Get
            Return moSortedCols
        End Get
    End Property

    Public ReadOnly Property GroupedColumns() As PerfGridColumnList
        Get
            Return moGroupedCols
        End Get
    End Property

    Public Property SaveGrouped() As Boolean
        Get
            Return mblnSaveGrouped
        End Get
        Set(ByVal Value As Boolean)
            mblnSaveGrouped = Value
        End Set
    End Property

#Region "public properties"
    Public Property LayoutName() As String
        Get
            Return mstrLayoutName
        End Get
        Set(ByVal Value As String)
            mstrLayoutName = Value
        End Set
    End Property

    Private mblnSelected As Boolean = False

    Public Property Selected() As Boolean
        Get
            Return mblnSelected
        End Get
        Set(ByVal Value As Boolean)
            mblnSelected = Value
        End Set
    End Property

    Public ReadOnly Property Columns() As PerfGridColumnList
        Get
            Return moColumns
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on every read, so a caller indexing it inside a loop rebuilds it each time
    ''' and sees changes made in between.
    ''' </summary>
    Public ReadOnly Property VisibleColumns() As PerfGridColumnList
        Get
            Dim columns As New PerfGridColumnList
            For Each column As PerfGridColumn In Me.Columns
                If column.Visible Then
                    columns.Add(column)
                End If
            Next

            Return columns
        End Get
    End Property

    ''' <summary>
    ''' Sums only positive widths of visible columns; visible widths 100, 0 and 80 give 180.
    ''' </summary>
    Public ReadOnly Property VisibleWidth() As Integer
        Get
            Dim total As Integer = 0
            For Each column As PerfGridColumn In Me.Columns
                If column.Visible Then
                    If column.Width > 0 Then 'don't know about group by columns otherwise
                        total += column.Width
                    End If
                End If
            Next
            Return total
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The list ignores Nothing and any column whose name is already present.
    ''' </summary>
    Public Sub Add(ByVal poCol As PerfGridColumn)
        moColumns.Add(poCol)
    End Sub

    ''' <summary>
    ''' Reads one GridLayout element; Cols and ColWidths are paired by position. Sort data comes
    ''' from SortedColumn and SortedColumnDir, falling back to LastSortedColumn and
    ''' LastSortedColumnDir when the first is empty. Any exception is traced and can leave the
    ''' layout partly loaded.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements [ISettings].LoadSettings
        Try
            'columns individually have visible but layout also keeps separate track
            Dim vstrColumns() As String = Nothing
            Dim vstrWidths() As String = Nothing
            Dim sortedcol As String = ""
            Dim sorteddir As String = ""
            Dim SortedColumnGrouped As String = ""
            Dim i As Integer
            If Not poNode Is Nothing Then
                If (poNode.Name = "GridLayout") Then 'just in case: Microsoft bug for adding custom nodes without names to the node document
                    vstrColumns = Split(GetAttribute(poNode, "Cols", ""), ",")
                    vstrWidths = Split(GetAttribute(poNode, "ColWidths", ""), ",")
                    LayoutName = GetAttribute(poNode, "LayoutName", "")
                    Selected = GetAttribute(poNode, "Selected", False)
                    'for layout that was never sorted
                    sortedcol = GetAttribute(poNode, "SortedColumn", "")
                    sorteddir = GetAttribute(poNode, "SortedColumnDir", "")
                    SortedColumnGrouped = GetAttribute(poNode, "SortedColumnGrouped", "")
                    If sortedcol = "" Then
                        sortedcol = GetAttribute(poNode, "LastSortedColumn", "")
                        sorteddir = GetAttribute(poNode, "LastSortedColumnDir", "")
                    End If
                End If

                ' Runs whenever a node is given, even one not named GridLayout. Walking down from
                ' the end keeps index i valid: VisibleColumns is rebuilt on each access, and
                ' hiding column i only drops entries at or after i. Columns flagged Hidden stay
                ' visible.
                For i = VisibleColumns.Count - 1 To 0 Step -1
                    'hidden columns are not in grid so removing them screws up verification!! (and layouts)
                    If Not VisibleColumns.Item(i).Hidden Then
                        VisibleColumns.Item(i).Visible = False
                    End If
                Next
                Dim poColItem As PerfGridColumn

                If ((vstrColumns IsNot Nothing) And (vstrWidths IsNot Nothing)) Then
                    ' An empty Cols attribute still splits into one empty name, which finds no
                    ' column; a blank LayoutName skips restoring columns altogether.
                    If (vstrColumns.Length > 0 And LayoutName <> "") Then
                        If vstrColumns.Length > 0 Then
                            ' Walking backwards and moving each found column to index 0 leaves the
                            ' columns at the front in saved order. For example, Cols "B,A" moves A
                            ' first and then B, giving [B, A, ...]. Unknown names are skipped, and
                            ' the width text is converted on assignment.
                            For i = UBound(vstrColumns) To 0 Step -1
                                poColItem = Columns.Item(vstrColumns(i))
                                If (poColItem IsNot Nothing) Then
                                    poColItem.Width = vstrWidths(i)
                                    poColItem.Visible = True

                                    'put at beginning
                                    Columns.Remove(poColItem)
                                    Columns.Insert(0, poColItem)

                                End If
                            Next
                        End If
                    End If

                    'sorting data
                    If sortedcol <> "" Then
                        'DO NOT CLEAR LAYOUT COLUMNS HERE
                        Dim vstrSortedCols() As String = Nothing
                        Dim vstrSortedDirs() As String = Nothing
                        Dim vblnGrouped() As String = Nothing
                        'there can be more than one sortedcol and dirs, comma sep...
                        vstrSortedCols = Split(sortedcol, ",")
                        vstrSortedDirs = Split(sorteddir, ",")
                        ' Group flags are read only when SaveGrouped is on and the attribute is
                        ' non-blank.
                        If mblnSaveGrouped Then
                            If Trim(SortedColumnGrouped) <> "" Then
                                vblnGrouped = Split(SortedColumnGrouped, ",")
                            End If
                        End If
                        ' Only SortedColumns is emptied here; GroupedColumns keeps its current
                        ' contents and is appended to below.
                        SortedColumns.Clear()
                        ' Names and directions must pair one to one; if the counts differ, no sort
                        ' is restored.
                        If vstrSortedCols.Length = vstrSortedDirs.Length Then
                            Dim strCName As String
                            Dim eSortDir As SortDirection
                            Dim poSortedCol As PerfGridColumn

                            For i = 0 To vstrSortedCols.Length - 1
                                Dim blnGrouped As Boolean
                                strCName = vstrSortedCols(i)
                                eSortDir = CType(vstrSortedDirs(i), SortDirection)
                                poSortedCol = Columns.Item(strCName)
                                If Not poSortedCol Is Nothing Then
                                    poSortedCol.SortDirection = eSortDir
                                    SortedColumns.Add(poSortedCol)
                                End If
                                ' Flags apply only when their count equals the name count.
                                ' SaveSettings writes them with CInt, so True is stored as -1;
                                ' CBool turns "-1" back into True and "0" into False. A flagged
                                ' name with no matching column passes Nothing, which Add ignores.
                                If Not vblnGrouped Is Nothing Then
                                    If vblnGrouped.Length = vstrSortedCols.Length Then
                                        blnGrouped = CBool(vblnGrouped(i))
                                        If blnGrouped Then
                                            GroupedColumns.Add(poSortedCol)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine("PerfGridLayout::LoadSettings Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Appends a new GridLayout element under poNode on each call, so two calls on the same node
    ''' produce two elements.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements [ISettings].SaveSettings
        Dim strCols As String
        Dim strWidths As String
        Dim i As Integer
        strCols = ""
        strWidths = ""
        Try
            If Not poNode Is Nothing Then
                Dim poLayoutNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "GridLayout", "")
                poNode.AppendChild(poLayoutNode)

                Dim poCol As PerfGridColumn

                ' Only visible columns are written, in list order, each preceded by a comma that
                ' Mid strips afterwards. Visible A (100) and C (80) give Cols "A,C" and ColWidths
                ' "100,80".
                For i = 0 To Me.Columns.Count - 1
                    poCol = Columns.Item(i)
                    If poCol.Visible Then
                        strCols = strCols & "," & poCol.Name
                        strWidths = strWidths & "," & poCol.Width.ToString
                    End If
                Next

                strCols = Mid(strCols, 2)
                strWidths = Mid(strWidths, 2)

                SaveAttribute(poLayoutNode, "LayoutName", LayoutName)
                SaveAttribute(poLayoutNode, "Cols", strCols)
                SaveAttribute(poLayoutNode, "ColWidths", strWidths)
                SaveAttribute(poLayoutNode, "Selected", Selected)

                'sorting data
                Dim Sortedcol As String = ""
                Dim sorteddir As String = ""
                Dim isgrouped As String = ""
                ' Sort attributes are written only when some column is sorted; otherwise
                ' LoadSettings finds SortedColumn empty and tries LastSortedColumn.
                If SortedColumns.Count > 0 Then
                    For i = 0 To SortedColumns.Count - 1
                        Sortedcol = Sortedcol & "," & SortedColumns.Item(i).Name
                        sorteddir = sorteddir & "," & SortedColumns.Item(i).SortDirection
                        ' CInt of a Boolean gives -1 for True and 0 for False.
                        isgrouped = isgrouped & "," & CInt(SortedColumns.Item(i).IsGrouped)

                    Next
                    'clean up sort cols
                    Sortedcol = Mid(Sortedcol, 2, Sortedcol.Length - 1)
                    sorteddir = Mid(sorteddir, 2, sorteddir.Length - 1)
                    isgrouped = Mid(isgrouped, 2, isgrouped.Length - 1)

                    SaveAttribute(poLayoutNode, "SortedColumn", Sortedcol)
                    SaveAttribute(poLayoutNode, "SortedColumnDir", sorteddir)
                    If mblnSaveGrouped Then
                        SaveAttribute(poLayoutNode, "SortedColumnGrouped", isgrouped)
                    End If
                End If

            End If
        Catch ex As Exception
            Trace.WriteLine("PerfGridLayout::SaveSettings Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Keeps an ArrayList for order and a Hashtable keyed by column Name for lookup. Each add,
    ''' insert and remove updates both, so the two hold the same columns. Names are unique: a second
    ''' column with an existing name is ignored.
    ''' </summary>
    Public Class PerfGridColumnList
        Implements System.Collections.ICollection

        Private marrColumns As New ArrayList
        Private mhashColumns As New Hashtable

        Sub Clear()
            marrColumns.Clear()
            mhashColumns.Clear()
        End Sub
        Public ReadOnly Property IndexOf(ByVal poCol As PerfGridColumn) As Integer
            Get
                If poCol IsNot Nothing Then
                    Return marrColumns.IndexOf(poCol)
                Else

                End If
            End Get
        End Property

        ''' <summary>
        ''' An out-of-range index throws from the ArrayList.
        ''' </summary>
        Public Sub RemoveAt(ByVal piIndex As Integer)
            Dim pocol As PerfGridColumn
            pocol = marrColumns.Item(piIndex)
            If pocol IsNot Nothing Then
                mhashColumns.Remove(pocol.Name)
                marrColumns.RemoveAt(piIndex)
            End If
        End Sub

        'necessary to call remove first
        Public Sub Insert(ByVal piIndex As Integer, ByVal poCol As PerfGridColumn)
            If poCol IsNot Nothing Then
                'only add once
                If Not mhashColumns.Contains(poCol.Name) Then
                    mhashColumns.Add(poCol.Name, poCol)
                    marrColumns.Insert(piIndex, poCol)
                End If
            End If
        End Sub

        'by index
        Default Public ReadOnly Property Item(ByVal Index As Integer) As PerfGridColumn
            Get
                Return marrColumns.Item(Index)
            End Get
        End Property

        'by name
        Default Public ReadOnly Property Item(ByVal pstrColName As String) As PerfGridColumn
            Get
                Return mhashColumns.Item(pstrColName)
            End Get
        End Property

        Public Function Contains(ByVal pstrColName As String) As Boolean
            Return mhashColumns.Contains(pstrColName)
        End Function

        Public Sub Add(ByVal poCol As PerfGridColumn)
            If poCol IsNot Nothing Then
                If Not mhashColumns.Contains(poCol.Name) Then
                    marrColumns.Add(poCol)
                    mhashColumns.Add(poCol.Name, poCol)
                End If
            End If
        End Sub

        Public Sub Remove(ByVal poCol As PerfGridColumn)
            If poCol IsNot Nothing Then
                If mhashColumns.Contains(poCol.Name) Then
                    mhashColumns.Remove(poCol.Name)
                    marrColumns.Remove(poCol)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns a sorted copy and leaves the list's own order unchanged; an empty list yields an
        ''' empty array.
        ''' </summary>
        Public ReadOnly Property Sorted(ByVal peSort As SortDirection) As PerfGridColumn()
            Get
                Dim poColArr() As PerfGridColumn
                ReDim poColArr(0 To marrColumns.Count - 1)
                marrColumns.CopyTo(poColArr)
                If poColArr.Length > 1 Then
                    Dim oComparer As New ColumnComparer(peSort)
                    System.Array.Sort(poColArr, oComparer)
                End If

                Return poColArr
            End Get
        End Property

#Region "ICollection interface Implementation"

        Public Sub CopyTo(array As System.Array, index As Integer) Implements System.Collections.ICollection.CopyTo
            marrColumns.CopyTo(array, index)
        End Sub

        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return marrColumns.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return marrColumns.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return marrColumns.SyncRoot
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return marrColumns.GetEnumerator()
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Orders columns by their ToString text, which is the prefix plus the caption. Nothing sorts
    ''' after any column in both directions, and Descending swaps the operands of the string
    ''' comparison.
    ''' </summary>
    Public Class ColumnComparer
        Implements System.Collections.IComparer
        Private meSortDir As SortDirection

        Sub New(ByVal peSortDir As SortDirection)
            meSortDir = peSortDir
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim colx As PerfGridColumn
            Dim coly As PerfGridColumn
            colx = CType(x, PerfGridColumn)
            coly = CType(y, PerfGridColumn)
            If colx Is Nothing Then
                Return 1
            ElseIf coly Is Nothing Then
                Return -1
            Else
                If meSortDir = SortDirection.Descending Then
                    Return (y.ToString.CompareTo(x.ToString))
                End If
                Return (x.ToString.CompareTo(y.ToString))
            End If
        End Function
    End Class

End Class
