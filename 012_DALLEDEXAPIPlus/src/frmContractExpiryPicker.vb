' Runs a modal dialog in which the user builds a list of contract expiries by browsing a tree of
' exchanges, contracts and expiries. DisplayContractExpiry seeds the selected list with defaults
' and stores the contract-type and clearing-exchange filters. It then builds the exchange and
' contract levels through InitExchanges, ExchangeListComplete and ContractListComplete, shows the
' form, and returns the list contents only when OK was pressed. Expiry nodes load lazily:
' expanding a contract swaps its "dummy" child for a market-list request, and moExpandingNode
' allows one such load at a time until MarketListComplete clears it. A timer compares the search
' box with the last search and rebuilds the tree under the new filter when the text changes.
Imports T4.ComponentModel
Imports T4.ComponentModel.Interfaces

Friend Class frmContractExpiryPicker
	Inherits frmTheme
	''' <summary>
	''' Win32 SendMessage, called by txtSearch_MouseWheel to pass wheel messages on to the contract
	''' tree.
	''' </summary>
	Private Declare Ansi Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Long
	
	''' <summary>
	''' Lays two 16-bit halves over one 32-bit integer so two shorts can be packed into a message
	''' parameter; LoWord at offset 0 is the low half on little-endian Windows.
	''' </summary>
	<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)> Private Structure DWord
		<System.Runtime.InteropServices.FieldOffset(0)> Public LongValue As Integer
		<System.Runtime.InteropServices.FieldOffset(0)> Public LoWord As Short
		<System.Runtime.InteropServices.FieldOffset(2)> Public HiWord As Short
	End Structure
	
	''' <summary>
	''' Delegate signatures for marshalling work onto the form's thread with BeginInvoke;
	''' AddNodeDelegate matches TreeNodeCollection.Add(TreeNode), which returns the new index.
	''' </summary>
	Public Delegate Function AddNodeDelegate(ByVal poNode As System.Windows.Forms.TreeNode) As Integer
	Public Delegate Sub MarketListCompleteDelegate(ByVal poMarketList As MarketList)
	Public Delegate Sub ContractListCompleteDelegate(ByVal poContractList As ContractList)
	
	''' <summary>
	''' Set by the OK and Cancel buttons and read after ShowDialog returns, to choose between the
	''' selected list and the caller's default.
	''' </summary>
	Private mbOK As Boolean
	Private moHost As Host
	Private moExpandingNode As System.Windows.Forms.TreeNode ' node containing the markets being loaded
	
	''' <summary>
	''' Caller's default list, kept by reference; it is also what DisplayContractExpiry returns when
	''' the dialog is not confirmed.
	''' </summary>
	Private moDefaultContractExpiryList As List(Of ContractExpiry)
	''' <summary>
	''' ContractType.All in this list acts as a wildcard in ExchangeListComplete.
	''' </summary>
	Private moContractTypes As New List(Of ContractType)
    ''' <summary>
    ''' Clearing-exchange codes whose exchanges are left out of the tree.
    ''' </summary>
    Private moExcludeClearingExchanges As New List(Of String)
	
	''' <summary>
	''' Contract nodes and expiry nodes get different colours so the two levels can be told apart.
	''' </summary>
	Private moContractColor As System.Drawing.Color = System.Drawing.Color.Blue
	Private moExpiryColor As System.Drawing.Color = System.Drawing.Color.FromArgb(165, 75, 175)
	
	''' <summary>
	''' Starts empty, so a timer tick with an empty search box does not rebuild the tree, but any
	''' typed text does.
	''' </summary>
	Private msLastSearch As String = ""
	
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		
		'Initialize controls with Screen Text
		initializeScreenText()
	End Sub
	
	''' <summary>
	''' Reapplies the theme colours on each layout pass, after the base layout, so the controls
	''' follow the current Theme.Instance styles.
	''' </summary>
	Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
		MyBase.OnLayout(levent)
		
		txtSearch.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		txtSearch.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
		tvwContracts.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		tvwContracts.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
		lstSelected.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		lstSelected.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
		
		cmdAdd.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdAdd.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdAdd.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdAdd.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdAdd.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdAdd.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdAdd.FlatStyle = Windows.Forms.FlatStyle.Flat
		cmdRemove.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdRemove.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdRemove.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdRemove.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdRemove.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdRemove.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdRemove.FlatStyle = Windows.Forms.FlatStyle.Flat
		
		cmdOK.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdOK.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdOK.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdOK.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdOK.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdOK.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdOK.FlatStyle = Windows.Forms.FlatStyle.Flat
		cmdCancel.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdCancel.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdCancel.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdCancel.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdCancel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdCancel.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdCancel.FlatStyle = Windows.Forms.FlatStyle.Flat
		
		fraList.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		fraList.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
	End Sub
	
	
	''' <summary>
	''' Blocks in ShowDialog until OK or Cancel. An empty title or prompt falls back to a resource
	''' string. On OK it returns a new list of the ContractExpiry items in list order, skipping any
	''' other item types. Otherwise it returns poDefault itself, which may be Nothing.
	''' </summary>
	Friend Function DisplayContractExpiry(ByRef poHost As Host, ByRef psTitle As String, ByRef psPrompt As String, ByRef poDefault As List(Of ContractExpiry), ByVal poContractTypes As List(Of ContractType), ByVal poExcludeClearingExchanges As List(Of String)) As List(Of ContractExpiry)
		' IIf evaluates both branches, so the resource lookup runs even when a title is supplied.
		Me.Text = IIf(psTitle <> "", psTitle, ResourceManager.GetResourceString(MyBase.GetType, "Contract Expiry Picker"))
		lblPrompt.Text = IIf(psPrompt <> "", psPrompt, ResourceManager.GetResourceString(MyBase.GetType, "Please select contract expiries", ResourceStringFormatType.Sentence))
		fraList.Visible = True
		moHost = poHost
		moDefaultContractExpiryList = poDefault
		
		' Defaults are added as given, so duplicates in poDefault stay; only SelectItem checks for
		' an existing entry.
		If moDefaultContractExpiryList IsNot Nothing Then
			For Each oContractExpiry As ContractExpiry In moDefaultContractExpiryList
				lstSelected.Items.Add(oContractExpiry)
			Next
		End If
		' A supplied list is kept by reference; Nothing means every contract type, through the All
		' entry.
		If poContractTypes IsNot Nothing Then
			moContractTypes = poContractTypes
		Else
			moContractTypes.Clear()
			moContractTypes.Add(ContractType.All)
		End If
		If poExcludeClearingExchanges IsNot Nothing Then
			moExcludeClearingExchanges = poExcludeClearingExchanges
		Else
			moExcludeClearingExchanges.Clear()
		End If
		InitExchanges()
		
		' Reset before showing, so only an OK click during this showing counts.
		mbOK = False
		Me.TopMost = True
		Me.ShowDialog()
		
		' Default result, replaced below only when OK was clicked.
		DisplayContractExpiry = poDefault
		If mbOK Then
			Dim selectedExpiries As New List(Of ContractExpiry)
			For Each oItem As Object In lstSelected.Items
				Dim oContractExpiry As ContractExpiry = TryCast(oItem, ContractExpiry)

				If oContractExpiry IsNot Nothing Then
					selectedExpiries.Add(oContractExpiry)
				End If
			Next
			DisplayContractExpiry = selectedExpiries
		Else
			Me.Close()
		End If
	End Function
	
	''' <summary>
	''' Clears the tree and shows the busy cursor, then rebuilds it at once; ExchangeListComplete
	''' restores the default cursor.
	''' </summary>
	Private Sub InitExchanges()
		tvwContracts.Nodes.Clear()
		
		Me.Cursor = Windows.Forms.Cursors.AppStarting
		
		ExchangeListComplete()
	End Sub
	
	
	
	''' <summary>
	''' Replaces the selected list with the Market items of an ArrayList; Nothing entries are
	''' skipped.
	''' </summary>
	Private Sub SelectDefaultMarkets(ByVal phalDefault As ArrayList)
		Dim loMarket As Market
		Dim liIndex As Integer
		
		lstSelected.Items.Clear()
		If phalDefault IsNot Nothing Then
			For liIndex = 0 To phalDefault.Count - 1
				loMarket = CType(phalDefault.Item(liIndex), Market)
				If loMarket IsNot Nothing Then
					Me.lstSelected.Items.Add(loMarket)
				End If
			Next 
		End If
	End Sub
	
	
	''' <summary>
	''' Sorts the caller's list in place with its elements' own comparison, then replaces the
	''' selected list with it.
	''' </summary>
	Private Sub SelectDefaultContractFilters(ByVal poDefault As List(Of GroupMember.ContractFilter))
		lstSelected.Items.Clear()
		If poDefault IsNot Nothing Then
			poDefault.Sort()
			For Each oContractFilter As GroupMember.ContractFilter In poDefault
				lstSelected.Items.Add(oContractFilter)
			Next
		End If
	End Sub
	
	
	''' <summary>
	''' Setting DialogResult on a modal form closes it, so ShowDialog in DisplayContractExpiry
	''' returns.
	''' </summary>
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		mbOK = False
		DialogResult = DialogResult.Cancel
	End Sub
	
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		mbOK = True
		DialogResult = DialogResult.OK
	End Sub
	
	
	''' <summary>
	''' Walks exchanges in sorted order and keeps one only if its contract type passes the filter,
	''' its clearing exchange is not excluded, it is enabled and it has market data. Each kept
	''' exchange gets a node, then its contracts are added under it. With a search active, an
	''' exchange that gained no matching contracts is removed again. For example, searching "ZZ"
	''' drops every exchange with no contract ID, clearing code or description matching it.
	''' </summary>
	Private Sub ExchangeListComplete()
		
		Me.Cursor = Windows.Forms.Cursors.Default
		
		Dim oNode As System.Windows.Forms.TreeNode
		Dim oFirstNode As System.Windows.Forms.TreeNode = Nothing
		Dim sSearch As String = txtSearch.Text.Trim.ToUpper
		
		For Each oExchange As Exchange In moHost.MarketData.Exchanges.GetSortedList
			If moContractTypes.Contains(ContractType.All) OrElse moContractTypes.Contains(oExchange.ContractType) Then
				If moExcludeClearingExchanges.Contains(oExchange.ClearingExchange) = False Then
					If oExchange.Enabled AndAlso oExchange.MarketDataType <> MarketDataType.NoMarketData Then
						oNode = New System.Windows.Forms.TreeNode
						oNode.Text = oExchange.Display.ExchangeDescription
						oNode.Tag = oExchange
						' Added before ContractListComplete because that method finds the parent
						' through GetExchangeNode on the tree's top-level nodes.
						AddNode(tvwContracts.Nodes, oNode)
						ContractListComplete(oExchange.Contracts)
						
						If Not String.IsNullOrEmpty(sSearch) Then
							If oNode.Nodes.Count > 0 Then
								oNode.Expand()
							Else
								tvwContracts.Nodes.Remove(oNode)
							End If
						End If
						
						If (moDefaultContractExpiryList IsNot Nothing) Then
							
						End If
						
					End If
				End If
			End If
		Next
		If oFirstNode IsNot Nothing Then
			' we didnt start with a populated treeview
			oFirstNode.Expand()
		End If
	End Sub
	
	''' <summary>
	''' Off the UI thread, once the handle exists, the add is posted to the tree with BeginInvoke
	''' and happens later. Otherwise the node is added directly; InvokeRequired is False before the
	''' handle is created.
	''' </summary>
	Private Sub AddNode(ByVal poNodes As System.Windows.Forms.TreeNodeCollection, ByVal poNode As System.Windows.Forms.TreeNode)
		If Me.InvokeRequired AndAlso Me.IsHandleCreated Then
			Dim oArgs(0) As Object
			Dim oPromptDelegate As New AddNodeDelegate(AddressOf poNodes.Add)
			oArgs(0) = poNode
			
			tvwContracts.BeginInvoke(oPromptDelegate, oArgs)
		Else
			poNodes.Add(poNode)
		End If
	End Sub
	''' <summary>
	''' Linear scan of one tree level for an exact text match; returns the first hit or Nothing.
	''' MarketListComplete relies on it to avoid duplicate nodes.
	''' </summary>
	Private Function FindNode(ByVal poNodes As System.Windows.Forms.TreeNodeCollection, ByVal psNodeText As String) As System.Windows.Forms.TreeNode
		Dim oExistingNode As System.Windows.Forms.TreeNode
		
		For Each oExistingNode In poNodes
			If oExistingNode.Text = psNodeText Then
				Return oExistingNode
			End If
		Next 
		Return Nothing
	End Function
	''' <summary>
	''' Finds the top-level node whose Tag is this very Exchange object, by reference.
	''' </summary>
	Private Function GetExchangeNode(ByVal poExchange As Exchange) As System.Windows.Forms.TreeNode
		For Each oNode As System.Windows.Forms.TreeNode In tvwContracts.Nodes
			If oNode.Tag Is poExchange Then
				Return oNode
			End If
		Next
		Return Nothing
	End Function
	
	
	
	
	''' <summary>
	''' Adds each enabled contract that passes the search under its exchange node. The search
	''' matches as a prefix of the contract ID or clearing code, and as a substring of either
	''' description only once it is longer than two characters. For example, "CL" matches ID "CLZ"
	''' by prefix, while "RUD" matches a description containing "CRUDE". Search text goes through
	''' Like, so characters such as *, ? and # act as wildcards.
	''' </summary>
	Private Sub ContractListComplete(ByVal poContracts As ContractList)
