' Binds a BetterCombo2 drop-down and a ListSearch so that both show the same account items from
' GlobalCore.AccountItems, keeps their selections in step, and reports the chosen account through
' AccountChanged. Init fills both lists. Typing, picks, focus changes, the list search and
' SelectAccount all route through UpdateAccountItem, which moves the selection in both controls
' and records the current item. RaiseAccountChanged either raises the event at once or restarts a
' one-second timer, so a burst of changes produces one notification. Core account-details,
' settings and theme handlers are attached in the first constructor and detached in Dispose, so
' Dispose must be called.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings

Public Class AccountComboController
    Implements IDisposable

    Private WithEvents moCombo As BetterCombo2
    Private WithEvents moListSearch As ListSearch
    ''' <summary>
    ''' Lower bound for the drop-down width that Init measures. The SizeChanged handler applies its
    ''' own fixed floor of 300 instead.
    ''' </summary>
    Private miMinDropDownWidth As Integer = 300
    ''' <summary>
    ''' When a typed prefix matches an item, ValidateInput sets DroppedDown to this value.
    ''' </summary>
    Private mblnAutoDrop As Boolean = True
    ''' <summary>
    ''' When True, ValidateInput discards keystrokes that match no item. A backspace near the start
    ''' then resets the text to the first item instead of clearing it.
    ''' </summary>
    Private mblnLimitToList As Boolean = True
    ''' <summary>
    ''' Receives focus from ClearSelection, so the combo text is not left highlighted after a
    ''' choice.
    ''' </summary>
    Private moForwardFocus As Control = Nothing
    ''' <summary>
    ''' Set by the form-based constructor; its Shown event clears the combo selection.
    ''' </summary>
    Private WithEvents moOwner As Form

    ''' <summary>
    ''' Current account item, compared by reference in UpdateAccountItem to decide whether anything
    ''' changed.
    ''' </summary>
    Private moAccountItem As AccountItem = Nothing
    ''' <summary>
    ''' Default passed to the last Init call. ValidateInput only raises on Enter or Escape while
    ''' this is set.
    ''' </summary>
    Private moDefaultAccountitem As AccountItem = Nothing
    ''' <summary>
    ''' Cached settings start as Undefined, so the first SettingsChanged notification always
    ''' rebuilds the lists.
    ''' </summary>
    Private meAccountDisplay As DefaultSettings.AccountDisplayType = DefaultSettings.AccountDisplayType.Undefined
    Private meAccountSearch As DefaultSettings.AccountSearchType = DefaultSettings.AccountSearchType.Undefined
    Private mblnExcludeGroupAccounts As Boolean = False
    Private mblnEnableAllAccounts As Boolean = False
    ''' <summary>
    ''' Sentinel "&lt;All&gt;" item, assigned only by the form-based constructor and used when
    ''' EnableAllAccounts is set.
    ''' </summary>
    Private ReadOnly AllAccounts As AccountItem
    ''' <summary>
    ''' One-shot debounce timer. RaiseAccountChanged restarts it, and its Tick raises the pending
    ''' account.
    ''' </summary>
    Private WithEvents moChangedTimer As New Timer
    ''' <summary>
    ''' Set from the combo's Disposed event so ClearSelection stops touching a destroyed control.
    ''' </summary>
    Private mblnComboDisposed As Boolean = False

    Public Event AccountChanged(account As Account)

    ''' <summary>
    ''' Collapses the combo's text selection and moves focus to moForwardFocus. It runs after each
    ''' AccountChanged raise and when the owner form is first shown.
    ''' </summary>
    Public Sub ClearSelection()
        Try
            If Not mblnDisposed AndAlso Not mblnComboDisposed Then
                moCombo.SelectionLength = 0
                If Not moForwardFocus Is Nothing Then
                    moForwardFocus.Focus()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing beyond storing the references when either control is Nothing; in that case no
    ''' handlers are attached. Sorted is True, so items are ordered by their ToString text and
    ''' Items(0) is the first in that order.
    ''' </summary>
    Public Sub New(combo As BetterCombo2, listsearch As ListSearch)
        moChangedTimer.Interval = 1000
        moChangedTimer.Enabled = False
        moCombo = combo
        moListSearch = listsearch
        If Not moCombo Is Nothing AndAlso Not moListSearch Is Nothing Then
            With moCombo
                .Items.Clear()
                .DropDownStyle = ComboBoxStyle.DropDown
                .Sorted = True
                .ApplyThemeToCombo()
            End With
            moListSearch.Config = Settings.SharedSettingsHost.Instance.AccountSearch
            If Not GlobalCore Is Nothing Then
                ' These subscriptions keep the controller reachable from GlobalCore and Theme
                ' until Dispose removes them.
                AddHandler GlobalCore.AccountDetails, New Core.AccountDetailsEventHandler(AddressOf OnCoreAccountDetails)
                AddHandler GlobalCore.Settings.SettingsChanged, New Settings.Settings.SettingsChangedEventHandler(AddressOf OnCoreSettingsChanged)
            End If
            AddHandler Theme.Instance.ThemeChanged, New Theme.ThemeChangedEventHandler(AddressOf OnThemeChanged)
        End If
    End Sub

    Public Sub New(accountcombosearch As AccountComboSearch, forwardfocus As Control)
        Me.New(accountcombosearch.Combo, accountcombosearch.Search)
        ' Calls FindForm twice, so moOwner is the form found from the form that contains the
        ' search control.
        moOwner = accountcombosearch.FindForm.FindForm
        moForwardFocus = forwardfocus
        ' Uses the Group type, so ExcludeGroupAccounts filtering in AccountDetails treats it like
        ' a group.
        AllAccounts = New AccountItem("<All>", "<All>", "<All>", "<All>", Account.AccountType.Group, False)
        moChangedTimer.Interval = 1000
        moChangedTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Builds the ListSearch entry for one account, keyed by AccountID and carrying the AccountItem
    ''' itself. Each flag of the global AccountSearch setting is tested on its own. A setting that
    ''' matches several flags therefore adds the same field more than once. Returns Nothing for a
    ''' Nothing item.
    ''' </summary>
    Private Function CreateListItem(accountitem As AccountItem) As ListItem

        Dim loItem As ListItem = Nothing
        If Not accountitem Is Nothing Then
            Dim loSearchStrings As New List(Of String)
            If (GlobalCore.Settings.GlobalSettings.AccountSearch And DefaultSettings.AccountSearchType.All) = DefaultSettings.AccountSearchType.All Then
                loSearchStrings.Add(accountitem.Name)
                loSearchStrings.Add(accountitem.Number)
                loSearchStrings.Add(accountitem.Description)
            End If
            If (GlobalCore.Settings.GlobalSettings.AccountSearch And DefaultSettings.AccountSearchType.NameAndNumber) = DefaultSettings.AccountSearchType.NameAndNumber Then
                loSearchStrings.Add(accountitem.Name)
                loSearchStrings.Add(accountitem.Number)
            End If
            If (GlobalCore.Settings.GlobalSettings.AccountSearch And DefaultSettings.AccountSearchType.Name) = DefaultSettings.AccountSearchType.Name Then
                loSearchStrings.Add(accountitem.Name)
            End If
            If (GlobalCore.Settings.GlobalSettings.AccountSearch And DefaultSettings.AccountSearchType.Number) = DefaultSettings.AccountSearchType.Number Then
                loSearchStrings.Add(accountitem.Number)
            End If
            If (GlobalCore.Settings.GlobalSettings.AccountSearch And DefaultSettings.AccountSearchType.Description) = DefaultSettings.AccountSearchType.Description Then
                loSearchStrings.Add(accountitem.Description)
            End If
            Dim lasSearchStrings As String() = loSearchStrings.ToArray
            loItem = New ListItem(accountitem.AccountID, accountitem, lasSearchStrings)
        End If
        Return loItem
    End Function

    ''' <summary>
    ''' Uses GlobalCore.Account as the default. If it is missing from AccountItems, the default is
    ''' Nothing and Init falls back to the first item.
    ''' </summary>
    Public Sub Init()
        Try
            Dim loAccount As Account = GlobalCore.Account
            Dim loAI As AccountItem = Nothing
            If Not loAccount Is Nothing Then
                GlobalCore.AccountItems.TryGetValue(loAccount.AccountID, loAI)
            End If
            Init(loAI)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Delegate Sub InitDelegate(defaultitem As AccountItem)
    ''' <summary>
    ''' Rebuilds both lists from GlobalCore.AccountItems, skipping groups when ExcludeGroupAccounts
    ''' is set. It then selects defaultitem if the combo holds it, otherwise the first item.
    ''' Exceptions are traced rather than thrown.
    ''' </summary>
    Public Sub Init(defaultitem As AccountItem)

        Try
            If Not disposedValue AndAlso Not GlobalCore Is Nothing AndAlso Not moCombo Is Nothing Then
                moDefaultAccountitem = defaultitem
                Dim liWidth As Integer = 0
                Dim loAccountItemToSelect As AccountItem = Nothing
                Dim lblnEnableAccountItemChangedEvents As Boolean = False
                With moCombo
                    .SuspendLayout()
                    .Items.Clear()
                    Try
                        ' Width pass: the widest item text plus 10 pixels, floored at
                        ' miMinDropDownWidth. For example, a widest text of 250 gives 260, which
                        ' becomes 300 with the default minimum. If measuring fails, 300 is used.
                        Using g As Graphics = moCombo.CreateGraphics
                            For Each loAccountItem As AccountItem In GlobalCore.AccountItems.Values
                                If ExcludeGroupAccounts AndAlso loAccountItem.Type = Account.AccountType.Group Then
                                    Continue For
                                End If
                                liWidth = Math.Max(liWidth, CInt(g.MeasureString(loAccountItem.ToString, moCombo.Font).Width + 10))
                            Next
                            .DropDownWidth = Math.Max(liWidth, miMinDropDownWidth)
                        End Using
                    Catch ex As Exception
                        .DropDownWidth = 300
                        TraceException(TraceLevel.Error, ex, "", "")
                    End Try
                    ' BeginUpdate and EndUpdate bracket the fill so the combo repaints once.
                    ' Finally guarantees EndUpdate even if an Add throws.
                    moCombo.BeginUpdate()
                    Try
                        If mblnEnableAllAccounts Then moCombo.Items.Add(AllAccounts)
                        'Account accounts
                        For Each loAccountItem As AccountItem In GlobalCore.AccountItems.Values
                            If ExcludeGroupAccounts AndAlso loAccountItem.Type = Account.AccountType.Group Then
                                Continue For
                            End If
                            moCombo.Items.Add(loAccountItem)
                        Next
                    Finally
                        moCombo.EndUpdate()
                    End Try
                    .ResumeLayout()
                    ' The flag set here is passed as forcerecent, not as the raise flag. A changed
                    ' SelectedItem still fires SelectedIndexChanged, whose handler schedules a
                    ' deferred AccountChanged.
                    If Not defaultitem Is Nothing AndAlso moCombo.Items.Contains(defaultitem) Then
                        loAccountItemToSelect = defaultitem
                        lblnEnableAccountItemChangedEvents = True
                    ElseIf moCombo.Items.Count > 0 Then
                        loAccountItemToSelect = moCombo.Items(0)
                    End If
                End With
                'now add the list items
                Dim loListItems As New List(Of ListItem)
                Dim loDefaultItem As ListItem = Nothing
                With moListSearch
                    ' Built from the combo's sorted Items, not from AccountItems, so the
                    ' ListSearch mirrors the combo exactly, including the "<All>" sentinel.
                    For Each loAccountItem As AccountItem In moCombo.Items
                        Dim loItem As ListItem = CreateListItem(loAccountItem)
                        loListItems.Add(loItem)
                        If loAccountItem Is defaultitem Then
                            loDefaultItem = loItem
                        End If
                    Next
                    .SetItems(loListItems)
                End With
                UpdateAccountItem(loAccountItemToSelect, lblnEnableAccountItemChangedEvents)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' mblnDisposed is set only on the disposing path, while disposedValue is set on every call.
    ''' Checks elsewhere use one flag or the other.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        Try
            If Not disposedValue Then
                If disposing Then
                    mblnDisposed = True
                    If Not GlobalCore Is Nothing Then
                        ' VB RemoveHandler matches a delegate by target and method, so a new
                        ' delegate removes the one added in the constructor.
                        RemoveHandler GlobalCore.AccountDetails, New Core.AccountDetailsEventHandler(AddressOf OnCoreAccountDetails)
                        RemoveHandler GlobalCore.Settings.SettingsChanged, New Settings.Settings.SettingsChangedEventHandler(AddressOf OnCoreSettingsChanged)
                    End If
                    RemoveHandler Theme.Instance.ThemeChanged, New Theme.ThemeChangedEventHandler(AddressOf OnThemeChanged)
                    If Not moChangedTimer Is Nothing Then
                        moChangedTimer.Dispose()
                    End If
                    If Not moCombo Is Nothing Then
                        ' Clearing a WithEvents field also unhooks the Handles-clause handlers
                        ' from the combo.
                        moCombo = Nothing
                    End If
                End If
            End If
            disposedValue = True
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Read by Init and by the account-details handlers. A change affects the existing list only
    ''' after the next Init.
    ''' </summary>
    Public Property ExcludeGroupAccounts As Boolean
        Set(value As Boolean)
            mblnExcludeGroupAccounts = value
        End Set
        Get
            Return mblnExcludeGroupAccounts
        End Get
    End Property


    ''' <summary>
    ''' Read by Init and both SelectAccount overloads. Set it before Init for the "&lt;All&gt;"
    ''' entry to appear.
    ''' </summary>
    Public Property EnableAllAccounts As Boolean
        Set(value As Boolean)
            mblnEnableAllAccounts = value
        End Set
        Get
            Return mblnEnableAllAccounts
        End Get
    End Property

    Public Property MinDropDownWidth As Integer
        Get
            Return miMinDropDownWidth
        End Get
        Set(value As Integer)
            miMinDropDownWidth = value
        End Set
    End Property

    Public Property AutoDrop As Boolean
        Get
            Return mblnAutoDrop
        End Get
        Set(value As Boolean)
            mblnAutoDrop = value
        End Set
    End Property

    Public Property LimitToList As Boolean
        Get
            Return mblnLimitToList
        End Get
        Set(value As Boolean)
            mblnLimitToList = value
        End Set
    End Property

    Private mblnDisposed As Boolean = False

    ''' <summary>
    ''' Succeeds only when the current item resolves to an Account and the combo text equals the
    ''' item text, ignoring case. Partially typed text therefore returns False. account is written
    ''' only on success, and the result tests the parameter itself, so a non-Nothing value passed in
    ''' yields True.
    ''' </summary>
    Public Function TryGetAccount(ByRef account As Account) As Boolean
        Try
            If Not disposedValue AndAlso Not GlobalCore Is Nothing AndAlso Not moCombo Is Nothing Then
                If Not moAccountItem Is Nothing Then
                    Dim loAccount As Account = Nothing
                    If moAccountItem.TryGetAccount(loAccount) AndAlso moAccountItem.ToString.ToUpper = moCombo.Text.ToUpper Then
                        account = loAccount
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return Not account Is Nothing
    End Function

    ''' <summary>
    ''' Replaces any item with the same AccountID. Exit For right after Remove stops the enumeration
    ''' before the modified collection is read again.
    ''' </summary>
    Private Sub AddAccount(accountitem As AccountItem)
        Try
            If Not accountitem Is Nothing AndAlso Not moCombo Is Nothing Then
                For Each item As AccountItem In moCombo.Items
                    If item.AccountID = accountitem.AccountID Then
                        moCombo.Items.Remove(item)
                        Exit For
                    End If
                Next
                moCombo.Items.Add(accountitem)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Predicts the text a keystroke would produce and, if an item starts with it (FindString
    ''' prefix match), selects that item and writes the text itself. Example: text "Ca" with no
    ''' selection plus "s" gives "Cas", which selects the first "Cas…" item, restores "Cas" and puts
    ''' the caret at the end. Enter and Escape skip prediction and raise AccountChanged immediately.
    ''' </summary>
    Private Sub ValidateInput(e As KeyPressEventArgs)
        Try
            If e.KeyChar <> ChrW(Keys.Enter) AndAlso e.KeyChar <> ChrW(Keys.Escape) Then
                Dim lsNewString As String = ""
                If e.KeyChar = ChrW(Keys.Back) Then
                    ' Backspace past position 1: with no selection the last character is dropped.
                    ' With a selection, text up to one character before SelectionStart is kept;
                    ' for example, start 3 keeps the first 2 characters.
                    If moCombo.SelectionStart > 1 Then
                        If moCombo.SelectionLength = 0 Then
                            lsNewString = moCombo.Text.Substring(0, moCombo.Text.Length - 1)
                        Else
                            lsNewString = moCombo.Text.Substring(0, Math.Max(moCombo.SelectionStart - 1, 0))
                        End If
                    Else
                        ' Backspace at the very start resets to the first sorted item and selects
                        ' it all, or clears the text when LimitToList is off or the list is empty.
                        If mblnLimitToList AndAlso moCombo.Items.Count > 0 Then
                            moCombo.Text = moCombo.Items(0).ToString
                            moCombo.SelectAll()
                            e.Handled = True
                        Else
                            moCombo.Text = ""
                            e.Handled = True
                        End If
                        Exit Sub
                    End If
                Else
                    If moCombo.SelectionLength = 0 Then
                        lsNewString = moCombo.Text & e.KeyChar
                    Else
                        lsNewString = moCombo.Text.Substring(0, moCombo.SelectionStart) & e.KeyChar
                    End If
                End If

                Dim liIndex As Integer = -1
                liIndex = moCombo.FindString(lsNewString)
                If liIndex > -1 Then
                    moCombo.DroppedDown = mblnAutoDrop
                    'allow the moCombo to be updated
                    Dim AI As AccountItem = moCombo.Items(liIndex)
                    ' Selecting the item replaces the combo text with the item's full text, so the
                    ' typed text is written back afterwards.
                    UpdateAccountItem(AI, True)
                    moCombo.Text = lsNewString
                    moCombo.SelectionStart = moCombo.Text.Length
                    e.Handled = True
                Else
                    ' An unmatched key is swallowed under LimitToList; otherwise it reaches the
                    ' combo as normal text.
                    e.Handled = mblnLimitToList
                End If
            Else
                If Not moDefaultAccountitem Is Nothing AndAlso Not moAccountItem Is Nothing Then
                    RaiseAccountChanged(moAccountItem, True)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Makes accountitem current in the combo and the ListSearch, then records it. forcerecent is
    ''' passed through to SetSelectedItem. allowraiseupdate and immediate control notification.
    ''' Setting SelectedItem re-enters this method through SelectedIndexChanged with raising
    ''' allowed, so any real change of combo selection schedules AccountChanged even when the outer
    ''' call passes False.
    ''' </summary>
    Private Sub UpdateAccountItem(accountitem As AccountItem, forcerecent As Boolean, Optional allowraiseupdate As Boolean = False, Optional immediate As Boolean = False)
        Try
            If Not accountitem Is Nothing Then
                Dim loOldAccountItem As AccountItem = CType(moCombo.SelectedItem, AccountItem)
                If loOldAccountItem Is accountitem Then

                Else
                    moCombo.SelectedItem = accountitem
                End If
                If Not moListSearch Is Nothing Then
                    Dim loListItem As ListItem = Nothing
                    ' Linear scan; the ListSearch match uses Equals, while the combo and
                    ' moAccountItem checks use reference identity.
                    For Each litem As ListItem In moListSearch
                        Dim loAI As AccountItem = TryCast(litem.Item, AccountItem)
                        If Not loAI Is Nothing Then
                            If loAI.Equals(accountitem) Then
                                If moListSearch.SelectedItem Is litem Then

                                Else
                                    moListSearch.SetSelectedItem(litem, forcerecent)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' The re-entrant call may already have stored this item, in which case this call
                ' raises nothing.
                If Not accountitem Is moAccountItem Then
                    moAccountItem = accountitem
                    If allowraiseupdate Then
                        RaiseAccountChanged(moAccountItem, immediate)
                    End If
                End If
            Else
                System.Diagnostics.Trace.WriteLine("AccountComboController::UpdateAccountItem AI is Nothing")
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Account awaiting the timer; each call overwrites it, so the latest one wins.
    ''' </summary>
    Private moRaiseAccount As Account
    ''' <summary>
    ''' Resolves the item through GlobalCore.Accounts by AccountID and stops any pending tick. It
    ''' then either raises at once or restarts the timer. Example: calls 400 ms apart produce one
    ''' event, 1000 ms after the second call. An immediate call cancels a pending deferred one.
    ''' </summary>
    Private Sub RaiseAccountChanged(poAccountItem As AccountItem, Optional pbImmediate As Boolean = False)
        If Not mblnDisposed AndAlso Not poAccountItem Is Nothing Then
            moRaiseAccount = GlobalCore.Accounts(poAccountItem.AccountID)
            moChangedTimer.Enabled = False
            moChangedTimer.Interval = 1000
            If pbImmediate Then
                If Not moRaiseAccount Is Nothing Then
                    RaiseEvent AccountChanged(moRaiseAccount)
                    ClearSelection()
                End If
            Else
                moChangedTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disabling the timer makes it one-shot. Here the selection is cleared before raising, the
    ''' reverse of the immediate path.
    ''' </summary>
    Private Sub moChangedTimer_Tick(sender As Object, e As EventArgs) Handles moChangedTimer.Tick
        If Not mblnDisposed Then
            moChangedTimer.Enabled = False
            moChangedTimer.Interval = 1000
            If Not moRaiseAccount Is Nothing Then
                ClearSelection()
                RaiseEvent AccountChanged(moRaiseAccount)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An unknown ID selects the sentinel when EnableAllAccounts is set, otherwise the first item
    ''' with forcerecent False. An item that is already current is left alone.
    ''' </summary>
    Public Sub SelectAccount(psAccountID As String)
        Dim loAccountItem As AccountItem = Nothing
        GlobalCore.AccountItems.TryGetValue(psAccountID, loAccountItem)
        If loAccountItem Is Nothing AndAlso mblnEnableAllAccounts Then
            loAccountItem = AllAccounts
        End If
        If Not loAccountItem Is Nothing Then
            If moAccountItem Is loAccountItem Then

            Else
                UpdateAccountItem(loAccountItem, True)
            End If
        ElseIf Not moCombo Is Nothing AndAlso moCombo.Items.Count > 0 Then
            UpdateAccountItem(moCombo.Items(0), False)
        End If
    End Sub

    ''' <summary>
    ''' Needs a non-empty combo. The lookup and selection run under the host read lock, which
    ''' Finally always releases. A Nothing or unknown account selects the sentinel when enabled,
    ''' otherwise the first item.
    ''' </summary>
    Public Sub SelectAccount(poAccount As Account)
        Try
            If Not disposedValue AndAlso Not moCombo Is Nothing AndAlso moCombo.Items.Count > 0 Then
                GlobalCore.Host.EnterReadLock("AccountComboController::SelectAccount", -1)
                Try
                    Dim loAccountItem As AccountItem = Nothing
                    If Not poAccount Is Nothing Then
                        GlobalCore.AccountItems.TryGetValue(poAccount.AccountID, loAccountItem)
                    End If
                    If loAccountItem Is Nothing AndAlso mblnEnableAllAccounts Then
                        loAccountItem = AllAccounts
                    End If
                    If Not loAccountItem Is Nothing Then
                        If moAccountItem Is loAccountItem Then

                        Else
                            UpdateAccountItem(loAccountItem, True)
                        End If
                    Else
                        UpdateAccountItem(moCombo.Items(0), False)
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    GlobalCore.Host.ExitLock("AccountComboController::SelectAccount")
                End Try
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Carries only the ID and Deleted flag across to the UI thread.
    ''' </summary>
    Public Delegate Sub OnAccountDetailsDelegate(accountid As String, deleted As Boolean)
    ''' <summary>
    ''' May run off the UI thread, so it copies the needed values and marshals to the combo through
    ''' GUIInvoke. It requires a created handle and skips groups when they are excluded.
    ''' </summary>
    Private Sub OnCoreAccountDetails(poAccount As Account)
        Try
            If Not mblnDisposed AndAlso Not moCombo Is Nothing AndAlso moCombo.IsHandleCreated AndAlso Not poAccount Is Nothing AndAlso (Not ExcludeGroupAccounts OrElse Not poAccount.Type = Account.AccountType.Group) Then
                Dim accountid As String = poAccount.AccountID
                Dim deleted As Boolean = poAccount.Deleted
                GUIInvoke(moCombo, New OnAccountDetailsDelegate(AddressOf AccountDetails), New Object() {accountid, deleted}, False)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Re-applies the theme to the combo whenever the global theme changes.
    ''' </summary>
    Private Sub OnThemeChanged(sendsender As Object, e As EventArgs)
        If Not moCombo Is Nothing Then
            moCombo.ApplyThemeToCombo()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds through Init on the combo's thread only when the display or search setting differs
    ''' from the cached value. The current item is passed as default, so the selection survives when
    ''' it is still listed.
    ''' </summary>
    Private Sub OnCoreSettingsChanged(SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)
        Try
            If Not moCombo Is Nothing Then
                If meAccountDisplay <> DefaultSettings.AccountDisplayType.Undefined AndAlso meAccountDisplay = GlobalCore.Settings.GlobalSettings.AccountDisplay AndAlso meAccountSearch <> DefaultSettings.AccountSearchType.Undefined AndAlso meAccountSearch = GlobalCore.Settings.GlobalSettings.AccountSearch Then

                Else
                    meAccountDisplay = GlobalCore.Settings.GlobalSettings.AccountDisplay
                    meAccountSearch = GlobalCore.Settings.GlobalSettings.AccountSearch
                    GUIInvoke(moCombo, New InitDelegate(AddressOf Init), New Object() {moAccountItem}, False)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a newly known, non-deleted account to both the combo and the ListSearch. The sorted
    ''' combo places it by text. Items already present, and deleted accounts, are left unchanged
    ''' here.
    ''' </summary>
    Private Sub AccountDetails(accountid As String, deleted As Boolean)
        Try
            If Not disposedValue AndAlso Not GlobalCore Is Nothing AndAlso Not moCombo Is Nothing Then
                Dim loAI As AccountItem = Nothing
                GlobalCore.AccountItems.TryGetValue(accountid, loAI)
                If Not loAI Is Nothing AndAlso (Not ExcludeGroupAccounts OrElse Not loAI.Type = Account.AccountType.Group) Then
                    If Not deleted AndAlso Not moCombo.Items.Contains(loAI) Then
                        moLastAdd = loAI
                        moCombo.Items.Add(loAI)
                        moListSearch.Add(CreateListItem(loAI))
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Records the item most recently appended by AccountDetails.
    ''' </summary>
    Private moLastAdd As AccountItem = Nothing
    ''' <summary>
    ''' Any selection change, including programmatic ones, schedules a deferred AccountChanged. A
    ''' Nothing selection, such as after Items.Clear, is only traced by UpdateAccountItem.
    ''' </summary>
    Private Sub moCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles moCombo.SelectedIndexChanged
        Dim AI As AccountItem = moCombo.SelectedItem
        UpdateAccountItem(AI, True, True)

    End Sub

    ''' <summary>
    ''' A user pick: the text is set to the full item text and immediate is True. AccountChanged is
    ''' raised at once unless the item is already moAccountItem.
    ''' </summary>
    Private Sub moCombo_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles moCombo.SelectionChangeCommitted
        Try
            Dim AI As AccountItem = moCombo.SelectedItem
            moCombo.Text = AI.ToString
            UpdateAccountItem(AI, True, True, True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Selects all the text so typing replaces it, first activating the owning form if it is not
    ''' active. Skipped while the application is closing.
    ''' </summary>
    Private Sub moCombo_GotFocus(sender As Object, e As EventArgs) Handles moCombo.GotFocus
        If GlobalCore.IsClosing Then
            Exit Sub
        End If
        Try
            If moCombo.SelectedText <> moCombo.Text Then
                Dim loform As Form = moCombo.FindForm
                If Not loform Is Nothing Then
                    If Not loform Is Form.ActiveForm Then
                        loform.Activate()
                    End If
                End If
                moCombo.SelectAll()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the drop-down at least as wide as the combo, with a floor of 300.
    ''' </summary>
    Private Sub moCombo_SizeChanged(sender As Object, e As EventArgs) Handles moCombo.SizeChanged
        If Not mblnDisposed Then
            moCombo.DropDownWidth = Math.Max(300, moCombo.Width)
        End If
    End Sub

    Private Sub moCombo_KeyPress(sender As Object, e As KeyPressEventArgs) Handles moCombo.KeyPress
        ValidateInput(e)
    End Sub

    ''' <summary>
    ''' Selecting all on mouse up lets the next keystroke replace the whole text.
    ''' </summary>
    Private Sub moCombo_MouseUp(sender As Object, e As MouseEventArgs) Handles moCombo.MouseUp
        Try
            moCombo.SelectAll()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Passing the current item re-selects it in the combo and the ListSearch if either has
    ''' drifted. Because moAccountItem is already current, no AccountChanged is raised by this path.
    ''' </summary>
    Private Sub moCombo_DropDownClosed(sender As Object, e As EventArgs) Handles moCombo.DropDownClosed
        Try
            UpdateAccountItem(moAccountItem, False, True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same re-assertion of the current item when focus leaves the combo.
    ''' </summary>
    Private Sub moCombo_Leave(sender As Object, e As EventArgs) Handles moCombo.Leave
        Try
            UpdateAccountItem(moAccountItem, False, True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same re-assertion, skipped while the application is closing.
    ''' </summary>
    Private Sub moCombo_LostFocus(sender As Object, e As EventArgs) Handles moCombo.LostFocus
        If GlobalCore.IsClosing Then
            Exit Sub
        End If
        Try
            UpdateAccountItem(moAccountItem, False, True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same re-assertion after validation completes.
    ''' </summary>
    Private Sub moCombo_Validated(sender As Object, e As EventArgs) Handles moCombo.Validated
        Try
            UpdateAccountItem(moAccountItem, False, True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps the ListSearch choice back to the combo item by reference. Changing the combo selection
    ''' then schedules the deferred event through SelectedIndexChanged.
    ''' </summary>
    Private Sub moListSearch_SelectedItemChanged(sender As Object, e As EventArgs) Handles moListSearch.SelectedItemChanged
        If Not moListSearch.SelectedItem Is Nothing Then
            For Each loAI As AccountItem In moCombo.Items
                If loAI Is moListSearch.SelectedItem.Item Then
                    UpdateAccountItem(loAI, False)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears the highlighted combo text and moves focus once the owner form first appears.
    ''' </summary>
    Private Sub moOwner_Shown(sender As Object, e As EventArgs) Handles moOwner.Shown
        ClearSelection()
    End Sub

    ''' <summary>
    ''' Only sets the flag; the moCombo reference is kept until Dispose.
    ''' </summary>
    Private Sub moCombo_Disposed(sender As Object, e As EventArgs) Handles moCombo.Disposed
        mblnComboDisposed = True
    End Sub

    ' To detect redundant calls
    Private disposedValue As Boolean

#Region "IDisposable Support"

#End Region

End Class
