''' <summary>
''' Serves as a base form that derived screens extend by overriding its empty Overridable members,
''' and it supplies title handling, saved window layout, hotkey routing, owner-following and core
''' event hooks. Core events attached in OnLoad can arrive on any thread. They are dropped once
''' GlobalCore.IsClosing is set and otherwise passed through GUIInvoke to the OnCore* hooks. Layout
''' is read from an XML node in LoadSettings and written back in SaveSettings, using the size and
''' location last seen while the window was Normal. The title is built in UpdateText from a base
''' text and a custom text and is applied only once a handle exists, so HandleCreated, OnLayout and
''' theme or settings changes all call it again.
''' </summary>
Public Class frmCore

	Inherits DALLEDEX.APIPlus.frmTheme
	Private mstrUniqueID As String
	Private mbOnLoadCalled As Boolean = False
	Private moDefaultClientSize As Size = New Size(-999999, -999999)
	Private menIcon As IcoResource

	Private moStartupParams As WindowStartupParams = WindowStartupParams.Empty

	''' <summary>
	''' -999999 marks a layout value that was never set. LoadSettings tests X and Y (or width and
	''' height) separately, so a value is only used when neither part equals it.
	''' </summary>
	Private Const UNDEFINED_LAYOUT As Integer = -999999
	''' <summary>
	''' These are fallbacks that derived forms set through DefaultSize and DefaultLocation. While
	''' they stay undefined, LoadSettings keeps the current size and centers the window.
	''' </summary>
	Private moDefSize As New Size(UNDEFINED_LAYOUT, UNDEFINED_LAYOUT)
	Private moDefLocation As New Point(UNDEFINED_LAYOUT, UNDEFINED_LAYOUT)
	''' <summary>
	''' mstrText is the base title given through Text, mstrTextCustom is the filtered user title,
	''' and mstrTextFull is what UpdateText last wrote to the window.
	''' </summary>
	Private mstrText As String = ""
	Private mstrTextCustom As String = ""
	Private mstrTextFull As String = ""
	Private meClientWindow As T4ClientWindow = T4ClientWindow.Undefined
	Private mblnCombineText As Boolean = False

	Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As IntPtr, ByVal wMsg _
		  As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Long

	Protected Sub New()
		Me.New(Nothing, T4ClientWindow.Undefined, IcoResource.Blank)
	End Sub

	''' <summary>
	''' Fields are stored before InitializeComponent runs. The settings and window-info handlers and
	''' the hotkey callbacks are wired only when GlobalCore exists.
	''' </summary>
	Public Sub New(poParams As WindowStartupParams, peClientWindow As T4ClientWindow, penIcon As IcoResource)
		MyBase.New()
		SetStyle(ControlStyles.ResizeRedraw, True)
		moStartupParams = poParams
		menIcon = penIcon
		meClientWindow = peClientWindow

		Me.InitializeComponent()

		If GlobalCore IsNot Nothing Then
			AddHandler GlobalCore.Settings.SettingsChanged, AddressOf OnCoreSettingsChanged
			AddHandler GlobalCore.WindowInfoChanged, AddressOf OnWindowInfoChanged
			InitializeHotKeys()
		End If
	End Sub


	''' <summary>
	''' Runs UpdateText on every layout pass, so a title set before the handle existed gets applied.
	''' </summary>
	Protected Overrides Sub OnLayout(levent As System.Windows.Forms.LayoutEventArgs)
		' The anchoring and profiles are not working well (for that matter, weird stuff is happening with the
		' moving and resizing of the windows at theme change).  So, I think we will rely on our own layout
		'
		' Also, why shouldn't we? We already have our own profiles.  
		MyBase.OnLayout(levent)
		Me.AutoScaleMode = False
		UpdateText()
	End Sub

	''' <summary>
	''' Stores the new parameters, then calls OnParamsChanged, which is empty here, so derived forms
	''' react by overriding it.
	''' </summary>
	Public Sub SetParams(params As WindowStartupParams)
		moStartupParams = params
		OnParamsChanged(params)
	End Sub

	Public Overridable Sub OnParamsChanged(params As WindowStartupParams)
	End Sub

	''' <summary>
	''' Core handlers are attached here and detached in OnClosed. SuspendLayout and
	''' ResumeLayout(False) keep the icon change from forcing a layout pass.
	''' </summary>
	Protected Overrides Sub OnLoad(e As System.EventArgs)
		MyBase.OnLoad(e)

		SuspendLayout()

		If Not DesignMode Then
			If GlobalCore IsNot Nothing Then
				Me.AutoScaleMode = AutoScaleMode.None

				AddHandler GlobalCore.AccountChanged, AddressOf Core_AccountChanged
				AddHandler GlobalCore.AccountDetails, AddressOf Core_AccountDetails
				AddHandler GlobalCore.ForceQuit, AddressOf Core_ForceQuit
				AddHandler GlobalCore.SuggestActivationOrder, AddressOf Core_SuggestActivationOrder

				' Icon priority is the constructor's resource, then the host's configured icon,
				' then the application icon. OnThemeChanged repeats the same choice, so change
				' both together.
				If menIcon <> IcoResource.Blank Then
					Icon = APIPlus.Resources.GetIcon(menIcon)
				Else
					If GlobalCore.Host.Settings.Icon IsNot Nothing Then
						Icon = GlobalCore.Host.Settings.Icon
					Else
						Icon = APIPlus.Resources.GetAppIcon()
					End If
				End If
			End If

		End If

		ResumeLayout(False)
	End Sub

	Protected Overrides Sub OnClosed(e As System.EventArgs)
		MyBase.OnClosed(e)
		If GlobalCore IsNot Nothing Then
			RemoveHandler GlobalCore.AccountChanged, AddressOf Core_AccountChanged
			RemoveHandler GlobalCore.AccountDetails, AddressOf Core_AccountDetails
			RemoveHandler GlobalCore.ForceQuit, AddressOf Core_ForceQuit
			RemoveHandler GlobalCore.SuggestActivationOrder, AddressOf Core_SuggestActivationOrder
		End If
	End Sub

	Public ReadOnly Property StartupParams() As WindowStartupParams
		Get
			Return moStartupParams
		End Get
	End Property


	''' <summary>
	''' Returns False without GlobalCore, and True when there is no main form or this form is the
	''' main form. Otherwise it is True if either the main form or this form needs Invoke from the
	''' calling thread. Owner and the right-click hooks choose their path from it.
	''' </summary>
	Public ReadOnly Property DedicatedThread() As Boolean
		Get
			Dim value As Boolean = False
			If GlobalCore IsNot Nothing Then
				If GlobalCore.Forms.MainForm Is Nothing Then
					' no mainform set
					value = True
				ElseIf GlobalCore.Forms.MainForm Is Me Then
					' this is the mainform
					value = True
				Else
					value = GlobalCore.Forms.MainForm.InvokeRequired OrElse InvokeRequired
				End If
			End If
			Return value
		End Get
	End Property

	Public ReadOnly Property ClientWindow As T4ClientWindow
		Get
			Return meClientWindow
		End Get
	End Property

	Protected Overridable Sub OnCoreAccountChanged()
	End Sub

	Protected Overridable Sub OnCoreAccountDetails(poAccount As APIPlus.Account)
	End Sub

	Protected Overridable Sub OnCoreSuggestActivationOrder(poMarket As APIPlus.Market)
	End Sub

	''' <summary>
	''' The default response to a forced quit disables the whole form, so overrides that want this
	''' must call the base.
	''' </summary>
	Protected Overridable Sub OnCoreForceQuit(psText As String)
		MyBase.Enabled = False
	End Sub

	Protected Overridable Sub OnCoreSettingsChanged(SettingType As T4Screen2.Settings.DefaultSettings.SettingType)
		UpdateText()
	End Sub

	Protected Overridable Sub OnWindowInfoChanged(sender As Object, e As APIPlus.WindowInfoShare.WindowInfoShareEventArgs)
	End Sub

	''' <summary>
	''' Returns early while disposing. A failure while updating the title or icon is traced and
	''' swallowed, so a theme change cannot throw from here.
	''' </summary>
	Public Overrides Sub OnThemeChanged(sender As Object, e As EventArgs)
		MyBase.OnThemeChanged(sender, e)

		If Me.Disposing Then Return

		Try
			UpdateText()

			If menIcon <> IcoResource.Blank Then
				Icon = APIPlus.Resources.GetIcon(menIcon)
			Else
				If GlobalCore.Host.Settings.Icon IsNot Nothing Then
					Icon = GlobalCore.Host.Settings.Icon
				Else
					Icon = APIPlus.Resources.GetAppIcon()
				End If
			End If

		Catch ex As Exception
			modTrace.TraceException(TraceLevel.Error, ex)
		End Try
	End Sub

	''' <summary>
	''' Each of these four handlers ignores events while the application is closing. Otherwise it
	''' hands the matching OnCore* override and its arguments to GUIInvoke for this form.
	''' </summary>
	Private Sub Core_AccountChanged()
		If GlobalCore.IsClosing Then Exit Sub
		GUIInvoke(Me, New Core.AccountChangedEventHandler(AddressOf OnCoreAccountChanged), Nothing, True)
	End Sub

	Private Sub Core_AccountDetails(poAccount As APIPlus.Account)
		If GlobalCore.IsClosing Then Exit Sub
		GUIInvoke(Me, New Core.AccountDetailsEventHandler(AddressOf OnCoreAccountDetails), New Object() {poAccount}, False)
	End Sub

	Private Sub Core_ForceQuit(psText As String)
		If GlobalCore.IsClosing Then Exit Sub
		GUIInvoke(Me, New Core.ForceQuitEventHandler(AddressOf OnCoreForceQuit), New Object() {psText}, False)
	End Sub

	Private Sub Core_SuggestActivationOrder(poMarket As APIPlus.Market)
		If GlobalCore.IsClosing Then Exit Sub
		GUIInvoke(Me, New Core.SuggestActivationOrderEventHandler(AddressOf OnCoreSuggestActivationOrder), New Object() {poMarket}, False)
	End Sub

	''' <summary>
	''' Reads the UID, T, X, Y, W, H and S attributes after the base settings. A missing UID gets a
	''' new GUID, which SaveSettings then writes back. Any exception is traced, and the remaining
	''' steps are skipped.
	''' </summary>
	Public Overrides Sub LoadSettings(Optional poNode As Xml.XmlNode = Nothing)

		MyBase.LoadSettings(poNode)

		Try
			mstrUniqueID = GetAttribute(poNode, "UID", Guid.NewGuid().ToString)
			Me.CustomText = Trim(GetAttribute(poNode, "T", ""))

			Me.StartPosition = FormStartPosition.Manual
			' Both start undefined, so with no node the size falls back to DefaultSize and the
			' window is centered.
			Dim loNewLoc As New Point(UNDEFINED_LAYOUT, UNDEFINED_LAYOUT)
			Dim loNewSize As New Size(UNDEFINED_LAYOUT, UNDEFINED_LAYOUT)

			If poNode IsNot Nothing Then

				loNewLoc = New Point(GetAttribute(poNode, "X", CStr(UNDEFINED_LAYOUT)),
									 GetAttribute(poNode, "Y", CStr(UNDEFINED_LAYOUT)))
				' One missing coordinate discards both. For example, X="100" with no Y gives (100,
				' -999999), which is replaced by DefaultLocation; if that is also undefined, the
				' form is centered below.
				If loNewLoc.X = UNDEFINED_LAYOUT Or loNewLoc.Y = UNDEFINED_LAYOUT Then
					Trace.WriteLine(String.Format("frmCore::LoadSettings [{0} {1}] Changing Location from undefined {2} to default: {3}", New Object() {mstrUniqueID, Me.Text, loNewLoc.ToString(), moDefLocation.ToString()}), "T4Screen")
					loNewLoc = moDefLocation
				End If

				loNewSize = New Size(GetAttribute(poNode, "W", CStr(UNDEFINED_LAYOUT)),
									 GetAttribute(poNode, "H", CStr(UNDEFINED_LAYOUT)))

			End If

			' The saved width and height are used only as a pair. Otherwise DefaultSize is used if
			' both of its parts are defined, and if neither is usable the current size stays.
			If SaveSize Then

				Dim bRestoreSize As Boolean = False
				If Not (loNewSize.Height = UNDEFINED_LAYOUT) And Not (loNewSize.Width = UNDEFINED_LAYOUT) Then
					bRestoreSize = True
				End If

				If bRestoreSize Then
					Me.Size = loNewSize
				ElseIf Not (DefaultSize.Height = UNDEFINED_LAYOUT) And Not (DefaultSize.Width = UNDEFINED_LAYOUT) Then
					Trace.WriteLine(String.Format("frmCore::LoadSettings [{0} {1}] Changing Size from undefined {2} to default: {3}", New Object() {mstrUniqueID, ClientWindow.ToString(), loNewSize.ToString(), DefaultSize.ToString()}), "T4Screen")
					Me.Size = DefaultSize
				Else
				End If
			End If

			If (loNewLoc.X <> UNDEFINED_LAYOUT) And (loNewLoc.Y <> UNDEFINED_LAYOUT) Then
				Me.StartPosition = FormStartPosition.Manual
				Me.DesktopLocation = loNewLoc
			Else
				Trace.WriteLine(String.Format("frmCore::LoadSettings [{0} {1}] Displaying center screen", New Object() {mstrUniqueID, ClientWindow.ToString(), loNewSize.ToString(), DefaultSize.ToString()}), "T4Screen")
				Me.StartPosition = FormStartPosition.CenterScreen
			End If

			' S holds the FormWindowState as an integer. A missing attribute gives 0, which is
			' Normal, and the state is assigned only when it differs.
			Dim lnNewState As FormWindowState = CInt(GetAttribute(poNode, "S", "0"))
			If Not Me.WindowState = lnNewState Then Me.WindowState = lnNewState
		Catch ex As Exception
			Trace.WriteLine("frmCore::LoadSettings::" & Me.Name & " Error: " & ex.ToString(), "Error")

		End Try
	End Sub

	Public Property DefaultSize() As Size
		Get
			Return moDefSize
		End Get
		Set(ByVal Value As Size)
			moDefSize = Value
		End Set
	End Property

	Public Property DefaultLocation() As Point
		Get
			Return moDefLocation
		End Get
		Set(ByVal Value As Point)
			moDefLocation = Value
		End Set
	End Property

	''' <summary>
	''' H and W are written whenever SaveSize is true, while pblnMinimum skips the id, custom text,
	''' location and state. Size and location come from moSize and moLocation, which change only
	''' while the window is Normal, so a maximized form saves its last normal bounds.
	''' </summary>
	Public Overrides Sub SaveSettings(poNode As Xml.XmlNode, Optional pblnMinimum As Boolean = False)
		MyBase.SaveSettings(poNode, pblnMinimum)
		If Not poNode Is Nothing Then
			Try
				If SaveSize() Then
					SaveAttribute(poNode, "H", CStr(moSize.Height))
					SaveAttribute(poNode, "W", CStr(moSize.Width))
				End If
				If Not pblnMinimum Then
					SaveAttribute(poNode, "UID", mstrUniqueID)
					' Only the custom part of the title is stored, not the combined title shown in
					' the title bar.
					SaveAttribute(poNode, "T", Trim(mstrTextCustom))
					SaveAttribute(poNode, "X", CStr(moLocation.X))
					SaveAttribute(poNode, "Y", CStr(moLocation.Y))
					SaveAttribute(poNode, "S", CStr(Me.WindowState))
				End If
			Catch ex As Exception
				Trace.WriteLine("frmCore::SaveSettings::" & Me.Name & " Error: " & ex.ToString(), "Error")
			End Try
		End If

	End Sub

	Public ReadOnly Property UniqueID() As String
		Get
			Return mstrUniqueID
		End Get
	End Property

	Private moSize As Size
	''' <summary>
	''' Skipping non-Normal states keeps moSize at the restored size, which SaveSettings writes as W
	''' and H.
	''' </summary>
	Private Sub frmCore_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged

		If Me.WindowState = FormWindowState.Normal Then
			moSize = New Size(Me.Size.Width, Me.Size.Height)
		End If
	End Sub

	Private moLocation As Point
	''' <summary>
	''' Position follows the same rule: moLocation keeps the last Normal desktop location for the X
	''' and Y attributes.
	''' </summary>
	Private Sub frmCore_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged


		If Me.WindowState = FormWindowState.Normal Then
			moLocation = New Point(Me.DesktopLocation.X, Me.DesktopLocation.Y)
		End If
	End Sub

	''' <summary>
	''' The base version returns False and leaves order untouched, so only overrides can supply an
	''' order.
	''' </summary>
	Protected Overridable Function OnTryGetFocusedOrder(ByRef order As APIPlus.Order) As Boolean
		Return False
	End Function

#Region " HotKey "

	Private moHotKeyController As New HotKeyController(Me)


	''' <summary>
	''' Points the controller's callbacks at the Overridable members below. Each one is empty here
	''' and returns Nothing or False, so a derived form gets a hotkey behaviour only by overriding
	''' the matching member.
	''' </summary>
	Private Sub InitializeHotKeys()
		With moHotKeyController
			.OnControlAndKey = AddressOf OnControlAndKey
			.OnKey = AddressOf OnKey
			.OnSetOrderType = AddressOf OnSetOrderType
			.OnAltAndKey = AddressOf OnAltAndKey
			.GetOrderSubmitConfig = AddressOf GetOrderSubmitConfig
			.GetOrder = AddressOf GetOrder
			.GetContract = AddressOf GetContract
			.GetAccount = AddressOf GetAccount
		End With
	End Sub


	Protected Overridable Function GetOrderSubmitConfig() As HotKeyController.OrderSubmitConfig

	End Function

	Protected Overridable Function GetContract() As APIPlus.Contract

	End Function

	Protected Overridable Function GetOrder() As APIPlus.Order

	End Function

	Protected Overridable Function GetAccount() As APIPlus.Account

	End Function

	Protected Overridable Function OnKey(ByVal keys As System.Windows.Forms.Keys) As Boolean

	End Function

	Protected Overridable Function OnControlAndKey(ByVal keys As System.Windows.Forms.Keys) As Boolean

	End Function

	Protected Overridable Function OnAltAndKey(ByVal keys As System.Windows.Forms.Keys) As Boolean

	End Function

	Protected Overridable Function OnSetOrderType(ByVal pricetype As PriceType, ByVal istrailing As Boolean,
	 ByVal orderlink As OrderLink, ByVal isgtc As Boolean, ByVal ismaxshow As Boolean, ByVal isalert As Boolean) As Boolean

	End Function

	''' <summary>
	''' Handled mirrors whether the controller consumed the key with its modifiers. OnKeyUp applies
	''' the same rule to key releases.
	''' </summary>
	Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

		If moHotKeyController IsNot Nothing AndAlso moHotKeyController.ProcessKeyDown(e.KeyCode, e.Modifiers) Then
			e.Handled = True
		Else
			e.Handled = False
		End If
	End Sub

	Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
		If moHotKeyController IsNot Nothing AndAlso moHotKeyController.ProcessKeyUp(e.KeyCode, e.Modifiers) Then
			e.Handled = True
		Else
			e.Handled = False
		End If
	End Sub

	''' <summary>
	''' Command keys go to the controller first, and only keys it does not consume reach
	''' MyBase.ProcessCmdKey.
	''' </summary>
	Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
		If moHotKeyController IsNot Nothing AndAlso moHotKeyController.ProcessCmdKey(keyData) Then
			Return True
		Else
			Return MyBase.ProcessCmdKey(msg, keyData)
		End If
	End Function

#End Region


#Region "Title Changes"

	Public Property CombineText() As Boolean
		Get
			Return mblnCombineText
		End Get
		Set(ByVal Value As Boolean)
			mblnCombineText = Value

		End Set
	End Property

	''' <summary>
	''' The setter stores only the base title and rebuilds the displayed one. The getter therefore
	''' returns the displayed title, which can include the custom text.
	''' </summary>
	Public Overrides Property Text() As String
		Get
			Return MyBase.Text
		End Get
		Set(ByVal Value As String)
			mstrText = Value
			UpdateText()
		End Set
	End Property

	Public Overridable Property CustomText() As String
		Get
			Return mstrTextCustom
		End Get
		Set(ByVal Value As String)
			' Clears the custom text when the value matches the base title ignoring case, is
			' empty, or contains " - ". In that last case lstrPart is the text before " - " plus
			' one space, which is always found at position 1. So "Mine - Quotes" clears the custom
			' text instead of nesting a combined title.
			Try

				Dim lstrText As String = Trim(Value)
				Dim lstrPart As String = Mid(lstrText, 1, InStr(lstrText, " - "))

				If LCase(lstrText) = LCase(Trim(mstrText)) OrElse lstrText = "" OrElse (lstrPart.Length > 0 AndAlso InStr(lstrText, lstrPart) = 1) Then
					mstrTextCustom = ""
				Else
					' check for valid chars only
					For Each lchar As Char In lstrText
						' A single disallowed character drops the whole value rather than being
						' stripped. For example, "ES+NQ" becomes "" because '+' is a symbol, not
						' punctuation.
						If Not (Char.IsLetterOrDigit(lchar) OrElse Char.IsSeparator(lchar) OrElse Char.IsPunctuation(lchar)) Then
							lstrText = ""
							Exit For
						End If
					Next

					mstrTextCustom = lstrText
				End If

				UpdateText()
			Catch ex As Exception
				TraceException(TraceLevel.Error, ex)
			End Try
		End Set
	End Property

	''' <summary>
	''' Does nothing before the handle exists. Off the GUI thread, it re-enters itself through
	''' GUIInvoke. For example, base "Quotes" with custom "Mine" shows "Mine", or "Mine - Quotes"
	''' when CombineText is set.
	''' </summary>
	Private Sub UpdateText()
		If Me.IsHandleCreated Then
			If Me.InvokeRequired Then
				GUIInvoke(Me, New MethodInvoker(AddressOf UpdateText), Nothing, False)
			Else
				If CustomText = "" Then
					mstrTextFull = mstrText
				Else
					If CombineText Then
						mstrTextFull = mstrTextCustom & " - " & mstrText
					Else
						mstrTextFull = mstrTextCustom
					End If
				End If

				MyBase.Text = mstrTextFull
			End If
		End If
	End Sub

#End Region

#Region " Right Click Can Exit DNP "

	''' <summary>
	''' Application message filters belong to the calling thread's message loop, so this must run on
	''' the form's GUI thread. The filter is added only when DedicatedThread is True, and
	''' UnhookRightClick must see the same result to remove it.
	''' </summary>
	Public Sub HookRightClick()
		If MyBase.InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If

		If DedicatedThread Then
			Application.AddMessageFilter(moForceRightMouseMessageFilter)
		End If
	End Sub

	Public Sub UnhookRightClick()
		If MyBase.InvokeRequired Then
			Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
		End If

		If DedicatedThread Then
			Application.RemoveMessageFilter(moForceRightMouseMessageFilter)
		End If
	End Sub

	Private Class ForceRightMouseMessageFilter

		Implements IMessageFilter


		''' <summary>
		''' While GlobalCore.GetForceRightClick is true, a &amp;H201 message is reposted to the same
		''' window as &amp;H204 with the same WParam and LParam, and the original is swallowed.
		''' &amp;H202 becomes &amp;H205 the same way and also calls SetForceRightClickOff, so the
		''' substitution ends after that message. All other messages pass through.
		''' </summary>
		Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
			Dim lblnSwallow As Boolean = False
			Select Case m.Msg
				Case &H201
					Dim lblnForceRightClick As Boolean = GlobalCore.GetForceRightClick

					If lblnForceRightClick Then
						PostMessage(m.HWnd, &H204, m.WParam.ToInt32, m.LParam.ToInt32)
						lblnSwallow = True
					End If

				Case &H202
					Dim lblnForceRightClick As Boolean = GlobalCore.GetForceRightClick
					If lblnForceRightClick Then

						PostMessage(m.HWnd, &H205, m.WParam.ToInt32, m.LParam.ToInt32)
						lblnSwallow = True
						GlobalCore.SetForceRightClickOff()
					End If
			End Select
			Return lblnSwallow
		End Function

	End Class

	''' <summary>
	''' Each form has one filter instance, so Hook and Unhook add and remove the same object.
	''' </summary>
	Private moForceRightMouseMessageFilter As New ForceRightMouseMessageFilter

#End Region


#Region "Follow Owner Minimize/Restore"

	Private WithEvents moOwner As Form = Nothing

	''' <summary>
	''' The setter does nothing for the main form or an MDI child. Otherwise both owners are
	''' cleared, and with OwnerFormEnabled a dedicated-thread form keeps the reference only in
	''' moOwner, while other forms get a real base Owner and moOwner stays Nothing. The getter then
	''' returns Nothing. The current WindowState is recorded for OwnerRestored.
	''' </summary>
	Public Overloads Property Owner() As Form
		Get
			Return moOwner
		End Get
		Set(ByVal Value As Form)
			If Not Me Is GlobalCore.Forms.MainForm AndAlso Not MyBase.IsMdiChild Then
				' The owner it has already is kept: under Mono a shown window taken from its owner
				' (MyBase.Owner = Nothing) is parked under a hidden parent and never shows again.
				If Value Is If(moOwner, MyBase.Owner) Then Exit Property
				moOwner = Nothing
				MyBase.Owner = Nothing

				If GlobalCore.Settings.GlobalSettings.OwnerFormEnabled Then
					If DedicatedThread Then
						moOwner = Value
						MyBase.Owner = Nothing
					Else
						MyBase.Owner = Value
						moOwner = Nothing
					End If
				End If

				menOurFormState = WindowState
			End If
		End Set
	End Property

	''' <summary>
	''' Defaults the owner to the main form. When the base Owner was used, the getter returns
	''' Nothing, so this assignment runs again on later calls but exits early because the value
	''' matches the base Owner.
	''' </summary>
	Public Shadows Sub Show()
		If Owner Is Nothing Then
			Owner = GlobalCore.Forms.MainForm
		End If

		MyBase.Show()
	End Sub

	''' <summary>
	''' Invoke runs the change synchronously on the form's thread, so the caller waits for it to
	''' finish.
	''' </summary>
	Public Sub OwnerMinimized()
		If Not Me Is GlobalCore.Forms.MainForm Then

			Invoke(New MethodInvoker(AddressOf OwnerMinimizedImp))
		End If
	End Sub

	Private mbFollowingOwner As Boolean
	''' <summary>
	''' mbFollowingOwner stops OnResize from recording the minimized state, so menOurFormState keeps
	''' the user's own state. For example, a Maximized child that is minimized with its owner
	''' returns to Maximized, not Normal.
	''' </summary>
	Private Sub OwnerMinimizedImp()
		mbFollowingOwner = True
		WindowState = FormWindowState.Minimized
		mbFollowingOwner = False
	End Sub

	Public Sub OwnerRestored()
		If Not Me Is GlobalCore.Forms.MainForm Then

			Invoke(New MethodInvoker(AddressOf OwnerRestoredImp))
		End If
	End Sub

	Private menOurFormState As FormWindowState

	Private Sub OwnerRestoredImp()
		mbFollowingOwner = True
		WindowState = menOurFormState
		mbFollowingOwner = False
	End Sub

	''' <summary>
	''' Every resize not caused by following the owner records the state that OwnerRestoredImp will
	''' return to.
	''' </summary>
	Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
		MyBase.OnResize(e)
		If Not mbFollowingOwner Then
			menOurFormState = WindowState
		End If
	End Sub

#End Region


#Region "Activate Window"

	''' <summary>
	''' Runs synchronously through Invoke. It restores the window only if it is minimized and
	''' pbRestore is True, then brings it forward and aligns TopMost with the global setting,
	''' assigning it only when it differs.
	''' </summary>
	Public Sub ActivateWindow(ByVal pbRestore As Boolean)
		Invoke(New ActivateWindowDelegate(AddressOf ActivateWindowImp), pbRestore)
	End Sub

	Private Sub ActivateWindowImp(ByVal pbRestore As Boolean)
		If pbRestore AndAlso Me.WindowState = FormWindowState.Minimized Then
			Me.WindowState = FormWindowState.Normal
		End If
		Trace.WriteLineIf(modTrace.goSwitchTrace.TraceInfo, "Activate - frmCore::ActivateWindowImp F4")
		Me.BringToFront()
		Me.Activate()

		If Me.TopMost <> GlobalCore.Settings.GlobalSettings.TopMost Then Me.TopMost = GlobalCore.Settings.GlobalSettings.TopMost
	End Sub

	Private Delegate Sub ActivateWindowDelegate(ByVal pbRestore As Boolean)

#End Region


	''' <summary>
	''' A close requested while GlobalCore is processing user settings is cancelled.
	''' </summary>
	Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
		MyBase.OnClosing(e)
		If GlobalCore IsNot Nothing AndAlso GlobalCore.ProcessingUserSettings Then
			e.Cancel = True
		End If
	End Sub

#Region "Fonts"

	Public Overridable Function IsLocalFont() As Boolean
		Return False
	End Function

	''' <summary>
	''' Each overload wraps its configuration source in frmGeneralProperties, with groups
	''' collapsible both ways, and shows it as a popup owned by this form. The button overloads
	''' place it from the button's screen location and size, while the location overload uses the
	''' given point. Failures are traced, not thrown.
	''' </summary>
	Public Sub DisplayProperties(buttonlocationscreen As Point, buttonsize As Size, poConfigHost As T4Grid.Configuration.IConfigHost)
		Try
			Dim loPropForm As New Properties.frmGeneralProperties(New T4Grid.Configuration.IConfigHost() {poConfigHost})
			loPropForm.grdConfigEditor.GridControl.GroupCollapseMode = T4Grid.GroupCollapseMode.Both
			Dim loPopupLocation As Point = APIPlus.Util.GetPopupDesktopLocation(buttonlocationscreen, buttonsize, loPropForm)
			T4Grid.Util.PopupHelper.ShowPopup(Me, loPropForm, loPopupLocation)
		Catch Ex As Exception
			TraceException(TraceLevel.Error, Ex)
		End Try

	End Sub

	Public Sub DisplayProperties(postconfig As Action(Of T4Grid.Configuration.PostConfigArgs), location As Point, grid As PerfGrid, ParamArray configurable() As T4Grid.Configuration.IConfigurable)
		Try
			Dim poConfigHosts() As T4Grid.Configuration.IConfigHost = {New Properties.Config.PropertyConfigHost(Me, grid, postconfig, configurable)}

			Dim loPropForm As New Properties.frmGeneralProperties(poConfigHosts)
			loPropForm.grdConfigEditor.GridControl.GroupCollapseMode = T4Grid.GroupCollapseMode.Both

			T4Grid.Util.PopupHelper.ShowPopup(Me, loPropForm, location)
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex)
		End Try
	End Sub

	Public Sub DisplayProperties(ByVal buttonlocationscreen As Point, ByVal buttonsize As Size, ByVal grid As PerfGrid, ByVal ParamArray configurable() As T4Grid.Configuration.IConfigurable)
		Try
			Dim loPropForm As New Properties.frmGeneralProperties(New T4Grid.Configuration.IConfigHost() {New Properties.Config.PropertyConfigHost(Me, grid, configurable)})
			loPropForm.grdConfigEditor.GridControl.GroupCollapseMode = T4Grid.GroupCollapseMode.Both
			Dim loPopupLocation As Point = APIPlus.Util.GetPopupDesktopLocation(buttonlocationscreen, buttonsize, loPropForm)
			T4Grid.Util.PopupHelper.ShowPopup(Me, loPropForm, loPopupLocation)
		Catch Ex As Exception
			TraceException(TraceLevel.Error, Ex)
		End Try

	End Sub

	Public Sub DisplayProperties(postconfig As Action(Of T4Grid.Configuration.PostConfigArgs), buttonlocationscreen As Point, buttonsize As Size, grid As PerfGrid, ParamArray configurable() As T4Grid.Configuration.IConfigurable)
		Try
			Dim loPropForm As New Properties.frmGeneralProperties(New T4Grid.Configuration.IConfigHost() {New Properties.Config.PropertyConfigHost(Me, grid, postconfig, configurable)})
			loPropForm.grdConfigEditor.GridControl.GroupCollapseMode = T4Grid.GroupCollapseMode.Both
			Dim loPopupLocation As Point = APIPlus.Util.GetPopupDesktopLocation(buttonlocationscreen, buttonsize, loPropForm)
			T4Grid.Util.PopupHelper.ShowPopup(Me, loPropForm, loPopupLocation)
		Catch Ex As Exception
			TraceException(TraceLevel.Error, Ex)
		End Try

	End Sub

