' Shows a horizontal strip of drop-down tabs, one DropDownTab per group of DropDownItem objects
' that share a trimmed ParentListName, inside pnlContainer with a custom scroll control. SetTabs
' groups the items, SetTabItems replaces the stored groups and old tabs, and UpdateTabDisplay
' builds, reuses, disposes and positions the tabs for the visible range from a TabStripDimentions
' snapshot taken by GetTabStripDimentions. The scroll value is the index of the first visible
' group, and ForceItemVisible and GetScrollValueToFitIndexRight move it so a selected item's tab
' is on screen. Tab events are wired in AddTabHandlers, removed in RemoveTabHandlers and re-raised
' as the strip's own events. Every public setter and selection call must run on the GUI thread or
' it throws.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports DALLEDEX.APIPlus

Public Class DropDownTabStrip2
	Implements System.Collections.Generic.IEnumerable(Of DropDownItemList)

	Public Sub New()
		'Standard Windows Form Control Designer stuff
		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Initialize ToolTip control
		moToolTip = New ToolTip()
		' The tooltip hides after 2000 ms and waits 4000 ms before showing again when the pointer
		' moves to another tab.
		moToolTip.AutoPopDelay = 2000
		'Set the background to be Light Yellow
		moToolTip.BackColor = System.Drawing.Color.FromArgb(CType(255, System.Byte), CType(255, System.Byte), CType(225, System.Byte))
		moToolTip.ReshowDelay = 4000
	End Sub
	Protected Overrides Sub InitLayout()
		MyBase.InitLayout()
		pnlContainer.Left = 0
		' The scroll range covers group indexes, so with no groups the maximum is -1.
		moNoSlideHScroll.MaxScrollValue = mhalDropDownItems.Count - 1
		moNoSlideHScroll.MinScrollValue = 0
	End Sub

#Region " Events Declarations "

	Public Event DropDownItemChanged(ByVal poDropDownItem As DropDownItem)
	Public Event CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem)
	Public Event MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
	Public Event MouseDownInactiveArea(ByVal sender As Object, ByVal e As MouseEventArgs)
	Public Event MouseMoveInactiveArea(ByVal sender As Object, ByVal e As MouseEventArgs)
	Public Event MouseUpInactiveArea(ByVal sender As Object, ByVal e As MouseEventArgs)

#End Region

#Region " Private Variables "

	Private mblnPreHandleUpdateRequested As Boolean = False
	Private moFirstItem As DropDownItem
	Private mhalDropDownItems As New List(Of DropDownItemList)
	Private mhashAllItems As New Dictionary(Of String, DropDownItem)
	Private moButtonsInOrder As New HashArrayList
	Private moDropDownItem As DropDownItem
	Private moHitTest As DropDownTab
	Private mblnLastTabDisplayed As Boolean
	Private mblnPainted As Boolean
	Private mblnHideScroll As Boolean
	Private mintDockPaddingAll As Integer

#End Region

