' Shows a modal dialog where the user picks markets of one contract: outright markets in a checked
' list, or strategy markets in a tree grouped by strategy type. Display returns the picked
' markets. Two radio buttons switch between the views. The first switch to a view points the
' WithEvents market list at the contract's matching list, and when that list reports completion,
' DisplayMarkets fills the view, first with all markets and then with the preselected ones.
' Hashtables keyed by market ID stop repeated fills from adding a market twice, and each check
' change enables OK only while GetSelectedMarkets is non-empty.
Partial Public Class frmMarketPicker
    Inherits DALLEDEX.APIPlus.frmTheme

#Region "Member Variables"

    Private mstrTitle As String
    Private mstrDescription As String
    Private moContract As DALLEDEX.APIPlus.Contract
    ''' <summary>
    ''' Holds only the preselected markets that match the mode chosen in the constructor; it stays
    ''' Nothing when the caller passes none, so every use checks it first.
    ''' </summary>
    Private moCheckedMarkets As List(Of DALLEDEX.APIPlus.Market)
    ''' <summary>
    ''' True while the outright list is the active view. The radio handler rewrites it, and
    ''' GetSelectedMarkets and DisplayMarkets branch on it.
    ''' </summary>
    Private mblnOutrights As Boolean
    ''' <summary>
    ''' Reassigned by the radio handler to the contract's outright or strategy list; being
    ''' WithEvents, each new list's MarketListComplete is handled below.
    ''' </summary>
    Private WithEvents moMarketFilter As DALLEDEX.APIPlus.MarketList
    ''' <summary>
    ''' Outright markets already placed in the checked list, keyed by MarketID; a second fill skips
    ''' any key found here.
    ''' </summary>
    Private mhashOutrights As New Hashtable
    ''' <summary>
    ''' Strategy markets already placed in the tree, keyed by MarketID, with the same duplicate rule
    ''' as the outright table.
    ''' </summary>
    Private mhashStrategies As New Hashtable
    ''' <summary>
    ''' Set only by the OK button, so closing by Cancel or the window frame leaves Display returning
    ''' Nothing.
    ''' </summary>
    Private mblnOK As Boolean = False
    ''' <summary>
    ''' Serializes DisplayMarkets so two fills never modify the list, tree or hashtables at the same
    ''' time.
    ''' </summary>
    Private ReadOnly moSyncCtl As New SyncController("frmMarketPicker")
#End Region

#Region "MarketItem"
    ''' <summary>
    ''' Wraps a market so the checked list box, which shows each item through ToString, displays the
    ''' market's short description while GetSelectedMarkets can still reach the market itself.
    ''' </summary>
    Private Class MarketItem

#Region "Member Variables"
        Private moMarket As DALLEDEX.APIPlus.Market

#End Region

#Region "Constructors"

        Public Sub New(ByVal poMarket As DALLEDEX.APIPlus.Market)
            moMarket = poMarket
        End Sub

#End Region

#Region "Properties"
        Public ReadOnly Property Market() As DALLEDEX.APIPlus.Market
            Get
                Return moMarket
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Returns Nothing when no market is wrapped, so such an item shows no text in the list.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim lstrDisplay As String = Nothing

            If moMarket IsNot Nothing Then
                lstrDisplay = moMarket.Display.ShortDescription(False)
            End If

            Return lstrDisplay

        End Function

#End Region

    End Class
#End Region

