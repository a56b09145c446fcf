Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Util

'''<summary>
'''     UserControl designed to perform as a drop down button.
''' </summary>
Public Class DropDownTab
	Implements IDropDownParent

	''' <summary>
	''' Must match the designer width of bbDropDown. It is also reserved in image-based sizing.
	''' </summary>
	Public Const DROPWIDTH As Integer = 12

	Private Const DEF_Width        = 999999
	Private Const DEF_MaxHeight    = 50
	Private Const DEF_MaxWidth     = 200
	Private Const DEF_MinWidth     = 20
	Private Const DEF_MinHeight    = 20
	Private Const DEF_DisplayCount = 8

	Private moTabList As DropDownItemList

	Private miIndex As Integer

	Private WithEvents moDropDownItem As DropDownItem
	Private moSizeMin                 As Size
	Private msngMinFontSize           As Single = 6
	Private msngMaxFontSize           As Single = 20
	Private miDisplayCount            As Integer = DEF_DisplayCount
	Private mblnIsLoaded              As Boolean = False

	Public Event CheckedChanged(ByVal poDropDownItem As DropDownItem)
	Public Event DropDownItemChanged(ByVal poDropDownItem As DropDownItem)
	Public Event SizeChanged(ByVal poDropDownItem As DropDownItem, poSize As System.Drawing.Size)
	Public Event MouseDown(sender As Object, e As MouseEventArgs)
	Public Event MouseUp(sender As Object, e As MouseEventArgs)
	Private mblnIgnoreResize As Boolean
	''' <summary>
	''' Three-state button that can be checked, unchecked, and indeterminate. 
	''' It can display an image, text, or both.
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()


		' Add any initialization after the InitializeComponent() call

		Me.SuspendLayout()
		moSizeMin = New System.Drawing.Size(20, 20)
		Me.Size = moSizeMin
		Me.Margin = New System.Windows.Forms.Padding(0)
		Me.Padding = New System.Windows.Forms.Padding(0)

		Me.bbDropDown.Width = DROPWIDTH
		moTabList = New DropDownItemList
		' This placeholder is not added to moTabList. Count stays 0 until real items are added,
		' and moDropDownItem is never Nothing after construction.
		Dim loTabItem As New DropDownItem("Default", "Default", "", Nothing, Nothing, Nothing, -1, Nothing, Nothing, PngResource.None, ContentAlignment.MiddleCenter, ImageLayout.Zoom)
		loTabItem.DropDownParent = Me
		SetDropDownItem(loTabItem)

		' Assigning through MyBase skips the size clamp. Setting Font explicitly stops the control
		' from following its parent's ambient font.
		MyBase.Font = New System.Drawing.Font(MyBase.Font.FontFamily, MyBase.Font.Size)

		Me.ResumeLayout(False)
	End Sub

	Private WithEvents moToolTip As ToolTip

	''' <summary>
	''' Current selected TabItem.
	''' </summary>
	Public ReadOnly Property DropDownItem() As DropDownItem
		Get
			Return moDropDownItem
		End Get
	End Property

	''' <summary>
	''' Gets or sets a value indicating the maximum number of selectable items to 
	''' be shown when the drop down button is clicked.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public Property DisplayCount() As Integer
		Get
			Return Me.miDisplayCount
		End Get
		Set(value As Integer)
			' Clamped to the range 2 to 20. For example, 50 becomes 20 and 0 becomes 2.
			Me.miDisplayCount = Math.Max(Math.Min(value, 20), 2)
		End Set
	End Property


	<ComponentModel.DefaultValue(False)> _
	Public Property ScaleMode As ImageScaleMode
		Get
			Return brbRadio.ScaleMode
		End Get
		Set(value As ImageScaleMode)
			brbRadio.ScaleMode = value
		End Set
	End Property
	

	Public Shadows Property FlatAppearance As FlatButtonAppearance
		Get
			Return brbRadio.FlatAppearance
		End Get
		Set(value As FlatButtonAppearance)
			If InvokeRequired Then
				Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			End If

			If value IsNot Nothing Then
				With brbRadio.FlatAppearance
					.BorderColor = value.BorderColor
					.CheckedBackColor = value.CheckedBackColor
					.MouseDownBackColor = value.MouseDownBackColor
					.MouseOverBackColor = value.MouseOverBackColor
				End With
				With Me.bbDropDown.FlatAppearance
					.BorderColor = value.BorderColor
					.CheckedBackColor = value.CheckedBackColor
					.MouseDownBackColor = value.MouseDownBackColor
					.MouseOverBackColor = value.MouseOverBackColor
				End With
				' Colors are copied into every item as well. Otherwise RefreshControls would
				' overwrite them with the current item's old colors on the next selection.
				If Me.moTabList IsNot Nothing Then
					For Each loItem As DropDownItem In Me.moTabList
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


	Private Sub brbRadio_CheckedChanged(sender As Object, e As System.EventArgs) Handles brbRadio.CheckedChanged
		' While a sibling tab unchecks this one, this handler is suspended so it does not run the
		' sibling loop again or raise CheckedChanged twice. The sibling raises the event itself
		' afterwards.
		If mblnCheckedChangedSuspended = True Then return
		Try

			If Me.brbRadio.Checked AndAlso Me.Parent IsNot Nothing AndAlso Me.Parent.Controls IsNot Nothing Then

				' Keeps at most one DropDownTab checked among the parent's children. Each radio
				' sits inside its own DropDownTab, so this loop is what unchecks the other tabs.
				For Each loCtrl As Control In Me.Parent.Controls
					Dim lo As DropDownTab = TryCast(loCtrl, DropDownTab)
					If lo IsNot Nothing AndAlso lo IsNot Me Then
						lo.SuspendCheckedChanged()
						If lo.Checked = True Then
							lo.Checked = False
						End If
						lo.ResumeCheckedChanged()
						' Raised for every other sibling tab, including ones that were already
						' unchecked.
						lo.RaiseCheckedChanged(lo.DropDownItem)
					End If
				Next

			End If

			RaiseEvent CheckedChanged(moDropDownItem)
		Catch loEx As Exception
			TraceException(TraceLevel.Error, loEx, "", "")
		End Try
	End Sub

	Private mblnCheckedChangedSuspended As Boolean = False

	''' <summary>
	''' Public so that a sibling tab can raise this event after resuming.
	''' </summary>
	Public Sub RaiseCheckedChanged(dropdownitem As DropDownItem)
		RaiseEvent CheckedChanged(dropdownitem)
	End Sub
	Public Sub SuspendCheckedChanged()
		mblnCheckedChangedSuspended = True
	End Sub
	Public Sub ResumeCheckedChanged()
		mblnCheckedChangedSuspended = False
	End Sub


	''' <summary>
	''' Gets or sets the text associated with this drop down tab.
	''' </summary>
	''' <returns>The text associated with this tab.</returns>
	Public Overrides Property Text As String
		Get
			If moDropDownItem IsNot Nothing Then
				Return moDropDownItem.TextUnChecked
			Else
				Return ""
			End If

		End Get
		Set(ByVal value As String)
			If InvokeRequired Then
				Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			End If
			If moDropDownItem IsNot Nothing Then
				moDropDownItem.TextUnChecked = value
			End If
			Me.brbRadio.Text = value
			' Before Load, sizing is deferred. The Load handler sizes the control once.
			If Me.mblnIsLoaded Then
				ForceAutoSize()
			End If
		End Set
	End Property

	Private Sub bbDropDown_Click(sender As Object, e As EventArgs) Handles bbDropDown.Click
		' Me.Location is in the parent's coordinates, so it is converted through Parent. This
		' requires the tab to have a parent.
		Dim loPopup As New frmDropDownTab(Me.Parent.PointToScreen(Me.Location), Me.Size, moTabList, Me.DropDownItem, ContentAlignment.MiddleLeft, False, "(All)", False, Me.miDisplayCount)
		loPopup.Font = Me.Font
		' Matches the width of the radio part only, without the arrow.
		loPopup.Width = Me.brbRadio.Width
		PopupHelper.ShowPopup(Me.FindForm(), loPopup, loPopup.Location)

	End Sub

	''' <summary>
	''' Refreshes the display of the control.
	''' </summary>
	Private Sub RefreshControls()
		If moDropDownItem IsNot Nothing Then
			With Me.brbRadio.FlatAppearance
				.BorderColor = moDropDownItem.BorderColor
				.CheckedBackColor = moDropDownItem.CheckedBackColor
				.MouseDownBackColor = moDropDownItem.MouseDownBackColor
				.MouseOverBackColor = moDropDownItem.MouseOverBackColor
			End With

			With Me.bbDropDown.FlatAppearance
				.BorderColor = moDropDownItem.BorderColor
				.CheckedBackColor = moDropDownItem.CheckedBackColor
				.MouseDownBackColor = moDropDownItem.MouseDownBackColor
				.MouseOverBackColor = moDropDownItem.MouseOverBackColor
			End With

			With Me.brbRadio
				.Text = moDropDownItem.TextUnChecked
				.TextChecked = moDropDownItem.TextChecked
				.ImageResource = moDropDownItem.ImageResource
				.ImageCheckedResource = moDropDownItem.ImageCheckedResource
				.DynamicImageMode = moDropDownItem.DynamicImageMode
				.Invalidate()
			End With
			ForceAutoSize()
		End If
	End Sub

	''' <summary>
	''' Gets a DropDownItem from the drop down item list at the given index.
	''' </summary>
	''' <param name="Index">Index of the drop down item to return.</param>
	Default Public ReadOnly Property Item(Index As Integer) As DropDownItem
		Get
			Return moTabList.Item(Index)
		End Get
	End Property

	''' <summary>
	''' Gets a DropDownItem from the drop down item list with the given name.
	''' </summary>
	''' <param name="Name">Name of the drop down item within the drop down item list to return.</param>
	Default Public ReadOnly Property Item(Name As String) As DropDownItem
		Get
			Return moTabList.Item(Name)
		End Get
	End Property
	''' <summary>
	''' Sets the tool tip for this control.
	''' </summary>
	''' <param name="poToolTip">ToolTip to be set.</param>
	Public Sub SetToolTip(poToolTip As ToolTip)
		If InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If
		moToolTip = poToolTip
		If poToolTip IsNot Nothing Then
			' moDropDownItem is set in the constructor and by Clear, so it has a tooltip source
			' here.
			moToolTip.SetToolTip(brbRadio, moDropDownItem.ToolTip)
		End If
	End Sub

	''' <summary>
	''' Empties the dropdown list. Removes all the DropDownItems from the list
	''' </summary>
	Public Sub Clear()
		If InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If
		Dim loItem As DropDownItem
		For liInd As Integer = 0 To moTabList.Count - 1
			loItem = moTabList(liInd)
			RemoveHandlers(loItem)
			' Old items no longer refer back to this tab.
			loItem.DropDownParent = Nothing
		Next
		' A new list is created rather than emptying the old one, so a list handed in through
		' Add(DropDownItemList) is left intact for its owner.
		moTabList = New DropDownItemList
		Dim loTabItem As New DropDownItem("Default", "Default", "", Nothing, Nothing, Nothing, -1, Nothing, Nothing, PngResource.None, ContentAlignment.MiddleCenter, ImageLayout.Zoom)
		loTabItem.DropDownParent = Me
		SetDropDownItem(loTabItem)
	End Sub
	''' <summary>
	''' Adds the necessary handlers for this DropDownItem.
	''' </summary>
	''' <param name="poItem">DropDownItem to which handlers will be added.</param>

	Private Sub AddHandlers(poItem As DropDownItem)
		If poItem IsNot Nothing Then
			AddHandler poItem.ItemSelected, AddressOf OnItemSelected
			AddHandler poItem.ItemEnabled, AddressOf OnItemEnabled
		End If
	End Sub
	''' <summary>
	''' Removes the handlers from this DropDownItem.
	''' </summary>
	''' <param name="poItem">DropDownItem from which to remove the handlers.</param>
	Private Sub RemoveHandlers(poItem As DropDownItem)
		If poItem IsNot Nothing Then
			RemoveHandler poItem.ItemSelected, AddressOf OnItemSelected
			RemoveHandler poItem.ItemEnabled, AddressOf OnItemEnabled
		End If
	End Sub
	''' <summary>
	''' Handles the ItemSeleceted event of the DropDownItem.
	''' </summary>
	''' <param name="poDropDownItem">Item selected</param>
	Private Sub OnItemSelected(poDropDownItem As DropDownItem, Optional pblnChecked As Boolean = True)
		' Runs when a different item is chosen, or when the same item is chosen with a different
		' check state.
		If poDropDownItem IsNot moDropDownItem OrElse Not Me.Checked = pblnChecked Then
			' If not called just to force check the button.
			If Me.moToolTip IsNot Nothing Then
				Me.moToolTip.SetToolTip(brbRadio, poDropDownItem.ToolTip)
			End If
			Me.SetDropDownItem(poDropDownItem)
			' Recorded on the list so that Add(DropDownItemList) reselects this item the next time
			' the list is attached.
			Me.moTabList.LastSelectedItem = moDropDownItem
			If Me.brbRadio.Checked And pblnChecked Then
				RaiseEvent CheckedChanged(moDropDownItem)
			End If
		End If
		If Not Me.brbRadio.Checked = pblnChecked Then
			Me.brbRadio.Checked = pblnChecked
		End If

		RefreshControls()
		Me.Refresh()
	End Sub

	Private Sub OnItemEnabled(poDropDownItem As DropDownItem, pblnEnabled As Boolean)
		' Only the current item's enabled state enables or disables the whole tab.
		If moDropDownItem Is poDropDownItem Then
			Me.Enabled = pblnEnabled
		End If
	End Sub

	Private mblnUpdating As Boolean

	Private Sub BeginUpdate()
		mblnUpdating = True
	End Sub
	Private Sub EndUpdate()
		mblnUpdating = False
		' Ends a batch with a single refresh instead of one refresh per item.
		RefreshControls()
	End Sub

	<ComponentModel.DefaultValue(False)> _
	Public Property OverrideGlobalFlatStyle As Boolean
		Get
			Return mblnOverrideGlobalFlatStyle
		End Get
		Set(value As Boolean)
			mblnOverrideGlobalFlatStyle = value
			Me.brbRadio.OverrideGlobalFlatStyle = value
			Me.bbDropDown.OverrideGlobalFlatStyle = value
		End Set
	End Property
	Private mblnOverrideGlobalFlatStyle As Boolean = False
	Public ReadOnly Property Radio As BetterRadioButton2
		Get
			Return Me.brbRadio
		End Get
	End Property

	Public Sub Add(poDropDownItems As DropDownItemList)
		If InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If
		Dim lblnFirst = True
		moDropDownItems = poDropDownItems
		BeginUpdate()
		' Clear detaches handlers from the previous items and installs the placeholder before the
		' new list replaces it.
		Clear()
		moTabList = poDropDownItems
		For Each loItem As DropDownItem In moTabList
			loItem.DropDownParent = Me
			AddHandlers(loItem)
			' The first item is always selected first. A later item that matches LastSelectedItem
			' then replaces it. If LastSelectedItem is Nothing or not in the list, the first item
			' stays.
			If loItem Is moTabList.LastSelectedItem OrElse lblnFirst Then
				SetDropDownItem(loItem)
			End If
			lblnFirst = False
		Next
		' The arrow is shown only when there is more than one item to choose from.
		If moTabList.Count > 1 Then
			bbDropDown.Visible = True
		Else
			bbDropDown.Visible = False
		End If
		EndUpdate()
	End Sub
	Private moDropDownItems As DropDownItemList

	Private Sub SetDropDownItem(poDropDownItem As DropDownItem)
		' DropDownItemChanged is raised only when the item reference actually changes.
		If moDropDownItem IsNot poDropDownItem Then
			moDropDownItem = poDropDownItem
			RaiseEvent DropDownItemChanged(moDropDownItem)
		End If
	End Sub

	''' <summary>
	''' Adds a DropDownItem to the list. If the item list is already populated, the length
	''' of the text in the control might be modified.
	''' </summary>
	''' <param name="poDropDownItem">DropDownItem to be added.</param>
	Public Sub Add(poDropDownItem As DropDownItem)
		If InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If

		If poDropDownItem IsNot Nothing Then
			' An item whose Name is already in the list is ignored without error.
			If moTabList.Contains(poDropDownItem.Name) = False Then
				poDropDownItem.DropDownParent = Me
				moTabList.Add(poDropDownItem)
				AddHandlers(poDropDownItem)
				If moTabList.Count > 1 Then
					bbDropDown.Visible = True
				Else
					bbDropDown.Visible = False
				End If
				If moTabList.Count = 1 Then
					' The field is assigned directly, so DropDownItemChanged is not raised for
					' this first item.
					moDropDownItem = poDropDownItem
				End If
				If mblnUpdating = False Then
					RefreshControls()
				End If
			End If
		End If

	End Sub
	''' <summary>
	''' Returns a value indicating if a menu Name exists in the menu list.
	''' </summary>
	''' <param name="Name">Name of the menu to look for.</param>
	''' <returns>True if the menu exists, False if not.</returns>
	Public Function Exists(Name As String) As Boolean
		Return moTabList.Contains(Name)
	End Function

	''' <summary>
	''' Returns the number of items in the dropdown item list.
	''' </summary>
	''' <returns>Number of items in the menu list.</returns>
	Public Function Count() As Long
		Return moTabList.Count
	End Function

	''' <summary>
	''' Returns the bigger tab Rectangle
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetMaxTabSize() As Size
		Dim loSize As Size
		Try

			' With no items only the placeholder exists, so nothing is measured and the current
			' size is used.
			If Me.Count <> 0 Then
				Dim grfx As Graphics
				grfx = Me.CreateGraphics
				loSize = Me.moTabList.GetMaxTabSize(grfx, Me.Font)
				grfx.Dispose()
			End If

			If loSize.IsEmpty Then
				loSize = Me.Size
			End If
		Catch loEx As Exception
			TraceException(TraceLevel.Error, loEx, "", "")
		End Try
		Return loSize
	End Function


	Private Sub ForceAutoSize()
		If moDropDownItem Is Nothing Then
			Return
		End If
		' An item with no text at all keeps its current size.
		If moDropDownItem.TextChecked <> "" OrElse
			moDropDownItem.TextUnChecked <> "" OrElse
			moDropDownItem.TextSizing <> "" Then
			moSizeMin = GetPreferedSize()
			' Raised before Me.Size is assigned, so handlers see the new size in the argument
			' while the control still has its old size.
			RaiseEvent SizeChanged(moDropDownItem, moSizeMin)
			Me.Size = moSizeMin
		End If
	End Sub

	Public Function GetPreferedSize() As Size
		If Me.InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If

		Try
			Dim loSize As Size = Me.Size
			If Me.moTabList IsNot Nothing Then
				Dim lblnHasimage As Boolean = False
				Dim liWidth As Integer = 20
				Dim liHeight As Integer = 20


				For Each loItem As DropDownItem In Me.moTabList
					Dim loImg = loItem.GetThemeImage
					If loImg IsNot Nothing Then
						lblnHasimage = True
						liHeight = Math.Max(liHeight, loImg.Height)
						' Adds room for the arrow only when it is visible, matching the Count > 1
						' rule used in Add.
						If Me.moTabList.Count > 1 Then
							liWidth = Math.Max(liWidth, loItem.Width + DROPWIDTH)
						Else
							liWidth = Math.Max(liWidth, loItem.Width)
						End If

					End If
				Next
				If lblnHasimage Then
					loSize = New Size(liWidth, liHeight)
				Else


					loSize = GetMaxTabSize()

					Dim liTextWidth As Integer = 0
					If Me.DropDownItem IsNot Nothing Then
						liTextWidth = Me.DropDownItem.Width

					End If
					' For example, a widest tab of 64x15 and a current item width of 50 give
					' 64x20. Width and height are never below 20.
					loSize = New Size(Math.Max(Math.Max(Me.DEF_MinWidth, liTextWidth), loSize.Width), Math.Max(Me.DEF_MinHeight, loSize.Height))
				End If
			End If
			Return loSize
		Catch loEx As Exception
			' The function then falls through and returns an empty Size (0, 0).
			TraceException(TraceLevel.Error, loEx, "", "")
		End Try
	End Function

	'''<summary>
	''' Gets or sets a value indicating the font of the text displayed by 
	''' the control.
	'''</summary>
	'''<value></value>
	''' <remarks>
	''' If the font is bigger than FontMaxSize, then the maximum font size will be applied.
	''' If the font is smaller than FontMinSize, then the minimum font size will be applied.
	''' </remarks>
	Public Overrides Property Font As Font
		Get
			Return MyBase.Font
		End Get
		Set(ByVal Value As Font)
			If Me.InvokeRequired Then
				Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			End If
			If Value IsNot Nothing Then
				Dim loFont As Font
				Dim lsngSize As Single = Value.Size
				' For example, with limits 6 and 20, a 24pt value becomes 20pt and a 4pt value
				' becomes 6pt. The clamped font keeps the family of the value given, not its style.
				If lsngSize > Me.msngMaxFontSize Then
					loFont = New Font(Value.FontFamily, Me.msngMaxFontSize)
				Else
					If lsngSize < Me.msngMinFontSize Then
						loFont = New Font(Value.FontFamily, Me.msngMinFontSize)
					Else
						loFont = Value
					End If
				End If
				MyBase.Font = loFont
				If mblnIsLoaded Then
					ForceAutoSize()
				End If

			End If
		End Set
	End Property

	Public Property FontMaxSize As Single
		Get
			Return Me.msngMaxFontSize
		End Get
		Set(Value As Single)

			If Me.InvokeRequired Then
				Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			End If
			' The maximum never drops below the current font size. For example, with a 9pt font, a
			' value of 8 stores 9.
			If Value < Me.Font.Size Then
				Me.msngMaxFontSize = Me.Font.Size
			Else
				Me.msngMaxFontSize = Value
			End If
			If mblnIsLoaded Then
				ForceAutoSize()
			End If
		End Set
	End Property


	Public Property FontMinSize As Single
		Get
			Return Me.msngMinFontSize
		End Get

		Set(Value As Single)
			If Me.InvokeRequired Then
				Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			End If
			' The minimum never rises above the current font size. For example, with a 9pt font, a
			' value of 12 stores 9.
			If Value > Me.Font.Size Then
				msngMinFontSize = Me.Font.Size
			Else
				msngMinFontSize = Value
			End If
			If mblnIsLoaded Then
				ForceAutoSize()
			End If
		End Set
	End Property

	Private Sub DropDownRadioButton_Load(sender As Object, e As EventArgs) Handles Me.Load
		ForceAutoSize()
		' Set after the first sizing, so property setters called during load do not size the
		' control again.
		mblnIsLoaded = True
	End Sub


	Private Sub brbRadio_MouseDown(sender As Object, e As MouseEventArgs) Handles brbRadio.MouseDown
		RaiseEvent MouseDown(Me, e)
	End Sub

	Private Sub brbRadio_MouseUp(sender As Object, e As MouseEventArgs) Handles brbRadio.MouseUp
		RaiseEvent MouseUp(Me, e)
	End Sub

	''' <summary>
	''' Checks or unchecks the tab
	''' </summary>
	''' <value>True or False</value>
	''' <returns>True or False</returns>
	''' <remarks></remarks>
	Public Property Checked As Boolean Implements IDropDownParent.Checked
		Get
			Return Me.brbRadio.Checked
		End Get
		Set(value As Boolean)
			If InvokeRequired Then
				Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
			End If
			Me.brbRadio.Checked = value
		End Set
	End Property



	''' <summary>
	''' Gets or sets the name associated with this drop down button.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public Overloads Property Name As String Implements IDropDownParent.Name
		Get
			Return MyBase.Name
		End Get
		Set(value As String)
			MyBase.Name = value
		End Set
	End Property
	Private Sub moToolTip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles moToolTip.Popup
		ThemeController.ApplyThemeToTip(moToolTip)
	End Sub
End Class