#Region " Public Properties "
	''' <summary>
	''' A new value goes to the scroll control at once, but tabs only pick it up on the next
	''' UpdateTabDisplay rebuild.
	''' </summary>
	<System.ComponentModel.DefaultValueAttribute(False)> _
	Public Property OverrideGlobalFlatStyle() As Boolean
		Get
			Return mblnOverrideGlobalFlatStyle
		End Get
		Set(ByVal Value As Boolean)
			mblnOverrideGlobalFlatStyle = Value
			moNoSlideHScroll.OverrideGlobalFlatStyle = Value
		End Set
	End Property
	<System.ComponentModel.DefaultValueAttribute(False)> _
	Public Property ScaleMode() As ImageScaleMode
		Get
			Return mblnImageScaleMode
		End Get
		Set(ByVal Value As ImageScaleMode)
			mblnImageScaleMode = Value
		End Set
	End Property
	Private msngFontMaxSize As Single = 20.0
	''' <summary>
	''' Tabs only receive a new size on the next UpdateTabDisplay rebuild, so setting it alone does
	''' not redraw.
	''' </summary>
	Public Property FontMaxSize() As Single
		Get
			Return msngFontMaxSize
		End Get
		Set(ByVal Value As Single)
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			msngFontMaxSize = Value
		End Set
	End Property
	Private msngFontMinSize As Single = 6.0
	Public Property FontMinSize() As Single
		Get
			Return msngFontMinSize
		End Get
		Set(ByVal Value As Single)
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			msngFontMinSize = Value
		End Set
	End Property

	Private mblnAutoSize As Boolean = False
	''' <summary>
	''' When True, GetTabStripDimentions measures each group with a Graphics object and the control
	''' font instead of using the items' Width values. Setting it does not trigger a relayout.
	''' </summary>
	Public Overrides Property AutoSize() As Boolean
		Get
			Return mblnAutoSize
		End Get
		Set(ByVal Value As Boolean)
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			mblnAutoSize = Value
		End Set
	End Property
	''' <summary>
	''' Uses the last layout snapshot. If every group already fits, nothing scrolls. If the last
	''' group is visible and the container is now wider than the width counted from one group before
	''' the scroll position, the scroll moves back one group so the extra space is filled.
	''' </summary>
	Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
		MyBase.OnSizeChanged(e)
		If mhalDropDownItems.Count > 0 Then
			Dim loTabDim As TabStripDimentions = moLastTabDim
			If loTabDim.TotalVisibleWidth < pnlContainer.Width AndAlso loTabDim.LastTabVisible() AndAlso loTabDim.FirstTabVisible() Then
			Else
				If loTabDim.LastTabVisible() AndAlso pnlContainer.Width > loTabDim.NextWidthLeft Then
					moNoSlideHScroll.ScrollValue = Math.Max(loTabDim.FirstVisibleTab - 1, 0)
				End If
			End If
			UpdateTabDisplay()
		End If
	End Sub
	Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
		MyBase.OnFontChanged(e)
		UpdateTabDisplay()
	End Sub
	Protected Overrides Sub OnDockChanged(ByVal e As System.EventArgs)
		MyBase.OnDockChanged(e)
		UpdateTabDisplay()
	End Sub
	''' <summary>
	''' Recomputed by UpdateTabDisplay and returned by GetPreferredSize as the strip's height.
	''' </summary>
	Private miPreferedHeight As Integer = 20
	Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
		'This function is what the Editor Highlevel screens call we need to ajust Our size as items are added
		' Change the preferred height and whatever is returned 
		' will be used as the new set size in the editor
		Dim loSize As Size = MyBase.GetPreferredSize(proposedSize)
		loSize.Height = miPreferedHeight

		Return loSize
	End Function
	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		MyBase.OnPaint(e)
		mblnPainted = True
	End Sub
	''' <summary>
	''' An unknown or blank name resolves to Nothing, and the overload below then returns Nothing
	''' without selecting anything.
	''' </summary>
	Public Function SelectItem(ByVal Name As String, Optional ByVal pblnChecked As Boolean = True) As DropDownItem
		If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		Dim poDropDownItem As DropDownItem = Me(Name)
		Return SelectItem(poDropDownItem, pblnChecked)
	End Function
	''' <summary>
	''' moFirstItem is the first item of the first non-empty group, set by SetTabItems.
	''' </summary>
	Public Function SelectFirstItem(Optional ByVal pblnChecked As Boolean = True) As DropDownItem
		If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		If moFirstItem IsNot Nothing Then
			Return SelectItem(moFirstItem, pblnChecked)
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' Replaces the argument with the stored instance of the same name, scrolls its tab into view,
	''' then tells the item to select itself. Errors are traced and the resolved item is still
	''' returned.
	''' </summary>
	Public Function SelectItem(ByVal poDropDownItem As DropDownItem, Optional ByVal pblnChecked As Boolean = True) As DropDownItem
		If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		Dim loDropDownItem As DropDownItem = poDropDownItem
		Try
			If poDropDownItem IsNot Nothing Then

				If mhashAllItems.ContainsKey(poDropDownItem.Name) Then loDropDownItem = mhashAllItems(poDropDownItem.Name)
				' The first selection after SetTabItems always scrolls so the item's group ends at
				' the right edge. Later selections scroll only when the group lies outside the
				' visible range.
				If moDropDownItem Is Nothing Then  'Run one time only
					loDropDownItem = ForceItemVisible(loDropDownItem, True)
				Else
					loDropDownItem = ForceItemVisible(loDropDownItem, False)
				End If
				' Skips the item's SelectItem call when the same item is asked for again with the
				' same checked state.
				If moDropDownItem IsNot Nothing AndAlso loDropDownItem Is moDropDownItem AndAlso moDropDownItem.ParentChecked = pblnChecked Then Return loDropDownItem 'No Change
				moDropDownItem = loDropDownItem
				loDropDownItem.SelectItem(pblnChecked)
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
		Return loDropDownItem
	End Function
	''' <summary>
	''' Looks up an item by name across all groups. A blank or whitespace name returns Nothing
	''' without a lookup.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal Name As String) As DropDownItem
		Get
			Dim loButton As DropDownItem = Nothing
			If Trim$(Name) = "" Then Return Nothing
			If mhashAllItems.TryGetValue(Name, loButton) Then Return loButton
			Return Nothing
		End Get
	End Property
	''' <summary>
	''' Applies to the tabs that exist now. Tabs created later get the value in UpdateTabDisplay.
	''' </summary>
	Public Property DockPaddingAll() As Integer
		Get
			Return mintDockPaddingAll
		End Get
		Set(ByVal Value As Integer)
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			mintDockPaddingAll = Value
			For liIndex As Integer = 0 To moButtonsInOrder.Count - 1
				CType(moButtonsInOrder(liIndex), DropDownTab).DockPadding.All = mintDockPaddingAll
			Next
		End Set
	End Property

