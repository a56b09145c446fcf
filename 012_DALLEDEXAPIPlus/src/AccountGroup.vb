Imports System.Xml

''' <summary>
''' An account of type Group: a named set of real accounts (its GroupMembers) traded together.
''' Made locally (AccountList.CreateNewGroup, a firm's group, or settings via LoadGroup) and never
''' sent by the server. Money values are the sums over the members; status, mode and firm are the
''' first member's; the group's own settings are its name, description, enabled flag, clip size,
''' sell-reverse flag and deleted flag, saved with SaveGroup.
''' </summary>
Public Class AccountGroup
    Inherits Account

    ''' <summary>How a member takes part in the group's orders.</summary>
    Public Enum MemberType
        ''' <summary>
        ''' The members have explicit numbers starting at 0, so Normal is the enum's default value.
        ''' </summary>
        Normal = 0
        Electronic = 1
        Both = 2
        ElectronicOnly = 3
        PitOnly = 4
    End Enum

    ''' <summary>
    ''' Fixed by the constructor; SaveGroup writes it as "ID" but LoadGroup does not read it back.
    ''' </summary>
    Private ReadOnly msAccountID As String
    ''' <summary>
    ''' The group's number (AccountNumber), settable only through LoadGroup; msDescription is its
    ''' name (AccountName).
    ''' </summary>
    Private msAccount As String
    Private msDescription As String
    ''' <summary>
    ''' A new group starts enabled, and LoadGroup falls back to the same value when "E" is missing.
    ''' </summary>
    Private menEnabled As AccountEnabled = AccountEnabled.Enabled
    Private mbDeleted As Boolean
    Private miMaxClipSize As Integer
    Private mbSellReverse As Boolean
    ''' <summary>
    ''' UTC ticks of the last Changed run outside a batch, exposed as LastUpdate; 0 until the first
    ''' one.
    ''' </summary>
    Private mlLastUpdate As Long
    ''' <summary>
    ''' Nesting depth of BeginUpdate calls; Changed does nothing while it is above zero.
    ''' </summary>
    Private miUpdating As Integer
    ''' <summary>
    ''' One instance for the group's whole life, handed out by RiskDetails.
    ''' </summary>
    Private ReadOnly moRiskDetails As New RiskDetails
    ''' <summary>
    ''' WithEvents binds the Handles methods below to whatever list is assigned here, so member
    ''' detail and position events reach the group.
    ''' </summary>
    Private WithEvents moMembers As GroupMemberList

    Friend Sub New(ByVal poHost As Host, ByVal psAccountID As String, ByVal psAccount As String, ByVal psDescription As String)
        ' The base is told this is a Group account; moPositions, assigned below, is the base
        ' class's field, and Changed relies on it being a PositionListGroup.
        MyBase.New(poHost, AccountType.Group)
        msAccountID = psAccountID
        msAccount = psAccount
        msDescription = psDescription
        moMembers = New GroupMemberList(Me)
        moPositions = New PositionListGroup(poHost, Me)
    End Sub

    Public ReadOnly Property GroupMembers As GroupMemberList
        Get
            Return moMembers
        End Get
    End Property

    Public ReadOnly Property SellReverse As Boolean
        Get
            Return mbSellReverse
        End Get
    End Property

    ''' <summary>
    ''' Each setter stores the value and calls Changed, which outside a batch rebuilds positions and
    ''' raises a details event.
    ''' </summary>
    Public Sub SetDescription(ByVal psDescription As String)
        msDescription = psDescription
        Changed()
    End Sub

    Public Sub SetEnabled(ByVal penEnabled As AccountEnabled)
        menEnabled = penEnabled
        Changed()
    End Sub

    Public Sub SetMaxClipSize(ByVal piMaxClipSize As Integer)
        miMaxClipSize = piMaxClipSize
        Changed()
    End Sub

    Public Sub SetSellReverse(ByVal pbSellReverse As Boolean)
        mbSellReverse = pbSellReverse
        Changed()
    End Sub

    Public Sub SetDeleted(ByVal pbDeleted As Boolean)
        mbDeleted = pbDeleted
        Changed()
    End Sub

    ''' <summary>True when any member limits this market's contract with a contract filter.</summary>
    Public Function HasContractFiltersFor(ByVal poMarket As Market) As Boolean
        For Each loMember As GroupMember In moMembers
            ' The Count check comes first, so IsInFilter is only asked of members that have
            ' contracts; the first match returns True.
            If loMember.Contracts.Count > 0 AndAlso loMember.Contracts.IsInFilter(poMarket) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Many members are about to be added: positions are rebuilt once, at EndUpdate.</summary>
    Public Sub BeginUpdate()
        ' Calls nest: two BeginUpdate calls need two EndUpdate calls before Changed runs.
        miUpdating += 1
    End Sub

    Public Sub EndUpdate()
        ' The counter never goes below zero, but an unmatched EndUpdate still calls Changed,
        ' because the count is then 0.
        If miUpdating > 0 Then miUpdating -= 1
        If miUpdating = 0 Then Changed()
    End Sub

    ''' <summary>Positions follow the members' markets; details are raised once the group is complete.</summary>
    Private Sub Changed()
        ' Inside a batch nothing is recorded, not even the update time; EndUpdate's final Changed
        ' covers every change made in between.
        If miUpdating > 0 Then Return
        mlLastUpdate = DateTime.UtcNow.Ticks
        DirectCast(moPositions, PositionListGroup).Init()
        ' Which event is raised depends on the base class's Complete flag: a group not yet
        ' complete raises account complete, otherwise account details.
        If Not Complete Then
            RaiseAccountComplete()
        Else
            RaiseAccountDetails()
        End If
    End Sub

    Private Sub moMembers_AccountDetails(ByVal poAccount As Account) Handles moMembers.AccountDetails
        ' A member's account detail change can alter the group's sums, status or markets, so the
        ' full Changed path runs.
        Changed()
    End Sub

    Private Sub moMembers_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moMembers.PositionUpdate
        ' A position change only rebuilds positions: no event and no new LastUpdate; during a
        ' batch it waits for EndUpdate.
        If miUpdating = 0 Then DirectCast(moPositions, PositionListGroup).Init()
    End Sub

#Region " Settings "

    ''' <summary>
    ''' Reads a "Gp" node written by SaveGroup: attributes A (name), D (description), E (enabled),
    ''' C (clip size), SR (sell reverse), X (deleted), and an "M" child per member (ID plus the
    ''' member's own attributes). Members whose account is not known are left out.
    ''' </summary>
    Friend Sub LoadGroup(ByVal poNode As XmlNode)
        ' All members are added in one batch, so positions are rebuilt once; Finally restores the
        ' counter even when parsing throws, and the exception still propagates.
        BeginUpdate()
        Try
            msAccount = XMLUtil.GetAttribute(poNode, "A", "")
            msDescription = XMLUtil.GetAttribute(poNode, "D", "")
            ' "E" is stored as the enum's number, so it is read with CInt; non-numeric text throws
            ' InvalidCastException.
            menEnabled = CType(CInt(XMLUtil.GetAttribute(poNode, "E", CStr(CInt(AccountEnabled.Enabled)))), AccountEnabled)
            miMaxClipSize = CInt(XMLUtil.GetAttribute(poNode, "C", "0"))
            ' SaveGroup writes Booleans as "True" or "False" through XMLUtil, which CBool reads
            ' back.
            mbSellReverse = CBool(XMLUtil.GetAttribute(poNode, "SR", "False"))
            mbDeleted = CBool(XMLUtil.GetAttribute(poNode, "X", "False"))
            For Each loNode As XmlNode In poNode.SelectNodes("M")
                ' A member is only found when its real account is already in the account list, so
                ' groups must be loaded after the accounts arrive.
                Dim loAccount As Account = Host.AccountData.Accounts(XMLUtil.GetAttribute(loNode, "ID", ""))
                If loAccount IsNot Nothing Then
                    ' The member's node is passed on so the member reads its own attributes from
                    ' it.
                    moMembers.Add(loAccount, loNode)
                Else
                    Trace.WriteLine(String.Format("AccountGroup::LoadGroup [{0}] member [{1}] not found", msAccount, XMLUtil.GetAttribute(loNode, "ID", "")), "Warning")
                End If
            Next
        Finally
            EndUpdate()
        End Try
    End Sub

    Friend Function SaveGroup(ByVal poDoc As XmlDocument) As XmlNode
        Dim loNode As XmlNode = poDoc.CreateElement("Gp")
        ' SaveAttribute's default always writes, so every attribute appears even when it is "", 0
        ' or False.
        XMLUtil.SaveAttribute(loNode, "ID", msAccountID)
        XMLUtil.SaveAttribute(loNode, "A", msAccount)
        XMLUtil.SaveAttribute(loNode, "D", msDescription)
        XMLUtil.SaveAttribute(loNode, "E", CInt(menEnabled))
        XMLUtil.SaveAttribute(loNode, "C", miMaxClipSize)
        XMLUtil.SaveAttribute(loNode, "SR", mbSellReverse)
        XMLUtil.SaveAttribute(loNode, "X", mbDeleted)
        For Each loMember As GroupMember In moMembers
            Dim loMemberNode As XmlNode = poDoc.CreateElement("M")
            ' The member's account ID goes on the "M" node first, then the member writes its own
            ' attributes onto the same node.
            XMLUtil.SaveAttribute(loMemberNode, "ID", loMember.Account.AccountID)
            loMember.Save(loMemberNode)
            loNode.AppendChild(loMemberNode)
        Next
        Return loNode
    End Function

#End Region

#Region " Account members "

    Private Function SumOf(ByVal pfValue As Func(Of Account, Decimal)) As Decimal
        ' A plain sum over member accounts; an empty group gives 0, and members with balances 100
        ' and -40 give 60.
        Dim ldec As Decimal = 0
        For Each loMember As GroupMember In moMembers
            ldec += pfValue(loMember.Account)
        Next
        Return ldec
    End Function

    ''' <summary>The sum over the members that have a value; Nothing when none has.</summary>
    Private Function SumOfN(ByVal pfValue As Func(Of Account, Decimal?)) As Decimal?
        ' Starts as Nothing so a group where no member has a value stays Nothing; members with 5,
        ' Nothing and -2 give 3.
        Dim ldec As Decimal? = Nothing
        For Each loMember As GroupMember In moMembers
            Dim lv As Decimal? = pfValue(loMember.Account)
            ' GetValueOrDefault turns the starting Nothing into 0 for the first value found.
            If lv.HasValue Then ldec = ldec.GetValueOrDefault() + lv.Value
        Next
        Return ldec
    End Function

    ''' <summary>Orders of a group are checked member by member when they are submitted.</summary>
    Friend Overrides Sub Validate(ByVal poAction As OrderAction)
    End Sub

    Public Overrides ReadOnly Property AccountID As String
        Get
            Return msAccountID
        End Get
    End Property

    Public Overrides ReadOnly Property AccountNumber As String
        Get
            Return msAccount
        End Get
    End Property

    ''' <summary>
    ''' A group has no display name; callers get the empty string.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property AccountName As String
        Get
            Return msDescription
        End Get
    End Property

    ''' <summary>
    ''' The parent-account figures, limits and thresholds from here on are fixed zeros, empty
    ''' strings or False; only the money values are summed over members, and status, firm, mode and
    ''' margin type come from the first member.
    ''' </summary>
    Public Overrides ReadOnly Property ParentAccountBalance As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountMargin As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountName As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountStatus As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountAvailableCash As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountFeesAndCommissions As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountUPL As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountRPL As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountOvernightUPL As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountPremium As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As AccountEnabled
        Get
            Return menEnabled
        End Get
    End Property

    Public Overrides ReadOnly Property Delayed As Boolean
        Get
            ' True as soon as any member is delayed; an empty group is not delayed.
            For Each loMember As GroupMember In moMembers
                If loMember.Account.Delayed Then Return True
            Next
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Deleted As Boolean
        Get
            Return mbDeleted
        End Get
    End Property

    ''' <summary>
    ''' The group's own clip size from SetMaxClipSize or LoadGroup, not taken from its members.
    ''' </summary>
    Public Overrides ReadOnly Property MaxClipSize As Integer
        Get
            Return miMaxClipSize
        End Get
    End Property

    Public Overrides ReadOnly Property MaxPosition As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property MaxAccountPosition As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property PreTradeDisabled As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PositionRollover As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PLRollover As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property MinBalance As Decimal
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property MarginPC As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property OvernightMarginPC As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property LossLimit As Decimal
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property DayLossLimit As Decimal
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property LossLimitPC As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property DayLossLimitPC As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property Status As AccountStatus
        Get
            ' With no members there is no first account, so a fixed NoStatus is returned.
            Dim lo As Account = GroupMembers.FirstAccount()
            If lo Is Nothing Then Return AccountStatus.NoStatus
            Return lo.Status
        End Get
    End Property

    Public Overrides ReadOnly Property Balance As Decimal
        Get
            Return SumOf(Function(a) a.Balance)
        End Get
    End Property

    Public Overrides ReadOnly Property RPL As Decimal
        Get
            Return SumOf(Function(a) a.RPL)
        End Get
    End Property

    Public Overrides ReadOnly Property OvernightUPL As Decimal
        Get
            Return SumOf(Function(a) a.OvernightUPL)
        End Get
    End Property

    Public Overrides ReadOnly Property Margin As Decimal
        Get
            Return SumOf(Function(a) a.Margin)
        End Get
    End Property

    Public Overrides ReadOnly Property AutoLiqAlertingMargin As Decimal
        Get
            Return SumOf(Function(a) a.AutoLiqAlertingMargin)
        End Get
    End Property

    Public Overrides ReadOnly Property PrevMargin As Decimal
        Get
            Return SumOf(Function(a) a.PrevMargin)
        End Get
    End Property

    ''' <summary>
    ''' SumOfN keeps the deltas as Nothing when no member has one, instead of showing 0.
    ''' </summary>
    Public Overrides ReadOnly Property Delta As Decimal?
        Get
            Return SumOfN(Function(a) a.Delta)
        End Get
    End Property

    Public Overrides ReadOnly Property FilledDelta As Decimal?
        Get
            Return SumOfN(Function(a) a.FilledDelta)
        End Get
    End Property

    Public Overrides ReadOnly Property WorkingDelta As Decimal?
        Get
            Return SumOfN(Function(a) a.WorkingDelta)
        End Get
    End Property

    Public Overrides ReadOnly Property MP As Decimal
        Get
            Return SumOf(Function(a) a.MP)
        End Get
    End Property

    Public Overrides ReadOnly Property Premium As Decimal
        Get
            Return SumOf(Function(a) a.Premium)
        End Get
    End Property

    Public Overrides ReadOnly Property UsePLForMargin As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property OrderRouting As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ActiveTimeStart As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ActiveTimeStop As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property WarningThresholdPL As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property WarningThresholdLossLimit As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property WarningThresholdMargin As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property WarningThresholdMinNetEquity As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property UsePremiumForMargin As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Firm As String
        Get
            ' An empty group has no firm and gives "".
            Dim lo As Account = GroupMembers.FirstAccount()
            If lo Is Nothing Then Return ""
            Return lo.Firm
        End Get
    End Property

    ''' <summary>
    ''' Ticks from Changed, compared as UTC time; stays 0 until Changed first runs outside a batch.
    ''' </summary>
    Friend Overrides ReadOnly Property LastUpdate As Long
        Get
            Return mlLastUpdate
        End Get
    End Property

    Public Overrides ReadOnly Property Mode As AccountMode
        Get
            Dim lo As Account = GroupMembers.FirstAccount()
            If lo Is Nothing Then Return AccountMode.Unknown
            Return lo.Mode
        End Get
    End Property

    Public Overrides ReadOnly Property FeesAndCommissions As Decimal
        Get
            Return SumOf(Function(a) a.FeesAndCommissions)
        End Get
    End Property

    Public Overrides ReadOnly Property WideMarket As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property PriceBanding As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property RiskDetails As RiskDetails
        Get
            Return moRiskDetails
        End Get
    End Property

    Public Overrides ReadOnly Property MarginType As AccountMarginType
        Get
            ' Margin type follows the first member; an empty group gives None.
            Dim lo As Account = GroupMembers.FirstAccount()
            If lo Is Nothing Then Return AccountMarginType.None
            Return lo.MarginType
        End Get
    End Property

    Public Overrides ReadOnly Property ImportedNetLiq As Decimal
        Get
            Return SumOf(Function(a) a.ImportedNetLiq)
        End Get
    End Property

    Public Overrides ReadOnly Property ImportedNetLiqDate As Date
        Get
            ' Dates are not combined across members; each date property is fixed at Date.MinValue.
            Return Date.MinValue
        End Get
    End Property

    Public Overrides ReadOnly Property PrevImportedNetLiq As Decimal
        Get
            Return SumOf(Function(a) a.PrevImportedNetLiq)
        End Get
    End Property

    Public Overrides ReadOnly Property PrevImportedNetLiqDate As Date
        Get
            Return Date.MinValue
        End Get
    End Property

    Public Overrides ReadOnly Property MarginTime As Date
        Get
            Return Date.MinValue
        End Get
    End Property
#End Region

End Class
