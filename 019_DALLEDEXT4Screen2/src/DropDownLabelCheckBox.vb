' Combines a label, a check box and a drop-down button into one control that shows one
' DropDownItem from a list at a time. Add makes the first item the shown one, and a second item
' makes the drop-down button visible. Clicking that button opens a frmDropDownTab popup over the
' control. When an item raises ItemSelected, OnItemSelected makes it current, copies its texts,
' images, colors and tooltip onto the check box through RefreshControls, and sets the check state.
' Size follows the widest item text through ForceAutoSize, but only after the Load event has set
' mblnIsLoaded.
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports T4.Message.MessageEnums
Imports DALLEDEX.T4Grid.Util

Public Class DropDownLabelCheckBox
    Implements IDropDownParent

    Private Const DEF_Width As Integer = 999999
    Private Const DEF_MaxHeight As Integer = 50
    Private Const DEF_MaxWidth As Integer = 200

    ''' <summary>
    ''' Owns every item added through Add; the popup gets this same list, so its order after Sort is
    ''' the order shown.
    ''' </summary>
    Private moItems As New DropDownItemList
    ''' <summary>
    ''' Only stored and returned here; nothing in this control reads it.
    ''' </summary>
    Private miIndex As Integer
    Private mblnAutoSize As Boolean = False
    ''' <summary>
    ''' Smallest size the control may take, grown by Add as items arrive and used as the lower bound
    ''' in ForceAutoSize.
    ''' </summary>
    Private moSizeMin As Size
    ''' <summary>
    ''' Bounds applied to the Font setter only while AutoSize is on; FontMinSize and FontMaxSize
    ''' keep them on either side of the current font size.
    ''' </summary>
    Private msngMinFontSize As Single = 6
    Private msngMaxFontSize As Single = 20
    ''' <summary>
    ''' Extra pixels added to the measured text height and width in GetMaxItemStringSize.
    ''' </summary>
    Private mintHeightPadding As Integer = 4
    Private mintWidthPadding As Integer = 4
    ''' <summary>
    ''' Stays False until the Load handler has run, so property setters used during initialisation
    ''' store their values without resizing.
    ''' </summary>
    Private mblnIsLoaded As Boolean = False

    ''' <summary>
    ''' Carries the current item, not the check box, so listeners know which choice changed.
    ''' </summary>
    Public Event CheckedChanged(poDropDownItem As DropDownItem)
    Public Event SizeChanged(poSize As Size)
    ''' <summary>
    ''' Hides the base MouseUp; it is raised for check box mouse ups and after every item selection,
    ''' where the event args are Nothing.
    ''' </summary>
    Public Shadows Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        ' Return a Clone of the Font (we want to use our own font object)
        Me.SuspendLayout()
        ' Starts at 20 x 20; Add only ever widens this.
        moSizeMin = New Size(20, 20)
        Me.Size = moSizeMin

        moDropDownItem = New DropDownItem
        ' Builds a new Font from family and size, so the control holds its own instance and not
        ' the ambient one.
        MyBase.Font = New Font(MyBase.Font.FontFamily, MyBase.Font.Size)

        moToolTip = New ToolTip()
        ' Times are in milliseconds: a tip stays two seconds, and the delay before another tip is
        ' four seconds.
        moToolTip.AutoPopDelay = 2000
        moToolTip.BackColor = Color.FromArgb(255, 255, 225)
        moToolTip.ReshowDelay = 4000
        Me.ResumeLayout(False)
    End Sub

    Private WithEvents moToolTip As ToolTip

    Private mblnIgnoreResize As Boolean
    Private miDropDownWidth As Integer = -1

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Me.Text goes through the overridden Text property, so the label receives the current
        ' item's unchecked text, not the base control text.
        bdlText.Text = Me.Text
    End Sub

    Public Property Label As String
        Get
            ' Reads and writes the label directly, without touching the items.
            Return bdlText.Text
        End Get
        Set(value As String)
            bdlText.Text = value
        End Set
    End Property

#Region " DropDownItem "
    ''' <summary>
    ''' Current DropDownItem on the control
    ''' </summary>
    Private WithEvents moDropDownItem As DropDownItem