#End Region

	''' <summary>
	''' Leaves the strip untouched when the incoming items match what is shown, so the current tabs
	''' and selection survive.
	''' </summary>
	Public Sub SetTabs(ByVal poDropDownItems As IEnumerable(Of DropDownItem))
		If ContainsTabs(poDropDownItems) Then
			Tracing.Trace("DropDownTabStrip.SetTabs(), Exiting because collection of tabs is the same as already displayed.")
			Exit Sub
		End If

		Dim laDropDownItems As List(Of DropDownItemList) = BuildDropDownCollection(poDropDownItems)
		SetTabItems(laDropDownItems)
	End Sub

	''' <summary>
	''' Returns True only when the counts match and every incoming name already exists under the
	''' same ParentListName. For example, existing A and B in group P1 against incoming A in P1 and
	''' B in P2 returns False, and the tabs are rebuilt.
	''' </summary>
	Public Function ContainsTabs(ByVal poDropDownItems As IEnumerable(Of DropDownItem)) As Boolean
		Dim lblnFound As Boolean
		If poDropDownItems.Count = mhashAllItems.Count Then
			lblnFound = False
			For Each loDropDownItem As DropDownItem In poDropDownItems
				Dim loExistingItem As DropDownItem = Nothing
				If mhashAllItems.TryGetValue(loDropDownItem.Name, loExistingItem) Then
					If loExistingItem.ParentListName <> loDropDownItem.ParentListName Then
						lblnFound = True
						Exit For
					End If
				Else
					lblnFound = True
					Exit For
				End If
			Next
			If Not lblnFound Then
				Tracing.Trace("DropDownTabStrip.SetTabs(), Exiting because collection of tabs is the same as already displayed.")
				Return True
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' Groups items by trimmed ParentListName, keeping groups and items in first-appearance order.
	''' Null entries are skipped, and a repeated name keeps only its first occurrence. For example,
	''' A(P1), B(P2), C(P1), A(P2) gives [P1: A, C] and [P2: B]. On an exception the groups built so
	''' far are returned.
	''' </summary>
	Private Shared Function BuildDropDownCollection(ByVal poDropDownItems As IEnumerable(Of DropDownItem)) As List(Of DropDownItemList)
		Dim laDropDownItemLists As New List(Of DropDownItemList)
		Dim laDropDownItemListCache As New Dictionary(Of String, DropDownItemList)
		Dim laDropDownItemUniqueCheck As New HashSet(Of String)

		Try
			If poDropDownItems IsNot Nothing Then
				For Each loItem As DropDownItem In poDropDownItems
					If loItem Is Nothing Then Continue For 'may have nothing in a List
					If laDropDownItemUniqueCheck.Contains(loItem.Name) Then
						Tracing.Trace("DropDownTabStrip2.BuildDropDownCollection(), Item [{0}] appears more than once in the collection.", loItem.Name)
						Continue For
					End If
					Dim lsParentListName As String = Trim$(loItem.ParentListName)
					Dim loParentList As DropDownItemList = Nothing
					If laDropDownItemListCache.TryGetValue(lsParentListName, loParentList) Then
						loParentList.Add(loItem)
					Else
						loParentList = New DropDownItemList(lsParentListName)
						loParentList.Add(loItem)
						laDropDownItemListCache.Add(lsParentListName, loParentList)
						laDropDownItemLists.Add(loParentList)
					End If
					laDropDownItemUniqueCheck.Add(loItem.Name)
				Next
			End If
		Catch ex As Exception
			Tracing.ErrorTrace("DropDownTabStrip2.BuildDropDownCollection(), Error: {0}", ex)
		End Try
		Return laDropDownItemLists
	End Function
	''' <summary>
	''' Resets the selection, the groups, the name index, the panel's controls and the last layout
	''' snapshot.
	''' </summary>
	Public Sub Clear()
		If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		Try
			moDropDownItem = Nothing
			mhalDropDownItems.Clear()
			mhashAllItems.Clear()
			pnlContainer.Controls.Clear()
			moButtonsInOrder.Clear()
			moLastTabDim = Nothing
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub
	''' <summary>
	''' Takes the given list as the strip's own group list, then tears down every existing tab:
	''' handlers are detached, the tab is cleared, removed from the panel and disposed.
	''' </summary>
	Private Sub SetTabItems(ByVal poDropDownItems As List(Of DropDownItemList))
		If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

		Try
			moDropDownItem = Nothing
			moFirstItem = Nothing

			mhalDropDownItems = poDropDownItems
			mhashAllItems.Clear()

			For liButtonIndex As Integer = 0 To moButtonsInOrder.Count - 1
				Dim loButton As DropDownTab = CType(moButtonsInOrder(liButtonIndex), DropDownTab)
				If loButton Is Nothing Then Continue For
				RemoveTabHandlers(loButton)
				loButton.Clear()
				pnlContainer.Controls.Remove(loButton)
				loButton.Dispose()
			Next
			pnlContainer.Controls.Clear()

			moButtonsInOrder.Clear()
			' Resetting the snapshot makes the next UpdateTabDisplay see changed dimensions, so it
			' rebuilds the tabs instead of skipping.
			moLastTabDim = Nothing
			For Each loDropDownTabList As DropDownItemList In mhalDropDownItems
				For Each loDropDownItem As DropDownItem In loDropDownTabList
					' Indexes every item by name and remembers the first one for SelectFirstItem.
					If moFirstItem Is Nothing Then moFirstItem = loDropDownItem
					mhashAllItems(loDropDownItem.Name) = loDropDownItem
				Next
			Next
			Me.SuspendLayout()
			pnlContainer.SuspendLayout()
			moNoSlideHScroll.MaxScrollValue = mhalDropDownItems.Count - 1
			moNoSlideHScroll.MinScrollValue = 0
			pnlContainer.ResumeLayout()
			Me.ResumeLayout()

			UpdateTabDisplay()

		Catch ex As Exception
			System.Diagnostics.Trace.WriteLine("DropDownTabStrip::Add Error: " + ex.ToString, "Error")
		End Try
	End Sub

	''' <summary>
	''' Number of groups, which is the number of tabs if all were shown. ItemCount is the number of
	''' items across all groups.
	''' </summary>
	Public Function Count() As Integer
		Return mhalDropDownItems.Count
	End Function
	Public Function ItemCount() As Integer
		Return mhashAllItems.Count
	End Function

	''' <summary>
	''' Skipped while UpdateTabDisplay runs; it is called again from that method's Finally block
	''' after the flag is cleared.
	''' </summary>
	Private Sub DisplayScrollbar()
		If mblnUpdating Then Exit Sub
		Try
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			If mblnHideScroll Then
				moNoSlideHScroll.Visible = False
				Exit Sub
			End If

			Dim liWidth As Integer = 0
			' Once the strip is scrolled past the first group the scroll stays visible, so the
			' user can scroll back even when the remaining tabs fit.
			If moNoSlideHScroll.ScrollValue > 0 Then
				moNoSlideHScroll.Visible = True
				Exit Sub
			Else
				For Each Ctrl As Control In pnlContainer.Controls
					Dim loTab As DropDownTab = TryCast(Ctrl, DropDownTab)
					If loTab IsNot Nothing Then
						liWidth += loTab.Width
					End If
				Next
			End If
			If liWidth > 0 Then
				' Otherwise the scroll is shown only when the summed width of the tabs on the
				' panel exceeds the panel width, and Visible is only assigned when it changes.
				If moNoSlideHScroll.Visible <> (liWidth > pnlContainer.Width) Then
					moNoSlideHScroll.Visible = liWidth > pnlContainer.Width
				End If
			Else
				moNoSlideHScroll.Visible = False
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub
	Public Property HideScroll() As Boolean
		Get
			Return mblnHideScroll
		End Get
		Set(ByVal Value As Boolean)
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			mblnHideScroll = Value
		End Set
	End Property
	''' <summary>
	''' Keeps the strip's current item in step with a tab's own drop-down choice before passing it
	''' on.
	''' </summary>
	Private Sub TabDropDownItemChanged(ByVal poDropDownItem As DropDownItem)
		If poDropDownItem Is Nothing Then Return
		moDropDownItem = poDropDownItem
		RaiseEvent DropDownItemChanged(poDropDownItem)
	End Sub
	Private Sub TabSizeChanged(ByVal poDropDownItem As DropDownItem, ByVal poSize As Size)
		UpdateTabDisplay()
	End Sub
	''' <summary>
	''' Records the tab as the hit-test target used by the mouse-up logic. Only check events are
	''' forwarded. If the tab's right edge is not inside the container, SelectItem scrolls it into
	''' view.
	''' </summary>
	Private Sub TabCheckedChanged(ByVal poDropDownItem As DropDownItem)
		Dim loButton As DropDownTab = CType(moButtonsInOrder(poDropDownItem.ParentListName), DropDownTab)
		moHitTest = loButton
		If loButton Is Nothing Then Return
		If poDropDownItem.ParentChecked Then
			moDropDownItem = poDropDownItem
			If loButton.Left + loButton.Width < pnlContainer.Width Then
			Else
				SelectItem(poDropDownItem, True)
			End If
			RaiseEvent CheckedChanged(Me, poDropDownItem)
		End If
	End Sub

