Imports System.Collections
Imports System.Drawing
''' <summary>
''' Stores a list of <see cref="DropDownItem"/> to be shown in the drop down area of <see cref="BaseDropdown"/>.
''' Only one instance is normally required for each drop down area.
''' Holds references to all items by both name and index.
''' </summary>
Public Class DropDownItemList

    ''' <summary>
    ''' Both collections must hold the same items. The array keeps order and index access, and
    ''' the hash table keys them by Name. Every add and remove goes through both.
    ''' </summary>
    Private marrItems As ArrayList = New ArrayList
    Private mhashItems As Hashtable = New Hashtable

    Private mstrName As String    'the user control name
    ''' <summary>
    ''' The list name can be set only once, either by New(Name) or by the first Add. Later calls
    ''' to SetName are ignored.
    ''' </summary>
    Private mblnNameSet As Boolean 'allow only one name

    Private moLastSelectedItem As DropDownItem

    ''' <summary>
    ''' Initialise a new list of items (readonly)
    ''' </summary>

    Public Sub New()
    End Sub
    ''' <summary>
    ''' initialise a new list of items (readonly) with a name for the parent dropdown. 
    ''' This name should match the name of the parent dropdown and any items to be added using Add(DropDownItem) as well.
    ''' </summary>
    ''' <param name="Name">Name of the parent dropdown box.</param>
    Public Sub New(Name As String)
        SetName(Name)
    End Sub

    ''' <summary>
    ''' Set the parent namre
    ''' </summary>
    Private Sub SetName(Name As String)
        ' A Nothing name also counts as set, so New(Nothing) fixes the name as Nothing.
        If mblnNameSet = False Then
            mstrName = Name
            mblnNameSet = True
        End If
    End Sub

    ''' <summary>
    ''' Gets the name of the parent dropdown.
    ''' </summary>

    Public ReadOnly Property Name() As String
        Get
            Return mstrName
        End Get
    End Property

    ''' <summary>
    ''' returns an enumeration using IEnumerator of the items in this list
    ''' </summary>

    Public Function GetEnumerator() As IEnumerator
        Return marrItems.GetEnumerator()
    End Function

    ''' <summary>
    ''' Adds a new item to the list. 
    ''' </summary>
    ''' <returns>True if item was added. False if the key already exists in the list., or if the parent dropdown name is unspecified or different</returns>
    ''' <remarks>
    ''' Item names are stored as readonly and are used as the key to retrieve items. It is important that each item has a unqiue name.
    ''' 
    ''' Name of this <see cref="DropDownItemList"/> must be set either when it is initialised or using <see cref="Add"/> as a new item. 
    ''' 
    ''' </remarks>
    Public Function Add(Item As DropDownItem) As Boolean
        If Item IsNot Nothing Then
            ' With the parameterless constructor, the first item added decides the list name.
            SetName(Item.ParentListName)
            ' Visual Basic string = treats Nothing and "" as equal, so an item with no list
            ' name joins a list named "" and vice versa. Mismatched items make the function
            ' return False, the Boolean default.
            If Name = Item.ParentListName Then
                ' Name must not be Nothing, because Hashtable throws ArgumentNullException for
                ' a Nothing key. Keys compare case-sensitively, so "A" and "a" are distinct
                ' items. A duplicate name returns False.
                If mhashItems.Contains(Item.Name) = False Then
                    mhashItems.Add(Item.Name, Item)
                    marrItems.Add(Item)
                    Return True
                Else
                    'item of this name already exists in the list.
                End If
            Else
                'parent dropdown names don't match
            End If
        Else
            'Item is nothing
        End If
    End Function


    Public Function Add(psName As String, psParentListName As String, psTextUnchecked As String, Optional psTextChecked As String = Nothing,
                   Optional psTextDropDown As String = Nothing, Optional psToolTip As String = Nothing, Optional piWidth As Integer = -1,
                   Optional poFont As Font = Nothing) As DropDownItem
        Dim oItem As New DropDownItem(psName, psParentListName,
                                      psTextUnchecked, psTextChecked,
                                      psTextDropDown,
                                      psToolTip, piWidth,
                                      poFont)
        ' A rejected item is discarded and the caller gets Nothing, so check the result before
        ' use.
        If Add(oItem) Then
            Return oItem
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' retrieve item by name
    ''' </summary>

    Public Default ReadOnly Property Item(Key As String) As DropDownItem
        Get
            ' Unknown keys return Nothing rather than throwing.
            Return CType(mhashItems(Key), DropDownItem)
        End Get
    End Property


    ''' <summary>
    ''' retrieve item by index
    ''' </summary>

    Public Default ReadOnly Property Item(Index As Integer) As DropDownItem
        Get
            ' Out-of-range indexes throw ArgumentOutOfRangeException. Index order follows
            ' insertion until Sort is called.
            Return CType(marrItems.Item(Index), DropDownItem)
        End Get
    End Property

    ''' <summary>
    ''' reference to the item that was last selected
    ''' </summary>

    Public Property LastSelectedItem As DropDownItem
        Get
            Return moLastSelectedItem
        End Get
        Set(value As DropDownItem)
            moLastSelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' removes all items. does not change the name of the list
    ''' </summary>
    Public Sub Clear()
        ' LastSelectedItem is kept, so it may refer to an item no longer in the list.
        mhashItems.Clear()
        marrItems.Clear()
    End Sub

    ''' <summary>
    ''' returns the number of items
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return marrItems.Count
        End Get
    End Property

    ''' <summary>
    ''' returns True if Key has been added to the list.
    ''' </summary>

    Public ReadOnly Property Contains(Key As String) As Boolean
        Get
            Return mhashItems.Contains(Key)
        End Get
    End Property
    ''' <summary>
    ''' sorts the list.
    ''' </summary>
    ''' <param name="poComparer">Use <see cref="System.Collections.IComparer"/></param>

    Public Sub Sort(poComparer As IComparer)
        If poComparer IsNot Nothing Then
            ' ArrayList.Sort is not stable, so items that compare equal may change places.
            ' Only index order changes and name lookup is unaffected. A Nothing comparer
            ' leaves the order as it is.
            marrItems.Sort(poComparer)
        End If
    End Sub
    Public Sub Remove(Key As String)
        ' Unknown keys are ignored.
        If mhashItems.Contains(Key) = True Then
            Dim oItem As DropDownItem = CType(mhashItems(Key), DropDownItem)
            marrItems.Remove(oItem)
            mhashItems.Remove(Key)
        End If
    End Sub

    ''' <summary>
    ''' Returns Size.Empty when the graphics or font is Nothing or the list is empty.
    ''' </summary>
    Public Function GetMaxTabSize(poGraphics As Graphics, poFont As Font) As Size
        Dim Result As Size
        Dim AdjustedFontSize As Boolean
        If poGraphics IsNot Nothing Then
            If Me IsNot Nothing Then
                If poFont IsNot Nothing Then
                    Dim WidthMax As Single
                    Dim HeightMax As Single

                    If Count > 0 Then
                        Using fmt As New StringFormat
                            fmt.FormatFlags = StringFormatFlags.FitBlackBox Or
                                StringFormatFlags.NoWrap Or
                                StringFormatFlags.LineLimit Or
                                StringFormatFlags.NoClip
                            fmt.Trimming = StringTrimming.None
                            fmt.HotkeyPrefix = Drawing.Text.HotkeyPrefix.None

                            'MeasureString with no bounds at all gives incorrect results


                            Dim TextUnChecked As String
                            Dim TextChecked As String
                            Dim TextSizing As String
                            For i As Integer = 0 To Count - 1
                                TextUnChecked = Me(i).TextUnChecked
                                TextChecked = Me(i).TextChecked
                                TextSizing = Me(i).TextSizing
                                If String.IsNullOrWhiteSpace(TextSizing) = False Then
                                    ' Sizing text is the only text whose height always counts.
                                    ' Checked and unchecked texts otherwise add only to the
                                    ' width.
                                    Dim DimensionsSizing As SizeF = poGraphics.MeasureString(TextSizing, poFont, New System.Drawing.SizeF(10000.0F, 10000.0F), fmt)
                                    WidthMax = Math.Max(WidthMax, DimensionsSizing.Width)
                                    HeightMax = Math.Max(HeightMax, DimensionsSizing.Height)
                                End If
                                Dim DimensionsUnChecked As SizeF
                                If String.IsNullOrWhiteSpace(TextUnChecked) = False Then
                                    DimensionsUnChecked = poGraphics.MeasureString(TextUnChecked, poFont, New System.Drawing.SizeF(10000.0F, 10000.0F), fmt)
                                    WidthMax = Math.Max(WidthMax, DimensionsUnChecked.Width)
                                End If
                                Dim DimensionsChecked As SizeF
                                If String.IsNullOrWhiteSpace(TextChecked) = False Then
                                    DimensionsChecked = poGraphics.MeasureString(TextChecked, poFont, New System.Drawing.SizeF(10000.0F, 10000.0F), fmt)
                                    WidthMax = Math.Max(WidthMax, DimensionsChecked.Width)
                                End If
                                'if the item has a height set, that height must be used
                                'otherwise, probably need to adjust the font size
                                If Me(i).ForcedTextHeight.HasValue Then
                                    HeightMax = Math.Max(HeightMax, Me(i).ForcedTextHeight.Value)
                                Else
                                    ' Checked and unchecked heights are used only while no
                                    ' height has been found yet, that is, before any sizing
                                    ' text or forced height.
                                    If HeightMax = 0.0F Then HeightMax = Math.Max(DimensionsUnChecked.Height, DimensionsChecked.Height)
                                    ' Set if any item has no forced height, which pads the
                                    ' whole result below.
                                    AdjustedFontSize = True
                                End If
                                WidthMax = Math.Max(WidthMax, Me(i).Width)
                            Next
                        End Using
                        ' Example: two items whose widest text is 100 px, with no forced
                        ' heights and a measured height of 15. Width is (100 + 12) × 1.1 =
                        ' 123.2 and height is 19.
                        If Count > 1 Then WidthMax += 12.0F
                        If AdjustedFontSize = True Then
                            WidthMax = WidthMax * 1.1
                            HeightMax += 4.0F
                        End If
                        ' Single to Integer conversion rounds to nearest with halves to even,
                        ' so 123.2 becomes 123.
                        Result = New Size(WidthMax, HeightMax)
                    End If
                End If
            End If
        End If
        Return Result
    End Function
End Class
