' A composite control that shows one chosen DropDownItem on a check box, with a drop button that
' opens a frmDropDownTab popup listing every item. Add hooks each item's ItemSelected and
' ItemEnabled events to OnItemSelected and OnItemEnabled. OnItemSelected makes the raising item
' the shown one, copies its text, colors, images and tooltip onto the check box through
' RefreshControls, and syncs the checked state. Nearly every setter and mutator throws when called
' off the GUI thread. Sizing goes through ForceAutoSize, which measures the widest item text, but
' setters only trigger it after Load has set mblnIsLoaded.
Imports DALLEDEX.APIPlus.ThemeController
Imports DALLEDEX.T4Grid.Util

Public Class DropDownCheckBox
    Implements IDropDownParent

#Region " Constants "

    Private Const DEF_Width As Integer = 999999
    Private Const DEF_MaxHeight As Integer = 50
    Private Const DEF_MaxWidth As Integer = 200

#End Region

#Region " Declarations "

    ''' <summary>
    ''' Backing list for the items. The indexers, Count, ContainsItem and GetEnumerator all delegate
    ''' to it, so For Each over the control walks this list.
    ''' </summary>
    Private moItems As DropDownItemList = New DropDownItemList
    Private miIndex As Integer
    ''' <summary>
    ''' The item currently shown on the check box. The constructor seeds it with a fresh
    ''' DropDownItem, the first Add replaces it, and OnItemSelected replaces it on each selection.
    ''' </summary>
    Private WithEvents moDropDownItem As DropDownItem
    Private mblnAutoSize As Boolean = False
    ''' <summary>
    ''' Floor for the control's size. It starts at 20x20, only Add widens it, and ForceAutoSize
    ''' never returns anything smaller.
    ''' </summary>
    Private moSizeMin As Size
    ''' <summary>
    ''' Bounds the Font setter clamps to, applied only while AutoSize is True.
    ''' </summary>
    Private msngMinFontSize As Single = 6.0!
    Private msngMaxFontSize As Single = 20.0!
    ''' <summary>
    ''' Extra pixels GetMaxItemStringSize adds to the measured text height and width.
    ''' </summary>
    Private mintHeightPadding As Integer = 4
    Private mintWidthPadding As Integer = 4
    ''' <summary>
    ''' Stays False until Load has run, so setters called earlier skip ForceAutoSize and leave the
    ''' sizing to the Load handler.
    ''' </summary>
    Private mblnIsLoaded As Boolean = False
    ''' <summary>
    ''' Raised both from bcbCheckBox_CheckedChanged and directly from OnItemSelected, so one
    ''' selection can raise it more than once.
    ''' </summary>
    Public Event CheckedChanged(poDropDownItem As DropDownItem)
    Public Event SizeChanged(poSize As Size)
    Public Event MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    Private mblnIgnoreResize As Boolean
    Private WithEvents moToolTip As ToolTip
    Private miDropDownWidth As Integer = -1
    Private mblnDropDownCheckOnly As Boolean = False
    ''' <summary>
    ''' The first item ever added, used by SelectFirstItem. Only Clear resets it. Remove and Sort
    ''' leave it unchanged.
    ''' </summary>
    Private moFirstItem As DropDownItem
    ''' <summary>
    ''' Number of rows handed to the popup, clamped to 0..20 by DisplayCount.
    ''' </summary>
    Private miDisplayCount As Integer = 8
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    Private moDropDownTextAlign As ContentAlignment = ContentAlignment.MiddleCenter

#End Region

#Region " Constructor/Initialize "

    ''' <summary>
    ''' Layout is suspended while the starting size, the shown item, the font and the tooltip are
    ''' set up, and resumed without a forced layout.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.SuspendLayout()

        ' Add any initialization after the InitializeComponent() call.
        moSizeMin = New Size(20, 20)
        Me.Size = moSizeMin
        moDropDownItem = New DropDownItem
        ' Rebuilds the base font from its family and size alone, so the control starts with its
        ' own Font instance in regular style.
        MyBase.Font = New System.Drawing.Font(MyBase.Font.FontFamily, MyBase.Font.Size)

        ' AutoPopDelay and ReshowDelay are in milliseconds, so the tip hides after two seconds.
        moToolTip = New ToolTip
        moToolTip.AutoPopDelay = 2000
        moToolTip.BackColor = Color.FromArgb(255, 255, 225)
        moToolTip.ReshowDelay = 4000
        Me.ResumeLayout(False)
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Re-themes the tooltip each time it pops, so theme changes show up on the next tip.
    ''' </summary>
    Private Sub moToolTip_Popup(sender As Object, e As System.Windows.Forms.PopupEventArgs) Handles moToolTip.Popup
        ApplyThemeToTip(moToolTip)
    End Sub

#End Region

    ''' <summary>
    ''' Pushes the flag to both child buttons. Items are not touched.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle() As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            bcbCheckBox.OverrideGlobalFlatStyle = value
            bbDropDown.OverrideGlobalFlatStyle = value

        End Set
    End Property

#Region " Properties "

    ''' <summary>
    ''' The item currently shown, not a copy of it.
    ''' </summary>
    Public ReadOnly Property DropDownItem() As DropDownItem
        Get
            Return Me.moDropDownItem
        End Get
    End Property

    Public ReadOnly Property DropDownItemList() As DropDownItemList
        Get
            Return Me.moItems
        End Get
    End Property

    ''' <summary>
    ''' Read only when bbDropDown_Click builds the popup, so a change takes effect the next time the
    ''' list opens.
    ''' </summary>
    Public Property DropDownTextAlign As ContentAlignment
        Get
            Return moDropDownTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                Me.moDropDownTextAlign = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored here. Nothing in this class reads it.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return Me.miIndex
        End Get
        Set(ByVal value As Integer)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                Me.miIndex = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the check box's appearance object. The setter copies the four colors into
    ''' both buttons and into every item, so RefreshControls later reapplies the same colors
    ''' whichever item gets selected. A Nothing value is ignored.
    ''' </summary>
    Public Property FlatAppearance() As FlatButtonAppearance
        Get
            Return bcbCheckBox.FlatAppearance
        End Get
        Set(ByVal value As FlatButtonAppearance)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                If value IsNot Nothing Then
                    With bcbCheckBox.FlatAppearance
                        .BorderColor = value.BorderColor
                        .CheckedBackColor = value.CheckedBackColor
                        .MouseDownBackColor = value.MouseDownBackColor
                        .MouseOverBackColor = value.MouseOverBackColor
                    End With
                    With bbDropDown.FlatAppearance
                        .BorderColor = value.BorderColor
                        .CheckedBackColor = value.CheckedBackColor
                        .MouseDownBackColor = value.MouseDownBackColor
                        .MouseOverBackColor = value.MouseOverBackColor
                    End With
                    ' For Each over Me works because of the public GetEnumerator below, which
                    ' hands back the item list's enumerator.
                    For Each loItem As DropDownItem In Me
                        With loItem
                            .BorderColor = value.BorderColor
                            .CheckedBackColor = value.CheckedBackColor
                            .MouseDownBackColor = value.MouseDownBackColor
                            .MouseOverBackColor = value.MouseOverBackColor
                        End With
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes to the shown item and to the check box. It also reassigns the check box's unchecked
    ''' text from the item, so the two texts stay paired. With no shown item, only the check box
    ''' changes.
    ''' </summary>
    Public Property TextChecked() As String
        Get
            Return Me.moDropDownItem.TextChecked
        End Get
        Set(ByVal Value As String)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                If Me.moDropDownItem IsNot Nothing Then
                    Me.moDropDownItem.TextChecked = Value
                    Me.bcbCheckBox.Text = moDropDownItem.TextUnChecked
                End If
                Me.bcbCheckBox.TextChecked = Value
                If mblnIsLoaded Then ForceAutoSize()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the shown item's unchecked text, not the check box's, and returns "" when
    ''' there is no item.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            If Me.moDropDownItem IsNot Nothing Then
                Return Me.moDropDownItem.TextUnChecked
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                If Me.moDropDownItem IsNot Nothing Then
                    Me.moDropDownItem.TextUnChecked = value
                    Me.bcbCheckBox.TextChecked = moDropDownItem.TextChecked
                End If
                Me.bcbCheckBox.Text = value
                If mblnIsLoaded Then ForceAutoSize()
            End If
        End Set
    End Property

    Public Property DisplayCount() As Integer
        Get
            Return miDisplayCount
        End Get
        Set(ByVal value As Integer)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                ' Clamps to 0..20. For example, 25 becomes 20 and -3 becomes 0.
                miDisplayCount = Math.Max(Math.Min(value, 20), 0)
            End If
        End Set
    End Property

    Private Sub bbDropDown_Click(sender As System.Object, e As System.EventArgs) Handles bbDropDown.Click
        ' Parent.PointToScreen(Location) turns the control's top-left corner into screen
        ' coordinates, so the popup opens over the control. This needs a parent. The popup gets
        ' the live item list, the shown item and the uncheck option and text.
        Dim loPopup As New frmDropDownTab(Me.Parent.PointToScreen(Me.Location), Me.Size, moItems, Me.DropDownItem, moDropDownTextAlign, Me.mblnUncheckItem, mstrUncheckItemText, False, miDisplayCount)
        loPopup.Font = Font
        PopupHelper.ShowPopup(Me.FindForm, loPopup, loPopup.Location)
    End Sub

    ''' <summary>
    ''' Copies the shown item's colors onto both buttons, and its texts, images, tag and tooltip
    ''' onto the check box. Layout resumes in Finally, so a traced exception cannot leave the
    ''' buttons suspended.
    ''' </summary>
    Private Sub RefreshControls()
        Try
            bcbCheckBox.SuspendLayout()
            bbDropDown.SuspendLayout()
            ' Reads as "is not Nothing". With no shown item, nothing is copied.
            If moDropDownItem Is Nothing = False Then
                With Me.bcbCheckBox.FlatAppearance
                    .BorderColor = Me.moDropDownItem.BorderColor
                    .CheckedBackColor = Me.moDropDownItem.CheckedBackColor
                    .MouseDownBackColor = Me.moDropDownItem.MouseDownBackColor
                    .MouseOverBackColor = Me.moDropDownItem.MouseOverBackColor
                End With
                With Me.bbDropDown.FlatAppearance
                    .BorderColor = Me.moDropDownItem.BorderColor
                    .CheckedBackColor = Me.moDropDownItem.CheckedBackColor
                    .MouseDownBackColor = Me.moDropDownItem.MouseDownBackColor
                    .MouseOverBackColor = Me.moDropDownItem.MouseOverBackColor
                End With
                Me.bcbCheckBox.TextChecked = Me.moDropDownItem.TextChecked
                Me.bcbCheckBox.Text = Me.moDropDownItem.TextUnChecked
                Me.bcbCheckBox.ImageResource = moDropDownItem.ImageResource
                Me.bcbCheckBox.ImageCheckedResource = moDropDownItem.ImageCheckedResource
                Me.bcbCheckBox.DynamicImageMode = moDropDownItem.DynamicImageMode
                Me.bcbCheckBox.ImageAlign = moDropDownItem.ImageAlign
                Me.bcbCheckBox.BackgroundImageLayout = moDropDownItem.ImageLayout
                Me.bcbCheckBox.Invalidate()
                ' The control's Tag mirrors the shown item's Tag after each refresh.
                Me.Tag = Me.moDropDownItem.Tag
                If moToolTip IsNot Nothing Then moToolTip.SetToolTip(Me.bcbCheckBox, Me.moDropDownItem.ToolTip)

            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        Finally
            bbDropDown.ResumeLayout()
            bcbCheckBox.ResumeLayout()
        End Try
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return Me.moItems.GetEnumerator
    End Function