#Region " Select and Unselect tabs on the Mouse Click. "

	Private mblnAllowNoActiveTab As Boolean = False
	Public Property AllowNoActiveTab() As Boolean
		Get
			Return mblnAllowNoActiveTab
		End Get
		Set(ByVal Value As Boolean)
			If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			mblnAllowNoActiveTab = Value
		End Set
	End Property

	Private Sub TabGotFocus(ByVal sender As Object, ByVal e As EventArgs)
		'I can work here for less tabs displayed!, but then if a scroll appears it steals focus and leaves a Tab unselected
		pnlContainer.Focus()
	End Sub

#End Region

#Region " Refresh after scroll value changes. "

	Private Sub moNoSlideHScroll_ScrollValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles moNoSlideHScroll.ScrollValueChanged
		UpdateTabDisplay()
	End Sub
#End Region

#Region " Clear all radio buttons on ""No Active"" Mouse Down and Up "

	Private Sub AddHandlers()
		AddHandler pnlContainer.MouseUp, AddressOf TabMouseup
	End Sub

	''' <summary>
	''' Set on mouse-down over the already-checked hit-test tab and consumed on mouse-up, so only a
	''' full click on a tab that was already checked unchecks it.
	''' </summary>
	Private mblnClearRadios As Boolean
	''' <summary>
	''' With AllowNoActiveTab, a mouse-up inside the hit-test tab's bounds (edges included) after a
	''' qualifying mouse-down unchecks that tab and raises CheckedChanged with its item. MouseUp is
	''' raised in every case.
	''' </summary>
	Private Sub TabMouseup(ByVal sender As Object, ByVal e As MouseEventArgs)
		If Me.AllowNoActiveTab Then
			If Not moHitTest Is Nothing Then
				If moHitTest.Checked Then
					Dim lpLocation As System.Drawing.Point = moHitTest.PointToClient(System.Windows.Forms.Control.MousePosition)
					If lpLocation.X >= 0 And lpLocation.Y >= 0 And lpLocation.X <= moHitTest.Width And lpLocation.Y <= moHitTest.Height Then
						If mblnClearRadios Then
							moHitTest.Checked = False
							RaiseEvent CheckedChanged(Me, moHitTest.DropDownItem)
							moHitTest = Nothing
						End If
					End If
				End If
			End If
			mblnClearRadios = False
		End If
		RaiseEvent MouseUp(sender, e)
	End Sub

	Private Sub TabMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
		If Me.AllowNoActiveTab Then
			Dim loTab As DropDownTab = CType(sender, DropDownTab)
			If Not moHitTest Is Nothing AndAlso loTab Is moHitTest Then
				If moHitTest.Checked Then mblnClearRadios = True
			End If
		End If
	End Sub

#End Region

#Region " Method: UpdateTabDisplay() - The controls of the userdropdowntabstrip, strip, view "
	''' <summary>
	''' Re-entrancy guard: nested calls, for example from tab size changes caused by this method,
	''' return at once.
	''' </summary>
	Dim mblnUpdating As Boolean
	Private moLastTabDim As TabStripDimentions
	''' <summary>
	''' If the handle does not exist yet, the request is recorded and replayed by the HandleCreated
	''' handler. Calls from another thread are logged and re-posted to the GUI thread.
	''' </summary>
	Public Sub UpdateTabDisplay()
		If Not Me.IsHandleCreated Then
			mblnPreHandleUpdateRequested = True
		End If
		If mblnUpdating Then Exit Sub
		If Not IsHandleCreated Then Exit Sub
		If Me.InvokeRequired Then
			Tracing.ErrorTrace("DropDownTabDisplay.UpdateTabDisplay(), **** NOT ON GUI THREAD. ****  {0}", New StackTrace)
			Me.BeginInvoke(New MethodInvoker(AddressOf UpdateTabDisplay))
			Exit Sub
		End If
		Try
			mblnUpdating = True
			Try
				Dim loButtonsInOrder As New HashArrayList
				Dim laNewButtons As New ArrayList
				Dim loTabStripDim As TabStripDimentions = GetTabStripDimentions()

				Me.SuspendLayout()
				pnlContainer.SuspendLayout()

				' calculate the multiline change
				miPreferedHeight = 20
				' Docked top, bottom or none, the height is the tallest preferred tab height (at
				' least 20), with each tab's font synced first. Docked left, right or fill, it
				' takes the parent's client height less its vertical padding.
				If (Me.Dock <> DockStyle.Left AndAlso Me.Dock <> DockStyle.Right AndAlso Not Me.Dock = DockStyle.Fill) Then
					For liButtonIndex As Integer = 0 To moButtonsInOrder.Count - 1
						Dim loButton As DropDownTab = CType(moButtonsInOrder(liButtonIndex), DropDownTab)
						If Not loButton.Font.Equals(Me.Font) Then loButton.Font = Me.Font
						miPreferedHeight = Math.Max(miPreferedHeight, loButton.GetPreferedSize().Height)
					Next
				Else
					miPreferedHeight = Me.Parent.ClientRectangle.Height - Me.Parent.Padding.Vertical
				End If

				' The tab set is rebuilt only when the new snapshot differs from the last one
				' (default field-by-field structure comparison) and is not empty.
				If loTabStripDim.Equals(moLastTabDim) OrElse loTabStripDim.IsEmpty Then
				Else

					Dim liButtonIndex As Integer = 0
					' All handlers are detached here and reattached in the layout loop below, so
					' each kept tab ends up with exactly one subscription of each handler.
					For liButtonIndex = 0 To moButtonsInOrder.Count - 1
						Dim loButton As DropDownTab = CType(moButtonsInOrder(liButtonIndex), DropDownTab)
						RemoveTabHandlers(loButton)
					Next

					moToolTip.RemoveAll()

					' Reuses the tab whose name matches the group or creates one. Each tab is
					' moved to the new ordered collection and taken out of the old one, so the old
					' collection ends up holding only tabs that are no longer in range.
					For liIndex As Integer = loTabStripDim.FirstVisibleTab To loTabStripDim.LastVisibleTab
						Dim loList As DropDownItemList = mhalDropDownItems(liIndex)
						Dim loDropDownTab As DropDownTab = CType(moButtonsInOrder(loList.Name), DropDownTab)
						If loDropDownTab Is Nothing Then
							loDropDownTab = New DropDownTab
							loDropDownTab.Name = loList.Name
							' New tabs are added to the panel only after they are sized and
							' positioned below.
							laNewButtons.Add(loDropDownTab)
							loDropDownTab.Add(loList)
						End If

						With loDropDownTab
							If .Name <> loList.Name Then .Name = loList.Name
							.Dock = DockStyle.None
							If .FontMaxSize <> msngFontMaxSize Then .FontMaxSize = msngFontMaxSize
							If .FontMinSize <> msngFontMinSize Then .FontMinSize = msngFontMinSize
							If .Height <> miPreferedHeight Then .Height = miPreferedHeight
							If .DockPadding.All <> mintDockPaddingAll Then .DockPadding.All = mintDockPaddingAll
							If Not .Font.Equals(Me.Font) Then .Font = Me.Font
							If .TabStop Then .TabStop = False
							.OverrideGlobalFlatStyle = OverrideGlobalFlatStyle

							.DisplayCount = 20
							.SetToolTip(moToolTip)
							.ScaleMode = ScaleMode
						End With

						loButtonsInOrder.Add(loDropDownTab, loDropDownTab.Name)
						moButtonsInOrder.Remove(loDropDownTab.Name)
					Next

					' Tabs left in the old collection are outside the visible range and are
					' cleared, removed and disposed.
					For liButtonIndex = 0 To moButtonsInOrder.Count - 1
						Dim loButton As DropDownTab = CType(moButtonsInOrder(liButtonIndex), DropDownTab)
						If loButton Is Nothing Then Continue For
						If Not loButtonsInOrder.Contains(loButton.Name) Then
							loButton.Clear()
							pnlContainer.Controls.Remove(loButton)
							loButton.Dispose()
						End If
					Next

					moButtonsInOrder = loButtonsInOrder

					' Brings the current item's tab back into agreement with the selection. With
					' AllowNoActiveTab the tab's unchecked state is pushed to the item; otherwise
					' the tab is checked. Handlers are still detached at this point.
					If Not moDropDownItem Is Nothing Then
						Dim loTab As DropDownTab = CType(loButtonsInOrder.Item(moDropDownItem.ParentListName), DropDownTab)
						If Not loTab Is Nothing AndAlso loTab.Visible Then
							If Not loTab.Checked Then
								If Me.AllowNoActiveTab Then
									moDropDownItem.SelectItem(loTab.Checked)
								Else
									If Not loTab.Checked Then loTab.Checked = True 'Causes a raise event of TabCheckedChanged
								End If
							End If
						End If
					End If

					' Lays tabs out left to right at y = 0, each at its preferred width. For
					' example, widths 60, 80 and 50 place tabs at x = 0, 60 and 140.
					Dim liLeft As Integer = 0
					Dim liWidth As Integer = 0
					For liButtonIndex = 0 To moButtonsInOrder.Count - 1
						Dim loButton As DropDownTab = CType(moButtonsInOrder(liButtonIndex), DropDownTab)

						AddTabHandlers(loButton)

						loButton.Dock = DockStyle.None

						liWidth = loButton.GetPreferedSize().Width

						Dim loTButtonSize As System.Drawing.Size = New System.Drawing.Size(liWidth, miPreferedHeight)
						If Not loButton.Size.Equals(loTButtonSize) Then loButton.Size = loTButtonSize

						Dim loTButtonLoc As System.Drawing.Point = New System.Drawing.Point(liLeft, 0)
						If Not loButton.Location.Equals(loTButtonLoc) Then loButton.Location = loTButtonLoc

						liLeft += liWidth

					Next

					For liIndex As Integer = 0 To laNewButtons.Count - 1
						Dim loButton As DropDownTab = CType(laNewButtons(liIndex), DropDownTab)
						pnlContainer.Controls.Add(loButton)
					Next

				End If

				' Stored even when the rebuild was skipped, so the next call compares against the
				' latest dimensions.
				moLastTabDim = loTabStripDim

			Catch ex As Exception
				TraceException(TraceLevel.Error, ex, "", "")
			Finally
				pnlContainer.ResumeLayout()
				Me.ResumeLayout()
			End Try

			' Heights are enforced again after layout resumes, in case resuming changed them.
			For liButtonIndex As Integer = 0 To moButtonsInOrder.Count - 1
				Dim loButton As DropDownTab = CType(moButtonsInOrder(liButtonIndex), DropDownTab)
				If Not loButton.Height = miPreferedHeight Then loButton.Height = miPreferedHeight
			Next

			' Re-applies the current item's checked state to the rebuilt tabs.
			If Not moDropDownItem Is Nothing Then
				moDropDownItem.SelectItem(moDropDownItem.ParentChecked)
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		Finally
			mblnUpdating = False
			If Not Me.Height = miPreferedHeight Then Me.Height = miPreferedHeight
			DisplayScrollbar()
		End Try
	End Sub
	''' <summary>
	''' Subscribes the strip to one tab's events. It is paired with RemoveTabHandlers and must not
	''' be called twice on a tab without a removal in between.
	''' </summary>
	Private Sub AddTabHandlers(ByVal tab As DropDownTab)
		Try
			If Not tab Is Nothing Then
				With tab
					AddHandler .MouseUp, AddressOf TabMouseup
					AddHandler .MouseDown, AddressOf TabMouseDown
					AddHandler .CheckedChanged, AddressOf TabCheckedChanged
					AddHandler .GotFocus, AddressOf TabGotFocus
					AddHandler .DropDownItemChanged, AddressOf TabDropDownItemChanged
					AddHandler .SizeChanged, AddressOf TabSizeChanged

				End With
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub
	Private Sub RemoveTabHandlers(ByVal tab As DropDownTab)
		Try
			If Not tab Is Nothing Then
				With tab
					RemoveHandler .MouseUp, AddressOf TabMouseup
					RemoveHandler .MouseDown, AddressOf TabMouseDown
					RemoveHandler .CheckedChanged, AddressOf TabCheckedChanged
					RemoveHandler .GotFocus, AddressOf TabGotFocus
					RemoveHandler .DropDownItemChanged, AddressOf TabDropDownItemChanged
					RemoveHandler .SizeChanged, AddressOf TabSizeChanged
				End With
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub
#End Region

#Region " Get/Set Props "

	Public ReadOnly Property DropDownItem() As DropDownItem
		Get
			Return moDropDownItem
		End Get
	End Property
#End Region

	''' <summary>
	''' Snapshot of the strip's widths and visible range for one scroll position. Each width and
	''' tab-index setter marks it non-empty, but FontSize does not, so a default value reports
	''' IsEmpty.
	''' </summary>
	Public Structure TabStripDimentions
		Private mblnNotEmpty As Boolean
		Private miTVW As Integer
		Private miNWR As Integer
		Private miNWL As Integer
		Private miFVT As Integer
		Private miLVT As Integer
		Private msngFS As Single
		''' <summary>
		''' Compares every value except the empty flag.
		''' </summary>
		Public Function IsEqual(ByVal poTabStripDimentions As TabStripDimentions) As Boolean
			If poTabStripDimentions.FontSize <> FontSize Then Return False
			If poTabStripDimentions.NextWidthRight <> NextWidthRight Then Return False
			If poTabStripDimentions.NextWidthLeft <> NextWidthLeft Then Return False
			If poTabStripDimentions.TotalVisibleWidth <> TotalVisibleWidth Then Return False
			If poTabStripDimentions.TotalPossibleWidth <> TotalPossibleWidth Then Return False
			If poTabStripDimentions.FirstVisibleTab <> FirstVisibleTab Then Return False
			If poTabStripDimentions.LastVisibleTab <> LastVisibleTab Then Return False
			Return True
		End Function
		Public Property FontSize() As Single
			Get
				Return msngFS
			End Get
			Set(ByVal Value As Single)
				msngFS = Value
			End Set
		End Property
		Public Property TotalVisibleWidth() As Integer
			Get
				Return miTVW
			End Get
			Set(ByVal Value As Integer)
				mblnNotEmpty = True
				miTVW = Value
			End Set
		End Property
		Private miTPW As Integer
		Public Property TotalPossibleWidth() As Integer
			Get
				Return miTPW
			End Get
			Set(ByVal Value As Integer)
				mblnNotEmpty = True
				miTPW = Value
			End Set
		End Property
		Public Property NextWidthRight() As Integer
			Get
				Return miNWR
			End Get
			Set(ByVal Value As Integer)
				mblnNotEmpty = True
				miNWR = Value
			End Set
		End Property
		Public Property NextWidthLeft() As Integer
			Get
				Return miNWL
			End Get
			Set(ByVal Value As Integer)
				mblnNotEmpty = True
				miNWL = Value
			End Set
		End Property
		''' <summary>
		''' True when no group beyond the container width was counted, meaning the loop reached the
		''' end of the groups before overflowing.
		''' </summary>
		Public Function LastTabVisible() As Boolean
			Return TotalVisibleWidth = NextWidthRight
		End Function
		''' <summary>
		''' True when no group before the scroll position was counted, which happens when the scroll
		''' value is 0.
		''' </summary>
		Public Function FirstTabVisible() As Boolean
			Return TotalVisibleWidth = NextWidthLeft
		End Function
		Public ReadOnly Property IsEmpty() As Boolean
			Get
				Return Not mblnNotEmpty
			End Get
		End Property
		Public Property FirstVisibleTab() As Integer
			Get
				Return miFVT
			End Get
			Set(ByVal Value As Integer)
				miFVT = Value
				mblnNotEmpty = True
			End Set
		End Property
		Public Property LastVisibleTab() As Integer
			Get
				Return miLVT
			End Get
			Set(ByVal Value As Integer)
				miLVT = Value
				mblnNotEmpty = True
			End Set
		End Property
	End Structure

	Dim mblnOverrideGlobalFlatStyle As Boolean
	Dim mblnImageScaleMode As ImageScaleMode
	Private miLastWidth As Integer

	''' <summary>
	''' Returns an empty snapshot when there are no groups. The first loop sums the width of every
	''' group into TotalPossibleWidth. The second starts one group before the scroll value:
	''' NextWidthLeft adds every group it reaches, TotalVisibleWidth and NextWidthRight add groups
	''' from the scroll value on, and once NextWidthRight passes the container width one more group
	''' is added to it and the loop stops.
	''' </summary>
	Public Function GetTabStripDimentions() As TabStripDimentions

		Dim loTabDim As TabStripDimentions
		If mhalDropDownItems Is Nothing OrElse mhalDropDownItems.Count <= 0 Then Return loTabDim

		Dim liScrollValueIndex As Integer = Math.Max(moNoSlideHScroll.ScrollValue - 1, 0)
		Dim liListMaxCount As Integer = mhalDropDownItems.Count - 1
		Dim liButtonMaxWidth As Integer
		Dim liIndex As Integer
		Dim loList As DropDownItemList
		Dim loItm As DropDownItem
		Dim loGraph As Graphics = Nothing

		loTabDim.FontSize = Me.Font.Size
		loTabDim.FirstVisibleTab = moNoSlideHScroll.ScrollValue
		If AutoSize Then loGraph = Me.CreateGraphics()
		For liIndex = 0 To mhalDropDownItems.Count - 1
			loList = mhalDropDownItems(liIndex)
			If loList Is Nothing Then Continue For
			If AutoSize Then
				liButtonMaxWidth = loList.GetMaxTabSize(loGraph, Me.Font).Width
			Else
				For liItemIndex As Integer = 0 To loList.Count - 1
					loItm = loList.Item(liItemIndex)
					liButtonMaxWidth = Math.Max(liButtonMaxWidth, loItm.Width)
				Next
			End If
			If liButtonMaxWidth > 0 Then loTabDim.TotalPossibleWidth += liButtonMaxWidth
			liButtonMaxWidth = 0
		Next

		' With a 200 px container, scroll 1 and widths 50, 80, 90, 70, 60, the loop gives
		' NextWidthLeft 290, TotalVisibleWidth 240, NextWidthRight 300, and visible tabs 1 to 3.
		' The tab that crossed the edge counts as visible.
		For liIndex = liScrollValueIndex To liListMaxCount
			loList = mhalDropDownItems(liIndex)
			If loList Is Nothing Then Continue For
			If AutoSize Then
				liButtonMaxWidth = loList.GetMaxTabSize(loGraph, Me.Font).Width
			Else
				For liItemIndex As Integer = 0 To loList.Count - 1
					loItm = loList.Item(liItemIndex)
					liButtonMaxWidth = Math.Max(liButtonMaxWidth, loItm.Width)
				Next
			End If
			If liButtonMaxWidth > 0 Then
				If loTabDim.NextWidthRight > pnlContainer.Width Then
					loTabDim.NextWidthRight += liButtonMaxWidth
					Exit For
				End If

				loTabDim.NextWidthLeft += liButtonMaxWidth
				If liIndex >= moNoSlideHScroll.ScrollValue Then
					loTabDim.TotalVisibleWidth += liButtonMaxWidth
					loTabDim.NextWidthRight += liButtonMaxWidth
				End If

				loTabDim.LastVisibleTab = liIndex
				liButtonMaxWidth = 0
			End If
		Next

		If loGraph IsNot Nothing Then loGraph.Dispose()

		Return loTabDim

	End Function

	''' <summary>
	''' With scrolling allowed and a previous layout, the scroll value changes only when needed: a
	''' forced or past-the-end group is right-aligned, and an earlier group becomes the first
	''' visible one. Without an item or a previous layout, the scroll resets to 0 and the first item
	''' of the first group is returned instead. The display is refreshed in every case.
	''' </summary>
	Private Function ForceItemVisible(ByVal poItem As DropDownItem, Optional ByVal pblnForceFirst As Boolean = False) As DropDownItem
		Try
			If Not HideScroll Then
				If Not poItem Is Nothing AndAlso Not moLastTabDim.IsEmpty Then
					Dim liIndexOf As Integer = mhalDropDownItems.FindIndex(Function(oList) oList.Name = poItem.ParentListName)
					If pblnForceFirst Then
						moNoSlideHScroll.ScrollValue = GetScrollValueToFitIndexRight(liIndexOf)
					ElseIf liIndexOf > moLastTabDim.LastVisibleTab Then
						moNoSlideHScroll.ScrollValue = GetScrollValueToFitIndexRight(liIndexOf)
					ElseIf liIndexOf < moLastTabDim.FirstVisibleTab Then
						moNoSlideHScroll.ScrollValue = liIndexOf
					End If
				Else
					moNoSlideHScroll.ScrollValue = 0
					If mhalDropDownItems.Count > 0 Then
						Dim loList As DropDownItemList = mhalDropDownItems(0)
						If loList.Count > 0 Then
							Dim loItm As DropDownItem = loList(0)
							poItem = loItm
						End If
					End If
				End If
			End If
			UpdateTabDisplay()
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
		Return poItem
	End Function

	''' <summary>
	''' Walks back from the given group, adding measured widths, and returns the lowest index whose
	''' sum still stays under the container width. With a 200 px container and widths 80, 90, 70 at
	''' indexes 1 to 3, target 3 gives 2. Groups with zero width are skipped without moving the
	''' result.
	''' </summary>
	Private Function GetScrollValueToFitIndexRight(ByVal piIndex As Integer) As Integer
		Dim liIndex As Integer = Math.Max(piIndex, 0)
		Dim liLimit As Integer = 0
		Dim liTotalWidth As Integer
		Dim liRet As Integer = piIndex
		For liIndex = liIndex To liLimit Step -1
			'the loList.GetMaxTabSize() depends on the Font Being set so call it with a graph and the control font.
			Dim loList As DropDownItemList = mhalDropDownItems(liIndex)
			Dim loGraph As Graphics = Me.CreateGraphics()
			Dim loSize As Size = loList.GetMaxTabSize(loGraph, Me.Font)
			loGraph.Dispose()
			If loSize.Width > 0 Then
				liTotalWidth += loSize.Width
				If liTotalWidth >= pnlContainer.Width Then
					Exit For
				End If
				liRet = liIndex
			End If
		Next
		Return liRet
	End Function

	''' <summary>
	''' Mouse events on the panel itself, not on a tab, are reported as inactive-area events.
	''' </summary>
	Private Sub pnlContainer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlContainer.MouseDown
		RaiseEvent MouseDownInactiveArea(sender, e)
	End Sub

	Private Sub pnlContainer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlContainer.MouseMove
		RaiseEvent MouseMoveInactiveArea(sender, e)
	End Sub

	Private Sub pnlContainer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlContainer.MouseUp
		RaiseEvent MouseUpInactiveArea(sender, e)
	End Sub

	Private WithEvents moToolTip As System.Windows.Forms.ToolTip

	Private mblnAutoScale As Boolean = False

	''' <summary>
	''' Theme colours are applied each time the tooltip is about to show.
	''' </summary>
	Private Sub moToolTip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles moToolTip.Popup
		ThemeController.ApplyThemeToTip(moToolTip)
	End Sub


	''' <summary>
	''' Enumerates the groups in display order, which is also the scroll index order.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DropDownItemList) Implements System.Collections.Generic.IEnumerable(Of DropDownItemList).GetEnumerator
		Return mhalDropDownItems.GetEnumerator()
	End Function

	Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return Me.GetEnumerator
	End Function

	''' <summary>
	''' Replays an UpdateTabDisplay that was requested before the handle existed, then clears the
	''' request.
	''' </summary>
	Private Sub DropDownTabStrip2_HandleCreated(sender As Object, e As System.EventArgs) Handles Me.HandleCreated
		If Not mblnPreHandleUpdateRequested Then Return
		UpdateTabDisplay()
		mblnPreHandleUpdateRequested = False
	End Sub

End Class