Try
		Me.Cursor = Windows.Forms.Cursors.Default
		
		Dim oNode As System.Windows.Forms.TreeNode
		Dim oFirstNode As System.Windows.Forms.TreeNode = Nothing
		Dim sSearch As String = txtSearch.Text.Trim.ToUpper
		
		Dim oContractList As ArrayList = poContracts.GetSortedList(True)
		If oContractList.Count > 0 Then
			Dim oExchangeNode As System.Windows.Forms.TreeNode = GetExchangeNode(poContracts.Exchange)
			If oExchangeNode IsNot Nothing Then
				Dim bContractsAdded As Boolean = False
				
				For Each oContract As Contract In oContractList
					If oContract.Enabled Then
						Dim bShowContract As Boolean = False
						If String.IsNullOrEmpty(sSearch) Then
							bShowContract = True
						ElseIf oContract.ContractID.ToUpper Like sSearch & "*" Then
							bShowContract = True
						ElseIf oContract.ClearingCode.ToUpper Like sSearch & "*" Then
							bShowContract = True
						ElseIf sSearch.Length > 2 AndAlso (oContract.Display.FullDescription(True).ToUpper Like ("*" & sSearch & "*") OrElse oContract.InternalDescription.ToUpper Like ("*" & sSearch & "*")) Then
							bShowContract = True
						End If
						
						If bShowContract Then
							oNode = New System.Windows.Forms.TreeNode
							
							' The display setting picks the label. In Description mode a clearing
							' code that differs from the ID is appended, in
							' DescriptionAndContractID mode the contract ID is appended instead,
							' and otherwise the ID, plus a differing clearing code, replaces the
							' full description.
							Select Case Settings.ContractDisplay
								Case ContractDisplayMode.Description
									If String.IsNullOrWhiteSpace(oContract.ClearingCode) = False AndAlso oContract.ClearingCode <> oContract.ContractID Then
										oNode.Text = String.Format("{0} {1} ({2}, {3})", oContract.Display.Description(True), ResourceManager.GetResourceEnumString(oContract.ContractType), oContract.Display.FullDescription(True), oContract.ClearingCode)
									Else
										oNode.Text = String.Format("{0} {1} ({2})", oContract.Display.Description(True), ResourceManager.GetResourceEnumString(oContract.ContractType), oContract.Display.FullDescription(True))
									End If
								Case ContractDisplayMode.DescriptionAndContractID
									If String.IsNullOrWhiteSpace(oContract.ClearingCode) = False AndAlso oContract.ClearingCode <> oContract.ContractID Then
										oNode.Text = String.Format("{0} {1} ({2}, {3})", oContract.Display.Description(True), ResourceManager.GetResourceEnumString(oContract.ContractType), oContract.Display.FullDescription(True), oContract.ContractID)
									Else
										oNode.Text = String.Format("{0} {1} ({2})", oContract.Display.Description(True), ResourceManager.GetResourceEnumString(oContract.ContractType), oContract.Display.FullDescription(True))
									End If
								Case Else
									If String.IsNullOrWhiteSpace(oContract.ClearingCode) = False AndAlso oContract.ClearingCode <> oContract.ContractID Then
										oNode.Text = String.Format("{0} {1} ({2}, {3})", oContract.Display.Description(True), ResourceManager.GetResourceEnumString(oContract.ContractType), oContract.ContractID, oContract.ClearingCode)
									Else
										oNode.Text = String.Format("{0} {1} ({2})", oContract.Display.Description(True), ResourceManager.GetResourceEnumString(oContract.ContractType), oContract.ContractID)
									End If
							End Select
							
							' tvwContracts_BeforeExpand casts this Tag to Contract, and
							' AddSelectedContractExpiryNode tests its type.
							oNode.Tag = oContract
							oNode.ForeColor = moContractColor
							' need to add dummy markets - so we can expand to start loading data
							oNode.Nodes.Add("dummy")
							AddNode(oExchangeNode.Nodes, oNode)
							
							If (moDefaultContractExpiryList IsNot Nothing) Then
								
							End If
							
						End If
					End If
				Next
			End If
		End If
		
		If oFirstNode IsNot Nothing Then
			' we didnt start with a populated treeview
			oFirstNode.Expand()
		End If