#Region "TreeNodeComparer"
    ''' <summary>
    ''' Orders the strategy-type parent nodes by their Text before they are added to the tree.
    ''' Because that Text is the strategy type as a string, ordering is textual: "10" sorts before
    ''' "2".
    ''' </summary>
    Private Class TreeNodeComparer
        Implements IComparer
#Region "Member Variables"

#End Region

#Region "Constructors"

#End Region

#Region "Properties"

#End Region

#Region "Methods"
        ''' <summary>
        ''' Returns 0 (equal) for any pair that is not two TreeNodes, so mixed input keeps no
        ''' particular order.
        ''' </summary>
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim lintCompare As Integer = 0

            If x IsNot Nothing OrElse y Is Nothing Then
                If TypeOf x Is TreeNode AndAlso TypeOf y Is TreeNode Then
                    Dim loTreeX As TreeNode = DirectCast(x, TreeNode)
                    Dim loTreeY As TreeNode = DirectCast(y, TreeNode)

                    lintCompare = loTreeX.Text.CompareTo(loTreeY.Text)
                End If
            End If

            Return lintCompare
        End Function

#End Region

    End Class
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds the form, loads the four tree images and keeps the arguments for Load and Display.
    ''' Nothing is fetched here; markets load only when a radio button becomes checked.
    ''' </summary>
    Public Sub New(ByVal poContract As DALLEDEX.APIPlus.Contract, _
                   Optional ByVal poCheckedMarkets As ArrayList = Nothing, _
                   Optional ByVal pblnOutrights As Boolean = True, _
                   Optional ByVal pstrTitle As String = "", _
                   Optional ByVal pstrDescription As String = "")

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.SuspendLayout()

        Me.InitializeScreenText()

        ' Treeview
        tvStrategies.CheckBoxes = False
        ' The tree draws its own check and expand state with images instead of built-in checkboxes
        ' and root lines.
        tvStrategies.ShowRootLines = False
        If tvStrategies.ImageList Is Nothing Then
            Dim loImages As New System.Windows.Forms.ImageList
            With loImages
                .ImageSize = New Size(16, 16)
            End With
            tvStrategies.ImageList = loImages
        Else
            tvStrategies.ImageList.Images.Clear()
        End If
        ' The order of adding fixes the image indices used everywhere below: 0 collapsed, 1
        ' expanded, 2 unchecked, 3 checked.
        With tvStrategies.ImageList
            .Images.Add(APIPlus.Resources.GetImage(PngResource.kpngCollapse))
            .Images.Add(APIPlus.Resources.GetImage(PngResource.kpngExpand))
            .Images.Add(APIPlus.Resources.GetImage(PngResource.kpngUnchecked))
            .Images.Add(APIPlus.Resources.GetImage(PngResource.kpngChecked))
        End With
        tvStrategies.Invalidate()

        moContract = poContract
        mstrTitle = pstrTitle
        mstrDescription = pstrDescription
        mblnOutrights = pblnOutrights
        ' Keeps only preselections of the starting mode: strategy type 0 in outright mode, any
        ' other type otherwise. For example, with pblnOutrights True, a preselected market of type
        ' 5 is dropped.
        If poCheckedMarkets IsNot Nothing Then
            moCheckedMarkets = New List(Of APIPlus.Market)
            For Each loMarket As APIPlus.Market In poCheckedMarkets
                If (mblnOutrights AndAlso loMarket.StrategyType = 0) OrElse (Not mblnOutrights AndAlso loMarket.StrategyType <> 0) Then
                    moCheckedMarkets.Add(loMarket)
                End If
            Next
        End If

        Me.ResumeLayout(False)

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Applies theme colours, shows the dialog modally and, after it closes, reads the selection.
    ''' Returns Nothing when there is no contract, when the user did not press OK, or when an
    ''' exception was traced.
    ''' </summary>
    Public Function Display() As ArrayList
        Dim larrMarkets As ArrayList = Nothing
        Try
            If moContract IsNot Nothing Then
                Me.StartPosition = FormStartPosition.CenterParent

                Me.ForeColor = APIPlus.Theme.Instance.Styles.NoticeDisplay.FontColor
                Me.BackColor = APIPlus.Theme.Instance.Styles.NoticeDisplay.BackColor

                tvStrategies.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
                chkOutrights.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
                tvStrategies.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
                chkOutrights.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor

                ' ShowDialog blocks until bbOK or bbCancel closes the form, so mblnOK is final
                ' when read.
                Me.ShowDialog()
                If mblnOK Then
                    larrMarkets = Me.GetSelectedMarkets()

                Else
                    larrMarkets = Nothing
                End If
            End If
        Catch loEx As Exception
            TraceException(TraceLevel.Error, loEx)
        End Try
        Return larrMarkets
    End Function

    ''' <summary>
    ''' Defers the fill to MarketListComplete through GUIInvoke on this form. The radio handler also
    ''' calls this directly when the list is already complete.
    ''' </summary>
    Private Sub moMarketFilter_MarketListComplete(ByVal poMarketList As DALLEDEX.APIPlus.MarketList) Handles moMarketFilter.MarketListComplete
        GUIInvoke(Me, New MethodInvoker(AddressOf MarketListComplete))
    End Sub

    ''' <summary>
    ''' Fills the view first with every market in sorted order, then passes the preselected markets
    ''' with pblnSelected True so their checks and images are applied. An empty list leaves the view
    ''' untouched.
    ''' </summary>
    Private Sub MarketListComplete()
        If moMarketFilter.Count > 0 Then
            DisplayMarkets(moMarketFilter.Sorted)
            DisplayMarkets(moCheckedMarkets, True)
        End If


    End Sub

    ''' <summary>
    ''' Adds the enabled markets of the current mode to the active view, skipping MarketIDs already
    ''' recorded, and then sets OK from the current selection. pblnSelected forces outright items to
    ''' be checked and, for strategies, re-marks every tree child from moCheckedMarkets.
    ''' </summary>
    Private Sub DisplayMarkets(ByVal poMarkets As IEnumerable(Of APIPlus.Market), Optional ByVal pblnSelected As Boolean = False)
        Dim lobjNode As System.Windows.Forms.TreeNode
        Dim lhashStrategyTypes As Hashtable
        Dim loNodes() As TreeNode
        Dim lobjMarket As APIPlus.Market

        If poMarkets IsNot Nothing Then
            moSyncCtl.EnterLock("frmMarketPicker::DisplayMarkets")
            Try
                If poMarkets IsNot Nothing Then

                    If mblnOutrights Then
                        For Each lobjMarket In poMarkets
                            If lobjMarket.Enabled AndAlso lobjMarket.StrategyType = 0 Then
                                If Not mhashOutrights.ContainsKey(lobjMarket.MarketID) Then
                                    Dim loMarketItem As New MarketItem(lobjMarket)
                                    ' An outright is checked when the call is the preselection
                                    ' pass or the market was preselected, so a preselected market
                                    ' is checked on the first pass already.
                                    If pblnSelected OrElse ((moCheckedMarkets IsNot Nothing) AndAlso _
                                        moCheckedMarkets.Contains(lobjMarket)) Then
                                        chkOutrights.Items.Add(loMarketItem, True)
                                    Else
                                        chkOutrights.Items.Add(loMarketItem)
                                    End If
                                    mhashOutrights.Add(lobjMarket.MarketID, lobjMarket)
                                End If
                            End If
                        Next
                    Else

                        lhashStrategyTypes = New Hashtable
                        For Each lobjMarket In poMarkets
                            If lobjMarket.Enabled Then
                                If lobjMarket.StrategyType <> 0 Then
                                    If Not mhashStrategies.ContainsKey(lobjMarket.MarketID) Then
                                        ' One parent node per strategy type, created on first
                                        ' sight within this call and looked up by the type's
                                        ' string.
                                        lobjNode = DirectCast(lhashStrategyTypes.Item(lobjMarket.StrategyType.ToString), System.Windows.Forms.TreeNode)
                                        If lobjNode Is Nothing Then
                                            lobjNode = New System.Windows.Forms.TreeNode(lobjMarket.Display.GetStrategyTypeDescription)
                                            lobjNode.Text = lobjMarket.StrategyType.ToString
                                            lobjNode.ImageIndex = 0
                                            lobjNode.SelectedImageIndex = 0
                                            lhashStrategyTypes.Add(lobjMarket.StrategyType.ToString, lobjNode)
                                        End If
                                        Dim loMarketItem As New MarketItem(lobjMarket)
                                        Dim loChild As TreeNode = lobjNode.Nodes.Add(lobjMarket.Display.ShortDescription)
                                        loChild.Tag = lobjMarket
                                        If Not lobjNode.IsExpanded Then
                                            lobjNode.Expand()
                                        End If
                                        mhashStrategies.Add(lobjMarket.MarketID, lobjMarket)
                                    End If
                                End If
                            End If
                        Next

                        ' When every market was already in the tree, as on the preselection pass,
                        ' the table is empty. ReDim with -1 then gives an empty array and nothing
                        ' new is added.
                        ReDim loNodes(lhashStrategyTypes.Count - 1)
                        lhashStrategyTypes.Values.CopyTo(loNodes, 0)
                        Array.Sort(loNodes, New TreeNodeComparer)
                        tvStrategies.Nodes.AddRange(loNodes)
                        ' Collapses all parents after adding, so the tree opens closed even though
                        ' each parent was expanded while children were added.
                        tvStrategies.CollapseAll()

                        ' Walks every child in the tree, not only the new ones, so a preselection
                        ' pass that added nothing still shows each preselected strategy as checked
                        ' with image 3 and all others unchecked with image 2.
                        If pblnSelected AndAlso moCheckedMarkets IsNot Nothing Then
                            ' Sets image and checked where appropriate
                            For Each loNode As TreeNode In tvStrategies.Nodes
                                For Each loChild As TreeNode In loNode.Nodes
                                    If moCheckedMarkets.Contains(TryCast(loChild.Tag, APIPlus.Market)) Then
                                        loChild.ImageIndex = 3
                                        loChild.SelectedImageIndex = 3
                                        loChild.Checked = True
                                    Else
                                        loChild.ImageIndex = 2
                                        loChild.SelectedImageIndex = 2
                                        loChild.Checked = False
                                    End If
                                Next
                            Next
                        End If


                    End If
                    If Me.GetSelectedMarkets.Count = 0 Then
                        bbOK.Enabled = False
                    Else
                        bbOK.Enabled = True
                    End If


                End If
            Catch loEx As Exception
                TraceException(TraceLevel.Error, loEx)
            Finally
                ' Released in Finally so a traced exception never leaves the lock held.
                moSyncCtl.ExitLock("frmMarketPicker::DisplayMarkets")
            End Try
        End If
    End Sub

    Private Sub bbOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbOK.Click
        mblnOK = True
        Me.Close()

    End Sub

    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        Me.Close()

    End Sub

    Private Sub frmMarketPicker_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' A blank title or description keeps the resource text; when the description is blank,
            ' the contract's own description is shown instead.
            If Trim(mstrTitle) <> "" Then
                Me.Text = mstrTitle
            End If
            If Trim(mstrDescription) = "" Then
                lblDescription.Text = moContract.Display.Description(True)
            Else
                lblDescription.Text = mstrDescription
            End If

            tvStrategies.Dock = DockStyle.Fill
            tvStrategies.BringToFront()

            ' Both views fill the same area, and only the one matching the mode is made visible by
            ' the radio handler.
            chkOutrights.Dock = DockStyle.Fill
            chkOutrights.BringToFront()

            ' Checking a radio button raises CheckedChanged, which performs the first market load
            ' for the starting mode.
            If mblnOutrights Then
                brbOutrights.Checked = True
            Else
                brbStrategies.Checked = True
            End If


        Catch loEx As Exception
            TraceException(TraceLevel.Error, loEx)
        End Try

    End Sub

    ''' <summary>
    ''' Handles both radio buttons but acts only for the one that became checked, since the other
    ''' raises the event while unchecking.
    ''' </summary>
    Private Sub brbOutrights_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles brbOutrights.CheckedChanged, brbStrategies.CheckedChanged
        Try
            If CType(sender, DALLEDEX.APIPlus.BetterRadioButton2).Checked Then
                If sender Is brbStrategies Then
                    mblnOutrights = False
                    tvStrategies.Visible = True
                    chkOutrights.Visible = False
                    If tvStrategies.Nodes.Count = 0 Then
                        ' The first visit to the strategy view attaches the strategy list; later
                        ' visits keep the existing tree and only recompute OK.
                        moMarketFilter = moContract.Markets
                    Else
                        ' The tree is already loaded; keep the user's checks as they are.
                        bbOK.Enabled = Me.GetSelectedMarkets.Count > 0
                        Exit Sub
                    End If
                Else
                    mblnOutrights = True
                    tvStrategies.Visible = False
                    chkOutrights.Visible = True
                    ' Outright items are loaded once; on later visits moMarketFilter keeps its
                    ' last list, and the MarketID table discards repeats if that list is
                    ' redisplayed.
                    If chkOutrights.Items.Count = 0 Then
                        moMarketFilter = moContract.OutrightMarkets
                    End If
                End If
                ' A list that finished loading before it was attached will not raise completion
                ' again, so the handler is called directly.
                If moMarketFilter.Complete Then
                    moMarketFilter_MarketListComplete(moMarketFilter)
                End If

            End If

        Catch loEx As Exception
            TraceException(TraceLevel.Error, loEx)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a parent's image in step with its state: 1 when expanded, 0 when collapsed.
    ''' </summary>
    Private Sub tvStrategies_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvStrategies.AfterExpand
        If e.Node.ImageIndex <> 1 Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End If
    End Sub

    Private Sub tvStrategies_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvStrategies.AfterCollapse
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 0
            e.Node.SelectedImageIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Shows image 3 for a checked child and 2 for an unchecked one, then enables OK only while at
    ''' least one strategy remains checked.
    ''' </summary>
    Private Sub tvStrategies_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvStrategies.AfterCheck
        If e.Node.Checked Then
            If e.Node.ImageIndex <> 3 Then
                e.Node.ImageIndex = 3
                e.Node.SelectedImageIndex = 3
            End If
        Else
            If e.Node.ImageIndex <> 2 Then
                e.Node.ImageIndex = 2
                e.Node.SelectedImageIndex = 2
            End If
        End If

        If Me.GetSelectedMarkets.Count = 0 Then
            bbOK.Enabled = False
        Else
            bbOK.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' A click on a child (it carries a market in Tag) toggles its check, which also raises
    ''' AfterCheck to update OK. A click on a parent toggles expansion instead.
    ''' </summary>
    Private Sub tvStrategies_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvStrategies.MouseUp
        Dim lobjNode As TreeNode

        lobjNode = tvStrategies.GetNodeAt(New Point(e.X, e.Y))
        If lobjNode IsNot Nothing Then
            If lobjNode.Tag IsNot Nothing Then
                If lobjNode.Checked Then
                    lobjNode.Checked = False
                    lobjNode.ImageIndex = 2
                    lobjNode.SelectedImageIndex = 2
                Else
                    lobjNode.Checked = True
                    lobjNode.ImageIndex = 3
                    lobjNode.SelectedImageIndex = 3
                End If
            Else
                If lobjNode.IsExpanded Then
                    lobjNode.Collapse()
                    lobjNode.ImageIndex = 0
                    lobjNode.SelectedImageIndex = 0

                Else
                    lobjNode.Expand()
                    lobjNode.ImageIndex = 1
                    lobjNode.SelectedImageIndex = 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before CheckedItems changes, so the count still includes the item being
    ''' toggled. For example, a count of 1 with NewValue Unchecked means the last check is being
    ''' removed, and OK is disabled.
    ''' </summary>
    Private Sub chkOutrights_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles chkOutrights.ItemCheck
        If Me.GetSelectedMarkets.Count = 1 AndAlso e.NewValue = CheckState.Unchecked Then
            bbOK.Enabled = False
        Else
            bbOK.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Collects the checked markets of the active view only. In the tree, only child nodes are
    ''' read, because parent nodes carry no market.
    ''' </summary>
    Private Function GetSelectedMarkets() As ArrayList
        Dim larrMarkets As New ArrayList
        Dim lobjMarketItem As MarketItem


        If mblnOutrights Then
            For Each lobjMarketItem In chkOutrights.CheckedItems
                larrMarkets.Add(lobjMarketItem.Market)
            Next
        Else
            For Each loNode As TreeNode In tvStrategies.Nodes
                For Each loChild As TreeNode In loNode.Nodes
                    If loChild.Checked Then
                        larrMarkets.Add(DirectCast(loChild.Tag, APIPlus.Market))
                    End If
                Next
            Next
        End If


        Return larrMarkets
    End Function

#End Region

#Region "Screen Text"
    ''' <summary>
    ''' Loads localized captions. Load later replaces the title and description label with caller or
    ''' contract text.
    ''' </summary>
    Protected Sub InitializeScreenText()
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
        bbOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
        lblDescription.Text = ResourceManager.GetResourceString(Me.GetType(), "Description")
        brbOutrights.Text = ResourceManager.GetResourceString(Me.GetType(), "Outrights")
        brbStrategies.Text = ResourceManager.GetResourceString(Me.GetType(), "Strategies")
        Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Market Picker")
    End Sub
#End Region

End Class