#End Region

    Private mblnDropDownCheckOnly As Boolean = False

    ''' <summary>
    ''' Lets the designer skip serialising the property while it is False.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            mblnOverrideGlobalFlatStyle = value

            ' Both child buttons get the same flag so they always look alike.
            bcbCheckBox.OverrideGlobalFlatStyle = value
            bbDropDown.OverrideGlobalFlatStyle = value
        End Set
    End Property

    Public ReadOnly Property DropDownItem As DropDownItem
        Get
            Return moDropDownItem
        End Get
    End Property

    Public ReadOnly Property DropDownItemList As DropDownItemList
        Get
            Return moItems
        End Get
    End Property

    Public Property DropDownTextAlign As ContentAlignment
        Get
            Return moDropDownTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            ' Every setter and list change here refuses calls from other threads by throwing,
            ' instead of marshalling them.
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            moDropDownTextAlign = value
        End Set
    End Property

    Public Property Index As Integer
        Get
            Return miIndex
        End Get
        Set(ByVal Value As Integer)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            miIndex = Value
        End Set
    End Property

    Public Property FlatAppearance As FlatButtonAppearance
        Get
            ' Returns the check box's own appearance object, so changing it through this getter
            ' affects only the check box.
            Return bcbCheckBox.FlatAppearance
        End Get
        Set(ByVal Value As FlatButtonAppearance)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            If Value IsNot Nothing Then
                With bcbCheckBox.FlatAppearance
                    .BorderColor = Value.BorderColor
                    .CheckedBackColor = Value.CheckedBackColor
                    .MouseDownBackColor = Value.MouseDownBackColor
                    .MouseOverBackColor = Value.MouseOverBackColor
                End With

                With bbDropDown.FlatAppearance
                    .BorderColor = Value.BorderColor
                    .CheckedBackColor = Value.CheckedBackColor
                    .MouseDownBackColor = Value.MouseDownBackColor
                    .MouseOverBackColor = Value.MouseOverBackColor
                End With

                'Copy colors to all drop down items (allows setting in the designer)
                For Each item As DropDownItem In Me

                    With item
                        .BorderColor = Value.BorderColor
                        .CheckedBackColor = Value.CheckedBackColor
                        .MouseDownBackColor = Value.MouseDownBackColor
                        .MouseOverBackColor = Value.MouseOverBackColor
                    End With
                Next
            End If
        End Set
    End Property

    Public Property TextChecked As String
        Get
            ' moDropDownItem is created in the constructor, so this has an item to read even
            ' before any Add.
            Return moDropDownItem.TextChecked
        End Get
        Set(ByVal msText As String)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            If moDropDownItem IsNot Nothing Then
                moDropDownItem.TextChecked = msText
                ' Re-applies the unchecked text as well, keeping both check box texts in step with
                ' the item.
                bcbCheckBox.Text = moDropDownItem.TextUnChecked
            End If
            bcbCheckBox.TextChecked = msText
            If mblnIsLoaded = True Then
                Me.ForceAutoSize()
            End If
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            If moDropDownItem IsNot Nothing Then
                Return moDropDownItem.TextUnChecked
            Else
                ' Empty string when there is no current item.
                Return ""
            End If
        End Get
        Set(ByVal msText As String)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            If moDropDownItem IsNot Nothing Then
                moDropDownItem.TextUnChecked = msText
                ' Mirror of the TextChecked setter: both texts of the check box are refreshed from
                ' the item.
                bcbCheckBox.TextChecked = moDropDownItem.TextChecked
            End If
            bcbCheckBox.Text = msText
            If mblnIsLoaded = True Then
                Me.ForceAutoSize()
            End If
        End Set
    End Property

    Public Property DisplayCount As Integer
        Get
            Return miDisplayCount
        End Get
        Set(ByVal Value As Integer)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            ' Clamped to 0 through 20, so 25 becomes 20 and -3 becomes 0; the value is passed to
            ' the popup as the number of rows to show.
            miDisplayCount = Math.Max(Math.Min(Value, 20), 0)
        End Set
    End Property

    Private Sub bbDropDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbDropDown.Click
        ' The popup opens at the control's screen position, so the control needs a Parent here.
        Dim loPopup As New frmDropDownTab(Me.Parent.PointToScreen(Me.Location), Me.Size, moItems, Me.DropDownItem, moDropDownTextAlign, mblnUncheckItem, mstrUncheckItemText, False, miDisplayCount)

        ' The popup uses the same font as the control, so its items measure and look the same.
        loPopup.Font = Me.Font
        PopupHelper.ShowPopup(Me.FindForm(), loPopup, loPopup.Location)
    End Sub

    ''' <summary>
    ''' Copies the current item's colors, texts, images, layout, Tag and tooltip onto the check box
    ''' and button; does nothing when there is no current item.
    ''' </summary>
    Private Sub RefreshControls()
        ' Layout is resumed in Finally so a failure while copying cannot leave either child
        ' suspended; the exception is traced, not rethrown.
        Try
            ' performance 
            bcbCheckBox.SuspendLayout()
            bbDropDown.SuspendLayout()
            If moDropDownItem IsNot Nothing Then
                With bcbCheckBox.FlatAppearance
                    .BorderColor = moDropDownItem.BorderColor
                    .CheckedBackColor = moDropDownItem.CheckedBackColor
                    .MouseDownBackColor = moDropDownItem.MouseDownBackColor
                    .MouseOverBackColor = moDropDownItem.MouseOverBackColor
                End With

                With bbDropDown.FlatAppearance
                    .BorderColor = moDropDownItem.BorderColor
                    .CheckedBackColor = moDropDownItem.CheckedBackColor
                    .MouseDownBackColor = moDropDownItem.MouseDownBackColor
                    .MouseOverBackColor = moDropDownItem.MouseOverBackColor
                End With

                bcbCheckBox.TextChecked = moDropDownItem.TextChecked
                bcbCheckBox.Text = moDropDownItem.TextUnChecked
                bcbCheckBox.ImageResource = moDropDownItem.ImageResource
                bcbCheckBox.ImageCheckedResource = moDropDownItem.ImageCheckedResource
                bcbCheckBox.DynamicImageMode = moDropDownItem.DynamicImageMode

                bcbCheckBox.ImageAlign = moDropDownItem.ImageAlign
                bcbCheckBox.BackgroundImageLayout = moDropDownItem.ImageLayout
                bcbCheckBox.Invalidate()

                ' The control's Tag mirrors the current item's Tag, so it changes with every
                ' selection.
                Me.Tag = moDropDownItem.Tag

                If moToolTip IsNot Nothing Then moToolTip.SetToolTip(bcbCheckBox, moDropDownItem.ToolTip)
            End If
        Catch e As Exception
            TraceException(TraceLevel.Error, e, "", "")
        Finally
            bbDropDown.ResumeLayout()
            bcbCheckBox.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Gives the control the enumerator pattern For Each needs, yielding the items of moItems.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moItems.GetEnumerator
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As DropDownItem
        Get
            Return moItems(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As DropDownItem
        Get
            Return moItems.Item(Key)
        End Get
    End Property

    ''' <summary>
    ''' Handlers are removed before the list is cleared so discarded items can no longer reach
    ''' OnItemSelected or OnItemEnabled. The current item and the drop-down button's visibility are
    ''' left as they are.
    ''' </summary>
    Public Sub Clear()
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        For Each loItem As DropDownItem In moItems
            RemoveHandler loItem.ItemSelected, AddressOf OnItemSelected
            RemoveHandler loItem.ItemEnabled, AddressOf OnItemEnabled
        Next
        moItems.Clear()
        moFirstItem = Nothing
    End Sub

    ''' <summary>
    ''' moFirstItem is set by the first Add after a Clear. Remove leaves it as it is.
    ''' </summary>
    Private moFirstItem As DropDownItem
    ''' <summary>
    ''' Default popup row count; DisplayCount keeps it within 0 to 20.
    ''' </summary>
    Private miDisplayCount As Integer = 8
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    Private moDropDownTextAlign As System.Drawing.ContentAlignment = Drawing.ContentAlignment.MiddleCenter

    ''' <summary>
    ''' Handler for every item's ItemSelected. When the check box is already checked and stays
    ''' checked, its own CheckedChanged will not fire, so the event is raised here. For example,
    ''' switching from item A to item B while checked raises it once from this line. Going from
    ''' unchecked to checked skips this raise and gets the event instead from setting
    ''' bcbCheckBox.Checked below.
    ''' </summary>
    Private Sub OnItemSelected(poDropDownItem As DropDownItem, Optional pblnChecked As Boolean = True)
        If moDropDownItem Is poDropDownItem = False OrElse Me.Checked <> pblnChecked Then
            moDropDownItem = poDropDownItem
            If bcbCheckBox.Checked And pblnChecked Then
                RaiseEvent CheckedChanged(moDropDownItem)
            End If
        End If
        ' Runs even when nothing changed, so the check box always reflects the item's current
        ' appearance.
        Me.RefreshControls()
        If bcbCheckBox.Checked <> pblnChecked Then
            bcbCheckBox.Checked = pblnChecked
        End If
        Me.Refresh() ' need to refresh here because checked changed will not happen so soon
        ' Listeners of MouseUp must accept Nothing for the event args.
        RaiseEvent MouseUp(Me, Nothing)
    End Sub

    Private Sub OnItemEnabled(poDropDownItem As DropDownItem, pblnEnabled As Boolean)
        ' Only the shown item can disable the whole control; the enabled state of the other items
        ' is ignored.
        If moDropDownItem Is poDropDownItem Then
            Me.Enabled = pblnEnabled
        End If
    End Sub

    Private mblnUncheckItem As Boolean = False
    Public Property UncheckItem As Boolean
        Get
            Return mblnUncheckItem
        End Get
        Set(ByVal Value As Boolean)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            mblnUncheckItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Text for the extra uncheck entry; only handed to the popup, together with UncheckItem.
    ''' </summary>
    Private mstrUncheckItemText As String = "(All)"
    Public Property UncheckItemText As String
        Get
            Return mstrUncheckItemText
        End Get
        Set(ByVal Value As String)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            mstrUncheckItemText = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing items are ignored. Each item gets this control as parent and has its events hooked.
    ''' With one item, that item is shown; from the second on, the drop-down button appears and the
    ''' minimum width grows to item width + 12. For example, starting at 20 wide, a first item of
    ''' width 80 gives 80, and a second of width 100 gives 112.
    ''' </summary>
    Public Sub Add(ByVal poDropDownItem As DropDownItem)
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        If poDropDownItem IsNot Nothing Then
            Try
                If moFirstItem Is Nothing Then
                    moFirstItem = poDropDownItem
                End If
                poDropDownItem.DropDownParent = Me
                moItems.Add(poDropDownItem)

                AddHandler poDropDownItem.ItemSelected, AddressOf OnItemSelected
                AddHandler poDropDownItem.ItemEnabled, AddressOf OnItemEnabled

                If moItems.Count > 1 Then
                    bbDropDown.Visible = True
                    moSizeMin = New Size(Math.Max(moSizeMin.Width, poDropDownItem.Width + 12), moSizeMin.Height)
                ElseIf moItems.Count = 1 Then
                    moDropDownItem = poDropDownItem
                    Me.RefreshControls()
                End If

                If moItems.Count <= 1 Then
                    ' At this point moDropDownItem is the item just added, so the minimum width is
                    ' at least that item's width.
                    moSizeMin = New Size(Math.Max(moSizeMin.Width, moDropDownItem.Width), moSizeMin.Height)
                End If

                ' Without AutoSize the control snaps to the minimum size after every Add.
                If mblnAutoSize = True Then
                    Me.ForceAutoSize()
                Else
                    Me.Size = moSizeMin
                End If

            Catch e As Exception
                TraceException(TraceLevel.Error, e, "", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks the item up by key and hands it to the item overload, which does nothing and returns
    ''' Nothing if the lookup gives Nothing.
    ''' </summary>
    Public Function SelectItem(ByVal Name As String, Optional pblnChecked As Boolean = True) As DropDownItem
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        Dim loItem As DropDownItem = Item(Name)
        Return SelectItem(loItem, pblnChecked)
    End Function

    Public Function SelectFirstItem(Optional pblnChecked As Boolean = True) As DropDownItem
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        ' Returns Nothing when no item has been added since the last Clear.
        If moFirstItem IsNot Nothing Then
            Return SelectItem(moFirstItem, pblnChecked)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Asks the item to select itself only when it is not already current with the same check
    ''' state, so repeated calls cause no extra events. The argument is returned whether or not
    ''' anything changed, and even if the item's own selection threw and was traced.
    ''' </summary>
    Public Function SelectItem(ByVal poDropDownItem As DropDownItem, Optional pblnChecked As Boolean = True) As DropDownItem
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        Dim loItem As DropDownItem
        loItem = poDropDownItem
        Try
            If poDropDownItem IsNot Nothing Then
                If poDropDownItem Is moDropDownItem = False OrElse moDropDownItem.ParentChecked <> pblnChecked Then
                    poDropDownItem.SelectItem(pblnChecked)
                End If
            End If
        Catch e As Exception
            TraceException(TraceLevel.Error, e, "", "")
        End Try
        Return loItem
    End Function

    Public Shadows Function ContainsItem(ByVal Key As String) As Boolean
        Return moItems.Contains(Key)
    End Function

    Public Shadows Function Count() As Integer
        Return moItems.Count
    End Function

    ''' <summary>
    ''' The item is fetched before removal so its handlers can still be detached afterwards. The
    ''' current item and the drop-down button stay as they are.
    ''' </summary>
    Public Shadows Sub Remove(ByVal Key As String)
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        Try
            Dim loItem As DropDownItem = moItems.Item(Key)
            moItems.Remove(Key)
            If loItem IsNot Nothing Then
                RemoveHandler loItem.ItemSelected, AddressOf OnItemSelected
                RemoveHandler loItem.ItemEnabled, AddressOf OnItemEnabled
            End If
        Catch e As Exception
            TraceException(TraceLevel.Error, e, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reorders moItems with DropDownItemComparer; this changes only the popup order, not the
    ''' current item.
    ''' </summary>
    Public Sub Sort()
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        Dim loSorter As New DropDownItemComparer
        moItems.Sort(loSorter)
    End Sub

    ''' <summary>
    ''' Measures the checked and unchecked text of every item in the control's font. Width is the
    ''' widest text plus the drop-down button width plus padding. Height is the first item's checked
    ''' text height plus padding. For example, a widest text of 90.4 with a 17-pixel button gives 90
    ''' + 17 + 4 = 111. With no items the current size is returned.
    ''' </summary>
    Private Function GetMaxItemStringSize() As Size
        Dim lo As Size
        Dim lngWidth As Single
        Dim lngHeight As Single

        If Me.Count() <> 0 Then
            Using loGR As Drawing.Graphics = Me.CreateGraphics()
                If loGR IsNot Nothing Then
                    For Each loItem As DropDownItem In moItems
                        ' width
                        lngWidth = Math.Max(lngWidth, loGR.MeasureString(loItem.TextChecked, Me.Font).Width)
                        lngWidth = Math.Max(lngWidth, loGR.MeasureString(loItem.TextUnChecked, Me.Font).Width)

                        ' height
                        If lngHeight = 0 Then lngHeight = loGR.MeasureString(loItem.TextChecked, Me.Font).Height
                    Next
                    lo = New Size(CInt(lngWidth) + bbDropDown.Width + mintWidthPadding, CInt(lngHeight) + mintHeightPadding)
                End If
            End Using
        End If

        If lo.IsEmpty Then
            Return Me.Size
        Else
            Return lo
        End If
    End Function

    ''' <summary>
    ''' Runs only with AutoSize on and when the current item has some text. The measured size is
    ''' widened by the label's width and never allowed below moSizeMin. SizeChanged is raised with
    ''' the new size before Size is applied.
    ''' </summary>
    Private Sub ForceAutoSize()
        Dim loSize As Size
        ' Or evaluates both sides, so both text properties are read each time.
        If mblnAutoSize = True AndAlso (TextChecked <> "" Or Text <> "") Then
            Try
                Me.SuspendLayout()
                loSize = GetMaxItemStringSize()
                loSize = New Size(loSize.Width + bdlText.Width, loSize.Height)
                ' set the minimum size
                loSize = New Size(Math.Max(moSizeMin.Width, loSize.Width), Math.Max(moSizeMin.Height, loSize.Height))

            Finally
                Me.ResumeLayout()
                RaiseEvent SizeChanged(loSize)

                Me.Size = loSize
            End Try
        End If
    End Sub

    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            ' A Nothing font is ignored and the old font is kept.
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            If value IsNot Nothing Then
                Dim loFont As Font

                ' Font size is clamped only while AutoSize is on, and the clamped font keeps the
                ' family of value. For example, 24pt with a 20pt maximum becomes 20pt.
                If Me.AutoSize = True Then
                    Dim lngFontSize As Single = value.Size
                    If lngFontSize > msngMaxFontSize Then
                        loFont = New Font(value.FontFamily, msngMaxFontSize)
                    ElseIf lngFontSize < msngMinFontSize Then
                        loFont = New Font(value.FontFamily, msngMinFontSize)
                    Else
                        loFont = value
                    End If
                Else
                    loFont = value
                End If
                MyBase.Font = loFont
                ' After load, any font change resizes the control, since text widths depend on the
                ' font.
                If mblnIsLoaded = True Then
                    Me.ForceAutoSize()
                End If
            End If
        End Set
    End Property

    Public Overrides Property AutoSize As Boolean
        Get
            ' Kept in its own field instead of the base AutoSize, so the base sizing logic is not
            ' used; ForceAutoSize does the sizing.
            Return mblnAutoSize
        End Get
        Set(ByVal Value As Boolean)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            mblnAutoSize = Value
            If mblnIsLoaded = True Then
                Me.ForceAutoSize()
            End If
        End Set
    End Property

    Public Property FontMaxSize As Single
        Get
            Return msngMaxFontSize
        End Get
        Set(ByVal Value As Single)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            ' The maximum cannot go below the current font size: with a 9pt font, setting 8 stores
            ' 9. The current font is not re-clamped here.
            If Value < Font.Size Then
                msngMaxFontSize = Font.Size
            Else
                msngMaxFontSize = Value
            End If
            If mblnIsLoaded = True Then
                Me.ForceAutoSize()
            End If
        End Set
    End Property

    Public Property FontMinSize As Single
        Get
            Return msngMinFontSize
        End Get
        Set(ByVal Value As Single)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            ' The minimum cannot go above the current font size: with a 9pt font, setting 12
            ' stores 9.
            If Value > Font.Size Then
                msngMinFontSize = Font.Size
            Else
                msngMinFontSize = Value
            End If
            If mblnIsLoaded = True Then
                Me.ForceAutoSize()
            End If
        End Set
    End Property

    Private Sub DropDownRadioButton_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Sizes once before the flag is set, so setters called during construction did not each
        ' trigger a resize.
        Me.ForceAutoSize()
        mblnIsLoaded = True
    End Sub

    Private Sub bcbCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbCheckBox.CheckedChanged
        ' Every check box change, including ones set from code in OnItemSelected or Checked, is
        ' passed on with the current item.
        RaiseEvent CheckedChanged(moDropDownItem)
    End Sub

    Private Sub bcbCheckBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bcbCheckBox.MouseUp
        ' The check box is passed as sender, not this control.
        RaiseEvent MouseUp(sender, e)
    End Sub

    Public Property Checked As Boolean Implements IDropDownParent.Checked
        Get
            Return bcbCheckBox.Checked
        End Get
        Set(ByVal Value As Boolean)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            ' Setting the check box raises this control's CheckedChanged through its handler when
            ' the value actually changes.
            bcbCheckBox.Checked = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows Name only so the base Name can satisfy IDropDownParent.
    ''' </summary>
    Public Shadows Property Name As String Implements IDropDownParent.Name
        Get
            Return MyBase.Name
        End Get
        Set(ByVal Value As String)
            MyBase.Name = Value
        End Set
    End Property

    Private Sub moToolTip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles moToolTip.Popup
        ' The theme is applied each time a tip is about to show, so tips follow theme changes made
        ' after construction.
        ThemeController.ApplyThemeToTip(moToolTip)
    End Sub

End Class
