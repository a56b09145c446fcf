Imports System.Xml
Imports DALLEDEX.APIPlus

Namespace AccountActivity
    ''' <summary>
    ''' The account activity window's list: the orders, fills, messages and spreader messages the
    ''' AccountActivity model records, newest first, for one account (or every account, or the
    ''' account selected in the program when ShowSelectedAccount is on) and one kind of activity.
    ''' </summary>
    Partial Public Class AccountActivityGrid
        Inherits ctlCoreBase

        ''' <summary>What the account activity window lists: everything, or one kind of activity.</summary>
        Public Enum ActivityViewType
            Undefined = 0
            All = 1
            Orders = 2
            Fills = 3
            Messages = 4
            Spreader = 5
        End Enum

        ''' <summary>Raised with the text that describes what is shown (the window takes it as its title).</summary>
        Public Event ViewDescription(ByVal pstrDescription As String)

        ''' <summary>The grid's data indexes: the slots of AccountActivityItem.ToArray.</summary>
        Private Enum ActivityDataIndex
            Time = 0
            Item = 1
            Status = 2
            Activity = 3
            Important = 4
            SubmitTime = 5
            BuySell = 6
            Change = 7
            WorkingVolume = 8
            TotalFillVolume = 9
            FillVolume = 10
            Fill = 11
            Fills = 12
            CurrentVolume = 13
            OrderType = 14
            Exchange = 15
            Market = 16
            TradeDate = 17
            Firm = 18
            User = 19
            Account = 20
            AccountNumber = 21
        End Enum

        Private WithEvents pgActivity As T4Grid.T4Grid
        Private WithEvents moActivity As AccountActivity
        Private moAccount As Account
        Private meActivityView As ActivityViewType = ActivityViewType.All
        Private mblnShowSelectedAccount As Boolean = True
        Private mblnMyAcct As Boolean

        Public Sub New()
            MyBase.New()
            pgActivity = New T4Grid.T4Grid()
            pgActivity.Dock = DockStyle.Fill
            pgActivity.Name = "pgActivity"
            ' Rows go in at once, so an order's new state finds the row of its last one.
            pgActivity.AsyncMode = T4Grid.AsyncMode.Disabled
            Controls.Add(pgActivity)
            CreateColumns()
            ' The model exists only in the running program (it listens to the core's accounts).
            If GlobalCore IsNot Nothing Then
                ' It starts from what the accounts already hold, then follows their events.
                Dim loActivity As New AccountActivity()
                loActivity.AddExistingActivity()
                moActivity = loActivity
                If mblnShowSelectedAccount Then moAccount = GlobalCore.Account
                ThemeController.ApplyThemeToGrid(pgActivity)
                RefreshRows()
            End If
        End Sub