#End Region

#Region " Collection Support "

    ''' <summary>
    ''' Both indexers pass straight to the list, so what a bad index or missing key returns or
    ''' throws is set by DropDownItemList.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As DropDownItem
        Get
            Return moItems.Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As DropDownItem
        Get
            Return moItems.Item(Key)
        End Get
    End Property

    ''' <summary>
    ''' Handlers come off before the list is emptied, so the removed items can no longer drive this
    ''' control. The shown item, moSizeMin and the drop button's visibility are left as they were.
    ''' </summary>
    Public Sub Clear()
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            For Each loItem As DropDownItem In moItems
                RemoveHandler loItem.ItemSelected, AddressOf OnItemSelected
                RemoveHandler loItem.ItemEnabled, AddressOf OnItemEnabled
            Next
            Me.moItems.Clear()
            moFirstItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles ItemSelected from any added item. The empty Then branch skips the swap when the same
    ''' item arrives with the state the box already has. Otherwise the item becomes the shown one,
    ''' and CheckedChanged fires here only when the box is already checked and a check is requested,
    ''' for example when switching items while checked.
    ''' </summary>
    Private Sub OnItemSelected(ByVal poDropDownItem As DropDownItem, Optional ByVal pblnChecked As Boolean = True)
        If moDropDownItem Is poDropDownItem AndAlso Checked = pblnChecked Then
        Else
            moDropDownItem = poDropDownItem
            If bcbCheckBox.Checked And pblnChecked Then
                ' Only raise event if checked
                RaiseEvent CheckedChanged(Me.moDropDownItem)
            End If
        End If
        ' Always refreshes, even on the skipped branch, so edits made to the shown item's look are
        ' picked up again.
        RefreshControls()
        ' Assigning bcbCheckBox.Checked fires bcbCheckBox_CheckedChanged, which raises
        ' CheckedChanged a second way. The assignment is skipped when the state already matches.
        If bcbCheckBox.Checked = pblnChecked Then
        Else
            ' Just assign value: This will match to parent and generate full
            ' focus / change events as necessary
            bcbCheckBox.Checked = pblnChecked
        End If

        Refresh()
        ' Raised with e as Nothing, so MouseUp handlers must not assume mouse details are present.
        RaiseEvent MouseUp(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Only the shown item's enabled state enables or disables the whole control. Other items'
    ''' changes are ignored here.
    ''' </summary>
    Private Sub OnItemEnabled(ByVal poDropDownItem As DropDownItem, pblnEnabled As Boolean)
        If moDropDownItem Is poDropDownItem Then
            Me.Enabled = pblnEnabled
        End If
    End Sub

    ''' <summary>
    ''' Passed to the popup together with mstrUncheckItemText when the list opens.
    ''' </summary>
    Private mblnUncheckItem As Boolean = False

    Public Property UncheckItem As Boolean
        Get
            Return mblnUncheckItem
        End Get
        Set(ByVal Value As Boolean)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                mblnUncheckItem = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default caption "(All)" handed to the popup.
    ''' </summary>
    Private mstrUncheckItemText As String = "(All)"

    Public Property UncheckItemText As String
        Get
            Return mstrUncheckItemText
        End Get
        Set(ByVal Value As String)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                mstrUncheckItemText = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is ignored. The item gets this control as its DropDownParent before it joins the
    ''' list, then its events are hooked.
    ''' </summary>
    Public Sub Add(ByVal poDropDownItem As DropDownItem)
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            If poDropDownItem IsNot Nothing Then
                Try
                    If moFirstItem Is Nothing Then
                        moFirstItem = poDropDownItem
                    End If
                    ' If moItems.Add throws, this item may already be moFirstItem and carry this
                    ' parent, and the exception is only traced below with its handlers never
                    ' attached.
                    poDropDownItem.DropDownParent = Me
                    moItems.Add(poDropDownItem)
                    AddHandler poDropDownItem.ItemSelected, AddressOf OnItemSelected
                    AddHandler poDropDownItem.ItemEnabled, AddressOf OnItemEnabled
                    ' From the second item on, the drop button is shown, and moSizeMin widens to
                    ' the item's width plus 12. Nothing here hides the button again.
                    If moItems.Count > 1 Then
                        Me.bbDropDown.Visible = True
                        ' DO NOT ASSIGN DropDownItem!!
                        moSizeMin = New Size(Math.Max(moSizeMin.Width, poDropDownItem.Width + 12), moSizeMin.Height)
                    ElseIf moItems.Count = 1 Then
                        ' The first item added becomes the shown item. Later adds never replace
                        ' it.
                        moDropDownItem = poDropDownItem
                        RefreshControls()
                    End If
                    ' With a single item, moDropDownItem is the item just added, so its width sets
                    ' the floor.
                    If Not moItems.Count > 1 Then
                        moSizeMin = New Size(Math.Max(moSizeMin.Width, moDropDownItem.Width), moSizeMin.Height)
                    End If
                    ' Without AutoSize, each add snaps the control back to moSizeMin.
                    If mblnAutoSize Then
                        ForceAutoSize()
                    Else
                        Me.Size = moSizeMin
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks the item up through the string indexer, then defers to the item overload, which
    ''' ignores Nothing.
    ''' </summary>
    Public Function SelectItem(ByVal Name As String, Optional pblnChecked As Boolean = True) As DropDownItem
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            Dim loDropDownItem As DropDownItem = Me.Item(Name)
            Return Me.SelectItem(loDropDownItem, pblnChecked)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing once Clear has run or before any Add.
    ''' </summary>
    Public Function SelectFirstItem(Optional pblnChecked As Boolean = True) As DropDownItem
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            If moFirstItem IsNot Nothing Then
                Return Me.SelectItem(moFirstItem, pblnChecked)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the passed item whether or not anything changed. Exceptions are traced, not
    ''' rethrown.
    ''' </summary>
    Public Function SelectItem(ByVal poDropDownItem As DropDownItem, Optional ByVal pblnChecked As Boolean = True) As DropDownItem
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            SelectItem = poDropDownItem
            Try
                If poDropDownItem IsNot Nothing Then
                    ' Skips the call when the item is already shown and its ParentChecked value
                    ' equals the requested state. Otherwise the item's own SelectItem is called.
                    If poDropDownItem Is moDropDownItem AndAlso moDropDownItem.ParentChecked = pblnChecked Then
                        ' Change would result in no actual change to item
                    Else
                        poDropDownItem.SelectItem(pblnChecked)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Function

    Public Function ContainsItem(ByVal Key As String) As Boolean
        Return Me.moItems.Contains(Key)
    End Function

    Public Function Count() As Integer
        Return Me.moItems.Count
    End Function

    ''' <summary>
    ''' The item is fetched before removal so its handlers can be detached. If it was the shown or
    ''' first item, those fields still point to it.
    ''' </summary>
    Public Sub Remove(ByVal Key As String)
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            Try
                Dim loItem As DropDownItem = moItems.Item(Key)
                Me.moItems.Remove(Key)
                If loItem IsNot Nothing Then
                    RemoveHandler loItem.ItemSelected, AddressOf OnItemSelected
                    RemoveHandler loItem.ItemEnabled, AddressOf OnItemEnabled
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reorders the list with DropDownItemComparer. This changes the popup order but leaves
    ''' moFirstItem as it was.
    ''' </summary>
    Public Sub Sort()
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Else
            Dim loComparer As New DropDownItemComparer
            moItems.Sort(loComparer)
        End If
    End Sub