Catch _exception As Exception
		' Errors are traced and not rethrown, so an exchange node may keep only the contracts
		' added before the failure.
		Trace.WriteLine("frmContractExpiryPicker::ContractListComplete Error: " & _exception.ToString(),"Error")
End Try
	End Sub
	
	''' <summary>
	''' The completion event may arrive on another thread; once the handle exists the handling is
	''' posted to the form's thread, otherwise it runs directly.
	''' </summary>
	Private Sub OnMarketListComplete(ByVal poMarketList As MarketList)
		If Me.IsHandleCreated Then
			Me.BeginInvoke(New MarketListCompleteDelegate(AddressOf MarketListComplete), New Object() {poMarketList})
		Else
			MarketListComplete(poMarketList)
		End If
	End Sub
	
	''' <summary>
	''' Fills the contract node being expanded with one child per expiry that has a call-or-put
	''' market, labelled with the days to expiry and last trading date. Unsubscribing first stops
	''' later completions of the same list from running this again. An empty list gets a placeholder
	''' child with a Nothing tag, which the add routines ignore.
	''' </summary>
	Private Sub MarketListComplete(ByVal poMarketList As MarketList)
		Me.Cursor = Windows.Forms.Cursors.Default
		RemoveHandler poMarketList.MarketListComplete, AddressOf OnMarketListComplete
		If poMarketList.Count > 0 Then
			If moExpandingNode IsNot Nothing Then
				Dim bConfidenceLevelMatch As Boolean = False
				Dim sText As String
				Dim oNode As System.Windows.Forms.TreeNode
				For Each oContractExpiry As ContractExpiry In poMarketList.GetContract.Expiries
					Dim oMarket As Market = oContractExpiry.CallOrPutMarket
					If oMarket IsNot Nothing Then
						' Days from the contract's trade date to the market's last trading date.
						' For example, 12.5 days gives a label like "<expiry> ( 12.5 days until
						' <date> )".
						Dim expiryDTE As Double = TIY.GetTimeInDays(oMarket.Contract.GetTradeDate(), oMarket.LastTradingDate, ExpirationDateType.Default, 0.0, DaysToExpiryCalculationType.Default)
						Dim sDTE As String = GetDTEDisplayString(expiryDTE)
						Dim sLTD As String = oMarket.Display.LastTradingDate
						sText = String.Format("{0} ( {1} days until {2} )", oContractExpiry.ExpiryDateDisplay, sDTE, sLTD)
						' The lookup is by label text, so an expiry already shown with the same
						' text is not added twice.
						oNode = FindNode(moExpandingNode.Nodes, sText)
						If oNode Is Nothing Then
							oNode = New System.Windows.Forms.TreeNode
							oNode.Text = sText
							oNode.Tag = oContractExpiry
							oNode.ForeColor = moExpiryColor
							AddNode(moExpandingNode.Nodes, oNode)
						End If
					End If
				Next
				' The first child of the expanded contract is scrolled into view whenever it has
				' children.
				If bConfidenceLevelMatch = False Then
					If moExpandingNode.Nodes.Count > 0 Then
						moExpandingNode.FirstNode.EnsureVisible()
					End If
				End If
			End If
		Else
			Dim sText As String = ResourceManager.GetResourceString(MyBase.GetType, "(no markets listed for this contract)")
			Dim oNode As System.Windows.Forms.TreeNode = FindNode(moExpandingNode.Nodes, sText)
			If oNode Is Nothing Then
				oNode = New System.Windows.Forms.TreeNode
				oNode.Text = sText
				oNode.Tag = Nothing
				oNode.ForeColor = Color.Black
				AddNode(moExpandingNode.Nodes, oNode)
			End If
		End If
		
		' Clearing this lets tvwContracts_BeforeExpand start the next contract load.
		moExpandingNode = Nothing
	End Sub
	
	''' <summary>
	''' Values at or below 1e-10, including negatives, show "0". Otherwise the custom format prints
	''' up to four decimals, rounded, with no forced leading zero: 1.23456 gives "1.2346", 0.25
	''' gives ".25", and 3.0 gives "3".
	''' </summary>
	Public Function GetDTEDisplayString(ByVal dte As Double) As String
		Dim result As String = "0"
		If dte > 0.0000000001 Then
			result = String.Format("{0:.####}", dte)
		End If
		Return result
	End Function
	
	
	
	
	''' <summary>
	''' Same thread marshalling as OnMarketListComplete, for the handler used by
	''' SelectExchangeContractListComplete.
	''' </summary>
	Private Sub OnSelectContractMarketListComplete(ByVal poMarketList As MarketList)
		If Me.IsHandleCreated Then
			Me.BeginInvoke(New MarketListCompleteDelegate(AddressOf SelectContractMarketListComplete), New Object() {poMarketList})
		Else
			SelectContractMarketListComplete(poMarketList)
		End If
	End Sub
	
	
	''' <summary>
	''' Only restores the cursor and unsubscribes from the market list.
	''' </summary>
	Private Sub SelectContractMarketListComplete(ByVal poMarketList As MarketList)
		Me.Cursor = Windows.Forms.Cursors.Default
		
		RemoveHandler poMarketList.MarketListComplete, AddressOf OnSelectContractMarketListComplete
	End Sub
	
	
	
	Private Sub OnSelectExchangeContractListComplete(ByVal poContractList As ContractList)
		If Me.IsHandleCreated Then
			Me.BeginInvoke(New ContractListCompleteDelegate(AddressOf SelectExchangeContractListComplete), New Object() {poContractList})
		Else
			SelectExchangeContractListComplete(poContractList)
		End If
	End Sub
	
	
	
	''' <summary>
	''' Applies the same enabled and search rules as ContractListComplete, but for exchanges with
	''' MarketDataType.None it keeps only contracts that MarketUtil identifies as e-mini. Each match
	''' has its market list requested.
	''' </summary>
	Private Sub SelectExchangeContractListComplete(ByVal poContractList As ContractList)
		Me.Cursor = Windows.Forms.Cursors.Default
		
		Dim sSearch As String = txtSearch.Text.Trim.ToUpper
		
		Dim oMarketList As MarketList
		If poContractList IsNot Nothing Then
			For Each loContract As Contract In poContractList
				Dim bShowContract As Boolean = loContract.Enabled
				If loContract.Exchange.MarketDataType = MarketDataType.None Then
					If (MarketUtil.IsEMiniContract(loContract.InternalDescription) = False) Then
						bShowContract = False
					End If
				End If
				If bShowContract Then
					Dim bItemMatches As Boolean = False
					If String.IsNullOrEmpty(sSearch) Then
						bItemMatches = True
					ElseIf loContract.ContractID.ToUpper Like sSearch & "*" Then
						bItemMatches = True
					ElseIf loContract.ClearingCode.ToUpper Like sSearch & "*" Then
						bItemMatches = True
					ElseIf sSearch.Length > 2 AndAlso (loContract.Display.FullDescription(True).ToUpper Like ("*" & sSearch & "*") OrElse loContract.InternalDescription.ToUpper Like ("*" & sSearch & "*")) Then
						bItemMatches = True
					End If
					If bItemMatches Then
						oMarketList = loContract.Markets
						
						' Subscribing before testing Complete means a list that finishes in
						' between still reaches the handler; an already complete list is handled
						' at once, which also unsubscribes.
						AddHandler oMarketList.MarketListComplete, AddressOf OnSelectContractMarketListComplete
						
						If oMarketList.Complete Then
							SelectContractMarketListComplete(oMarketList)
						End If
					End If
				End If
			Next
		End If 
	End Sub
	
	Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
		AddSelectedContractExpiryNode()
	End Sub
	
	
	Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
		RemoveSelectedItems()
	End Sub
	
	Private Sub tvwContracts_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwContracts.BeforeExpand
		Dim bRemovedDummy As Boolean = False
		
		' The "dummy" child exists only to show the expand glyph. Only a node whose single child
		' is "dummy" triggers a load. Removing it here means later expands of the same node load
		' nothing again, unless the expand is cancelled below, which puts it back.
		If e.Node.GetNodeCount(False) = 1 AndAlso e.Node.FirstNode.Text = "dummy" Then
			' The dummy must go before real children are added, or it would sit alongside the
			' expiry nodes.
			e.Node.FirstNode.Remove()
			bRemovedDummy = True
		End If
		
		If bRemovedDummy Then
			' Exchange nodes already hold their contracts, so nothing is loaded for them.
			If e.Node.Parent Is Nothing Then
				'this is an exchange node
			Else
				If moExpandingNode Is Nothing Then
					moExpandingNode = e.Node
					Me.Cursor = Windows.Forms.Cursors.AppStarting
					' Only contract nodes below an exchange carry the "dummy" child, so the Tag
					' here is a Contract.
					Dim oMarketList As MarketList = CType(e.Node.Tag, Contract).Markets
					' Subscribed before the Complete test for the same reason as in
					' SelectExchangeContractListComplete.
					AddHandler oMarketList.MarketListComplete, AddressOf OnMarketListComplete
					
					If oMarketList.Complete Then
						MarketListComplete(oMarketList)
					End If
				Else
					'cancel this expand
					e.Node.Nodes.Add("dummy")
					e.Cancel = True
				End If
			End If
		End If
	End Sub
	
	' selected list
	Private Sub lstSelected_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSelected.DoubleClick
		' Removes only the item under focus, not the whole multi-selection.
		RemoveSelectedItem()
	End Sub
	
	Private Sub tvwContracts_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles tvwContracts.DoubleClick
		If tvwContracts.SelectedNode IsNot Nothing Then
			' Only leaf nodes are added on double-click; a contract still holding its dummy has
			' one child and just expands. Leaves whose Tag is neither expiry nor contract, such as
			' the placeholder, are ignored.
			If tvwContracts.SelectedNode.GetNodeCount(False) = 0 Then
				AddSelectedContractExpiryNode()
			End If
		End If
	End Sub
	
	Private Sub RemoveSelectedItem()
		If Me.lstSelected.SelectedItem IsNot Nothing Then
			Me.lstSelected.Items.Remove(Me.lstSelected.SelectedItem)
		End If
	End Sub
	
	''' <summary>
	''' The selection is copied first because removing from Items while iterating SelectedItems
	''' would change that collection during enumeration.
	''' </summary>
	Private Sub RemoveSelectedItems()
		Dim oSelected As New ArrayList
		Dim oItem As Object
		
		For Each oItem In lstSelected.SelectedItems
			oSelected.Add(oItem)
		Next
		
		For Each oItem In oSelected
			lstSelected.Items.Remove(oItem)
		Next
	End Sub
	
	Private Sub SelectItem(ByVal poContractExpiry As ContractExpiry)
		' Contains uses the items' equality, so an expiry already listed is not added a second
		' time.
		If lstSelected.Items.Contains(poContractExpiry) = False Then
			lstSelected.Items.Add(poContractExpiry)
		End If
	End Sub
	
	''' <summary>
	''' An expiry node adds that expiry; a contract node adds its first expiry when
	''' TryGetFirstExpiry finds one; other nodes add nothing. Errors are traced and swallowed.
	''' </summary>
	Private Sub AddSelectedContractExpiryNode()
		If tvwContracts.SelectedNode IsNot Nothing Then
Try
			If TypeOf tvwContracts.SelectedNode.Tag Is ContractExpiry Then
				SelectItem(CType(tvwContracts.SelectedNode.Tag, ContractExpiry))
			ElseIf TypeOf tvwContracts.SelectedNode.Tag Is Contract Then
				Dim oContractNode As Contract = TryCast(tvwContracts.SelectedNode.Tag, Contract)
				If oContractNode IsNot Nothing Then
					Dim oContractExpiry As ContractExpiry = Nothing
					If oContractNode.Expiries.TryGetFirstExpiry(oContractExpiry) Then
						SelectItem(oContractExpiry)
					End If
				End If
			End If
Catch _exception As Exception
			Trace.WriteLine("frmContractExpiryPicker::AddSelectedContractExpiryNode Error: " & _exception.ToString(),"Error")
End Try
		End If
	End Sub
	
	
	''' <summary>
	''' Button and label captions come from resource strings keyed by their English text.
	''' </summary>
	Protected Sub initializeScreenText()
		cmdCancel.Text = ResourceManager.GetResourceString(MyBase.GetType, "Cancel")
		cmdOK.Text = ResourceManager.GetResourceString(MyBase.GetType, "OK")
		
		lblSearch.Text = ResourceManager.GetResourceString(MyBase.GetType, "Search")
	End Sub
	
	Private Sub txtSearch_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSearch.MouseWheel
		Dim word As New DWord()
		' e.Delta is the signed wheel amount, 120 per notch on a standard wheel.
		word.HiWord = CShort(e.Delta)
		
		Select Case e.Button
			' These values are the Win32 MK_ key-state flags for the left, middle, right and two
			' extra buttons. For a one-notch turn with no button down, wParam is 120 in the high
			' word and 0 in the low word, that is 7864320.
			Case MouseButtons.Left : word.LoWord = 1
				Exit Select
			Case MouseButtons.Middle : word.LoWord = 16
				Exit Select
			Case MouseButtons.Right : word.LoWord = 2
				Exit Select
			Case MouseButtons.XButton1 : word.LoWord = 32
				Exit Select
			Case MouseButtons.XButton2 : word.LoWord = 64
				Exit Select
		End Select
		
		Dim word1 As New DWord()
		Dim oScreenPoint As Point = txtSearch.PointToScreen(e.Location)
		word1.HiWord = CShort(oScreenPoint.Y)
		word1.LoWord = CShort(oScreenPoint.X)
		' &H20A is WM_MOUSEWHEEL, so wheel turns over the search box scroll the contract tree
		' instead. wParam carries the button flags in its low word and the wheel delta in its high
		' word. lParam carries the screen X in its low word and Y in its high word.
		SendMessage(Me.tvwContracts.Handle, &H20A, word.LongValue, word1.LongValue)
	End Sub
	
	Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
	End Sub
	''' <summary>
	''' Rebuilds only while the form is visible. BeginUpdate suppresses repainting during the
	''' rebuild, and Finally guarantees the matching EndUpdate even if the rebuild throws. The first
	''' node is then scrolled into view.
	''' </summary>
	Private Sub UpdateSearch()
		If Me.Visible Then
			Try
				tvwContracts.BeginUpdate()
				InitExchanges()
				If tvwContracts.Nodes.Count > 0 Then
					tvwContracts.Nodes(0).EnsureVisible()
				End If
			Catch ex As Exception
				Trace.WriteLine("frmContractExpiryPicker::UpdateSearch Error: " & ex.ToString(), "Error")
			Finally
				tvwContracts.EndUpdate()
			End Try
		End If
	End Sub
	
	''' <summary>
	''' Polls the search text on each tick and rebuilds only when it differs from the last search,
	''' so several keystrokes between two ticks cause a single rebuild.
	''' </summary>
	Private Sub tmrSearch_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrSearch.Tick
		If msLastSearch <> txtSearch.Text Then
			msLastSearch = txtSearch.Text
			UpdateSearch()
		End If
	End Sub
End Class