#End Region

	''' <summary>
	''' Applies any title set while no handle existed, since UpdateText skipped it at that time.
	''' </summary>
	Private Sub frmCore_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
		UpdateText()
	End Sub


	''' <summary>
	''' Center the screen if not visible or if top is offscreen.
	''' </summary>
	''' <returns>True if the screen was centered.</returns>
	''' <remarks>
	''' A window might be left off screen by the user moving it or a monitor changing,
	''' or it might be on a monitor that is not currently operating.
	''' </remarks>
	Public Function TryCenterIfOffScreen() As Boolean
		TryCenterIfOffScreen = False

		Try
			Dim loRect As Rectangle = Screen.GetWorkingArea(Me.Bounds)

			Dim loClient As Rectangle = Me.ClientRectangle

			' Bounds height minus client height gives the non-client strip at the top. A window
			' without one gives 0, so the whole window height is tested instead.
			Dim lnControlBox As Integer = Me.Bounds.Height - loClient.Height

			' kludge for processes with no control box
			If lnControlBox = 0 Then lnControlBox = Me.Bounds.Height

			Dim loControlBox As Rectangle _
			 = New Rectangle(Me.Bounds.X, Me.Bounds.Y, Me.Bounds.Width, lnControlBox)

			' Intersecting the strip with the working area of the screen chosen for it leaves only
			' the strip's visible part.
			Dim loControlBoxRect As Rectangle = Screen.GetWorkingArea(loControlBox)

			' Looking for intersection
			loControlBoxRect.Intersect(loControlBox)


			' if intersection > 1 then ControlBox on workingArea sufficient
			' The .Height and .Width should be positive
			' Otherwise no intersection and no visibility

			If loControlBoxRect.Height < 30 OrElse loControlBoxRect.Width < 30 Then
				' Fewer than 30 visible pixels in either direction counts as off screen. For
				' example, an 800x600 window at (100, -700) with a 39-pixel strip has no overlap
				' with a 1920x1040 working area at (0, 0), so it moves to (560, 220).
				Me.Location = New Point( _
				 loRect.X + CType((loRect.Width - Me.Width) / 2, Integer), _
				 loRect.Y + CType((loRect.Height - Me.Height) / 2, Integer))
				Me.BringToFront()
				TryCenterIfOffScreen = True
			End If
		Catch e As Exception
			modTrace.TraceException(TraceLevel.Error, e)
		End Try
	End Function


End Class