#End Region

#Region " Common "

    ''' <summary>
    ''' Width is the widest checked or unchecked text of any item in the control's font, plus the
    ''' drop button's width and the padding. Height is one text height plus padding. Example: widest
    ''' text 73.4, button 20, padding 4 gives 73 + 20 + 4 = 97.
    ''' </summary>
    Private Function GetMaxItemStringSize() As Size
        Dim lngX As Single
        Dim lngTextHeight As Single
        If Me.Count <> 0 Then
            Using loGraphics As Graphics = Me.CreateGraphics
                If loGraphics IsNot Nothing Then
                    For Each loItem As DropDownItem In moItems
                        lngX = Math.Max(lngX, loGraphics.MeasureString(loItem.TextChecked, Me.Font).Width)
                        lngX = Math.Max(lngX, loGraphics.MeasureString(loItem.TextUnChecked, Me.Font).Width)
                        ' The height is taken from the first item whose checked text measures a
                        ' non-zero height, not from the tallest item.
                        If lngTextHeight = 0 Then
                            lngTextHeight = loGraphics.MeasureString(loItem.TextChecked, Me.Font).Height
                        End If
                    Next
                    GetMaxItemStringSize = New Size(CInt(lngX) + Me.bbDropDown.Width + mintWidthPadding, _
                                    CInt(lngTextHeight) + mintHeightPadding)
                End If
            End Using
        End If
        ' With no items or no Graphics, the function's value is still Size.Empty, so the current
        ' size is returned instead.
        If GetMaxItemStringSize.IsEmpty Then
            Return Me.Size
        Else
            Return GetMaxItemStringSize
        End If
    End Function

    ''' <summary>
    ''' Runs only with AutoSize on and at least one of the shown texts non-empty. The result is
    ''' grown to at least moSizeMin in each dimension.
    ''' </summary>
    Private Sub ForceAutoSize()
        Dim loSize As Size
        If mblnAutoSize AndAlso (TextChecked <> "" Or Text <> "") Then
            Try
                Me.SuspendLayout()
                loSize = GetMaxItemStringSize()
                ' Make sure it doesn't get any smaller than designed
                loSize = New Size(Math.Max(Me.moSizeMin.Width, loSize.Width), Math.Max(Me.moSizeMin.Height, loSize.Height))
            Finally
                Me.ResumeLayout()
                ' SizeChanged is raised with the new size before it is assigned to Size.
                RaiseEvent SizeChanged(loSize)
                Me.Size = loSize
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Nothing is ignored. With AutoSize on, the size is clamped into the min..max range and keeps
    ''' the family. For example, 24pt with a maximum of 20 becomes a 20pt font in regular style.
    ''' </summary>
    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                If Value IsNot Nothing Then
                    Dim loFont As System.Drawing.Font
                    If Me.AutoSize Then
                        With Value
                            If .Size > Me.msngMaxFontSize Then
                                ' Never let font get too large
                                loFont = New System.Drawing.Font(.FontFamily, Me.msngMaxFontSize)
                            ElseIf .Size < Me.msngMinFontSize Then
                                loFont = New System.Drawing.Font(.FontFamily, Me.msngMinFontSize)
                            Else
                                loFont = Value
                            End If
                        End With
                    Else
                        loFont = Value
                    End If

                    MyBase.Font = loFont
                    If mblnIsLoaded Then
                        ForceAutoSize()
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base AutoSize with the private flag, which is what ForceAutoSize and the Font
    ''' setter read.
    ''' </summary>
    Public Overrides Property AutoSize() As Boolean
        Get
            Return Me.mblnAutoSize
        End Get
        Set(ByVal value As Boolean)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                Me.mblnAutoSize = value
                If mblnIsLoaded Then ForceAutoSize()
            End If
        End Set
    End Property

    Public Property FontMaxSize() As Single
        Get
            Return Me.msngMaxFontSize
        End Get
        Set(ByVal Value As Single)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                ' The maximum can't drop below the current font size. For example, with a 9pt
                ' font, setting 8 stores 9.
                If Value < Me.Font.Size Then
                    Me.msngMaxFontSize = Me.Font.Size
                Else
                    Me.msngMaxFontSize = Value
                End If
                If mblnIsLoaded Then ForceAutoSize()
            End If
        End Set
    End Property

    Public Property FontMinSize() As Single
        Get
            Return Me.msngMinFontSize
        End Get
        Set(ByVal Value As Single)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                ' The minimum can't rise above the current font size. For example, with a 9pt
                ' font, setting 12 stores 9.
                If Value > Me.Font.Size Then
                    Me.msngMinFontSize = Me.Font.Size
                Else
                    Me.msngMinFontSize = Value
                End If
                If mblnIsLoaded Then ForceAutoSize()
            End If
        End Set
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Sizes once with all settings applied so far, then sets the flag so later setters resize at
    ''' once.
    ''' </summary>
    Private Sub DropDownRadioButton_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ForceAutoSize()
        mblnIsLoaded = True
    End Sub

#End Region

#Region " BetterCheckBox "

    ''' <summary>
    ''' Forwards every check box state change as CheckedChanged, carrying the shown item.
    ''' </summary>
    Private Sub bcbCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbCheckBox.CheckedChanged
        RaiseEvent CheckedChanged(moDropDownItem)
    End Sub

    Private Sub bcbCheckBox_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles bcbCheckBox.MouseUp
        ' Forwards the check box's own sender, not this control.
        RaiseEvent MouseUp(sender, e)
    End Sub
    ''' <summary>
    ''' The IDropDownParent view of the state lives on the check box. Setting it fires the check
    ''' box's CheckedChanged.
    ''' </summary>
    Public Property Checked As Boolean Implements IDropDownParent.Checked
        Get
            Return bcbCheckBox.Checked
        End Get
        Set(value As Boolean)
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Else
                bcbCheckBox.Checked = value
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Passes through to the base Name to satisfy IDropDownParent.
    ''' </summary>
    Public Overloads Property Name As String Implements IDropDownParent.Name
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            MyBase.Name = value
        End Set
    End Property

End Class