#Region " Properties "

        ''' <summary>The account whose activity is listed; Nothing lists every account.</summary>
        Public Property Account As Account
            Get
                Return moAccount
            End Get
            Set(value As Account)
                moAccount = value
                RefreshRows()
            End Set
        End Property

        Public Property ActivityView As ActivityViewType
            Get
                Return meActivityView
            End Get
            Set(value As ActivityViewType)
                If value = ActivityViewType.Undefined Then value = ActivityViewType.All
                meActivityView = value
                RefreshRows()
            End Set
        End Property

        ''' <summary>True: the list follows the account selected in the program.</summary>
        Public Property ShowSelectedAccount As Boolean
            Get
                Return mblnShowSelectedAccount
            End Get
            Set(value As Boolean)
                mblnShowSelectedAccount = value
                If value AndAlso GlobalCore IsNot Nothing Then Account = GlobalCore.Account
            End Set
        End Property

        ''' <summary>True: only the orders and fills of orders the logged-in user submitted.</summary>
        Public Property MyAcct As Boolean
            Get
                Return mblnMyAcct
            End Get
            Set(value As Boolean)
                mblnMyAcct = value
                RefreshRows()
            End Set
        End Property

#End Region

#Region " Settings "

        Public Sub SaveSettings(ByVal poNode As XmlNode, ByVal pblnMinimum As Boolean)
            If poNode Is Nothing Then Exit Sub
            XMLUtil.SaveAttribute(poNode, "ActivityView", CInt(meActivityView))
            XMLUtil.SaveAttribute(poNode, "MyAcct", mblnMyAcct)
        End Sub

        Public Sub LoadSettings(ByVal poNode As XmlNode)
            If poNode Is Nothing Then Exit Sub
            Dim liView As Integer
            If Integer.TryParse(XMLUtil.GetAttribute(poNode, "ActivityView", CInt(ActivityViewType.All).ToString()), liView) Then
                meActivityView = If([Enum].IsDefined(GetType(ActivityViewType), liView) AndAlso liView <> ActivityViewType.Undefined, CType(liView, ActivityViewType), ActivityViewType.All)
            End If
            Dim lbMyAcct As Boolean
            If Boolean.TryParse(XMLUtil.GetAttribute(poNode, "MyAcct", "False"), lbMyAcct) Then mblnMyAcct = lbMyAcct
            RefreshRows()
        End Sub

#End Region

#Region " Rows "

        Private Sub CreateColumns()
            AddColumn(ActivityDataIndex.Time, "Time", 80)
            AddColumn(ActivityDataIndex.Status, "Status", 90)
            AddColumn(ActivityDataIndex.Activity, "Activity", 420)
            AddColumn(ActivityDataIndex.Account, "Account", 90)
            AddColumn(ActivityDataIndex.User, "User", 80)
            pgActivity.SetFindDataIndex(ActivityDataIndex.Item)
        End Sub

        Private Sub AddColumn(ByVal peIndex As ActivityDataIndex, ByVal psCaption As String, ByVal piWidth As Integer)
            Dim loColumn As T4Grid.GridColumn = pgActivity.AddColumn(peIndex.ToString(), ResourceManager.GetResourceString(Me.GetType(), psCaption))
            loColumn.DataIndex = peIndex
            loColumn.Width = piWidth
        End Sub

        ''' <summary>True when the item belongs in the list as the view, account and user filters stand.</summary>
        Friend Function IsShown(ByVal poItem As AccountActivity.AccountActivityItem) As Boolean
            If poItem Is Nothing Then Return False
            Select Case meActivityView
                Case ActivityViewType.Orders : If poItem.ActivityType <> AccountActivityType.Order Then Return False
                Case ActivityViewType.Fills : If poItem.ActivityType <> AccountActivityType.Fill Then Return False
                Case ActivityViewType.Messages : If poItem.ActivityType <> AccountActivityType.Message Then Return False
                Case ActivityViewType.Spreader : If poItem.ActivityType <> AccountActivityType.Spreader Then Return False
            End Select
            ' Messages carry no order and are shown whatever the account.
            If poItem.Order IsNot Nothing Then
                If moAccount IsNot Nothing AndAlso (poItem.Order.Account Is Nothing OrElse poItem.Order.Account.AccountID <> moAccount.AccountID) Then Return False
                If mblnMyAcct AndAlso GlobalCore IsNot Nothing AndAlso poItem.Order.Username <> GlobalCore.Host.UserData.Username Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' An order has one row, its latest state: the row of an earlier item of the same order, or
        ''' Nothing. Fills and messages each keep their own row.
        ''' </summary>
        Private Function FindOrderRow(ByVal poItem As AccountActivity.AccountActivityItem) As T4Grid.GridRow
            If poItem.ActivityType <> AccountActivityType.Order OrElse poItem.Order Is Nothing Then Return Nothing
            For Each loRow As T4Grid.GridRow In pgActivity.Rows
                Dim loItem As AccountActivity.AccountActivityItem = TryCast(loRow(ActivityDataIndex.Item), AccountActivity.AccountActivityItem)
                If loItem IsNot Nothing AndAlso loItem.ActivityType = AccountActivityType.Order AndAlso loItem.Order.UniqueID = poItem.Order.UniqueID Then Return loRow
            Next
            Return Nothing
        End Function

        ''' <summary>Rebuilds the list from the model's items and tells the window what it shows.</summary>
        Private Sub RefreshRows()
            If moActivity IsNot Nothing Then
                pgActivity.BeginUpdate()
                Try
                    pgActivity.ClearRows()
                    Dim loItems As New List(Of AccountActivity.AccountActivityItem)
                    loItems.AddRange(moActivity.GetOrderItems())
                    loItems.AddRange(moActivity.GetFillItems())
                    loItems.AddRange(moActivity.GetMessageItems())
                    loItems.AddRange(moActivity.GetSpreaderItems())
                    ' Newest first: the later time (or, without times, the later sequence) on top.
                    ' An order's items of the same time go by their sequence, so its first item is its latest state.
                    loItems.Sort(Function(a, b) If(b.SeqTime.CompareTo(a.SeqTime) <> 0, b.SeqTime.CompareTo(a.SeqTime), b.SeqTime.SeqID.CompareTo(a.SeqTime.SeqID)))
                    Dim loListed As New HashSet(Of String)
                    For Each loItem In loItems
                        If Not IsShown(loItem) Then Continue For
                        ' An order's later items come first: the rest of its items are left out.
                        If loItem.ActivityType = AccountActivityType.Order AndAlso loItem.Order IsNot Nothing AndAlso Not loListed.Add(loItem.Order.UniqueID) Then Continue For
                        pgActivity.AddRow(loItem.ToArray())
                    Next
                Finally
                    pgActivity.EndUpdate()
                End Try
            End If
            RaiseEvent ViewDescription(GetViewDescription())
        End Sub

        Friend Function GetViewDescription() As String
            Dim lsText As String = ResourceManager.GetResourceString(GetType(AccountActivityGrid), "Account Activity")
            If meActivityView <> ActivityViewType.All Then lsText &= " - " & ResourceManager.GetResourceString(GetType(AccountActivityGrid), meActivityView.ToString())
            If moAccount IsNot Nothing Then lsText &= " - " & moAccount.AccountNumber
            Return lsText
        End Function

        Private Sub AddItems(ByVal poItems As IEnumerable)
            GUIInvoke(Me, Sub()
                              For Each loItem As AccountActivity.AccountActivityItem In poItems
                                  If Not IsShown(loItem) Then Continue For
                                  Dim loOld As T4Grid.GridRow = FindOrderRow(loItem)
                                  If loOld IsNot Nothing Then pgActivity.RemoveRow(loOld)
                                  pgActivity.AddRow(loItem.ToArray())
                              Next
                          End Sub)
        End Sub

        Private Sub RemoveItems(ByVal poItems As IEnumerable)
            GUIInvoke(Me, Sub()
                              For Each loItem As AccountActivity.AccountActivityItem In poItems
                                  Dim loRow As T4Grid.GridRow = pgActivity.FindRow(loItem)
                                  If loRow IsNot Nothing Then pgActivity.RemoveRow(loRow)
                              Next
                          End Sub)
        End Sub

        Private Sub moActivity_OrderItemsAdd(poActivityUpdates As ArrayList) Handles moActivity.OrderItemsAdd
            AddItems(poActivityUpdates.ToArray())
        End Sub

        Private Sub moActivity_ItemAdd(poActivityItem As AccountActivity.AccountActivityItem) Handles moActivity.OrderItemAdd, moActivity.FillItemAdd, moActivity.MessageItemAdd, moActivity.SpreaderItemAdd
            AddItems({poActivityItem})
        End Sub

        Private Sub moActivity_ItemsRemove(poActivityUpdates As ArrayList) Handles moActivity.OrderItemsRemove, moActivity.FillItemsRemove, moActivity.MessageItemsRemove, moActivity.SpreaderItemsRemove
            RemoveItems(poActivityUpdates.ToArray())
        End Sub

        Private Sub moActivity_ActivityCleared() Handles moActivity.ActivityCleared
            GUIInvoke(Me, Sub() pgActivity.ClearRows())
        End Sub

#End Region

#Region " Core events "

        Protected Overrides Sub OnCoreAccountChanged()
            MyBase.OnCoreAccountChanged()
            If mblnShowSelectedAccount AndAlso GlobalCore IsNot Nothing Then
                GUIInvoke(Me, Sub() Account = GlobalCore.Account)
            End If
        End Sub

        Protected Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
            MyBase.OnThemeChanged(sender, e)
            ThemeController.ApplyThemeToGrid(pgActivity)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso moActivity IsNot Nothing Then
                moActivity.Dispose()
                moActivity = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class
End Namespace
