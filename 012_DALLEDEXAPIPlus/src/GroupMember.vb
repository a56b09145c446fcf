' Represents one account's membership in a group: its volume, its member type, and a set of
' exchange/contract filters. ContractFilterList keys each filter as "exchange|contract", and a
' blank contract stands for the whole exchange, so IsInFilter tries the exact pair first and then
' the exchange-wide key. A GroupMember is built either from plain values or from an XML node. Save
' writes the same V and MT attributes and Contracts/CF children that the XML constructor reads
' back. ContractFilter resolves readable descriptions through the host's market data, and sorting
' uses those descriptions.
Imports System.Xml

''' <summary>
''' Abstracts an account group member.  
''' </summary>
Public Class GroupMember
    ''' <summary>
    ''' Holds a member's contract filters with no duplicate keys; enumeration follows the
    ''' dictionary's value order, not any sorted order.
    ''' </summary>
    Public Class ContractFilterList
        Implements IEnumerable(Of ContractFilter)
        Private ReadOnly Host As Host
        ''' <summary>
        ''' Keyed by ContractFilter.Key, so adding the same exchange and contract again replaces the
        ''' stored filter instead of adding a second one.
        ''' </summary>
        Private moDic As New Dictionary(Of String, ContractFilter)

        Friend Sub New(poHost As Host)
            Me.Host = poHost
        End Sub
        Public Sub Add(psExchangeID As String)
            Me.Add(psExchangeID, "")
        End Sub
        ''' <summary>
        ''' The filter is built first so that its trimmed values form the key: Add(" EX ", " C1 ")
        ''' and Add("EX", "C1") both end up as the single entry "EX|C1", and Add("", "C1") is stored
        ''' as "|" because a blank exchange clears the contract.
        ''' </summary>
        Public Sub Add(psExchangeID As String, psContractID As String)
            Dim loFilter As New ContractFilter(Host, psExchangeID, psContractID)
            moDic(loFilter.Key) = loFilter
        End Sub
        ''' <summary>
        ''' Re-creates each filter from its IDs, so the stored copies are bound to this list's Host
        ''' rather than to the source filters' Host.
        ''' </summary>
        Public Sub Add(poList As List(Of ContractFilter))
            For Each loFilter As ContractFilter In poList
                Me.Add(loFilter.ExchangeID, loFilter.ContractID)
            Next
        End Sub

        Public Sub Remove(psExchangeID As String)
            Me.Remove(psExchangeID, "")
        End Sub
        ''' <summary>
        ''' The arguments are not trimmed here, so they must match the trimmed stored values:
        ''' Remove(" EX ") does not find "EX|". A missing key is ignored.
        ''' </summary>
        Public Sub Remove(psExchangeID As String, psContractID As String)
            Dim key As String = ContractFilter.Key(psExchangeID, psContractID)
            If moDic.ContainsKey(key) Then moDic.Remove(key)
        End Sub
        Public Sub Clear()
            moDic.Clear()
        End Sub

        ''' <summary>
        ''' Clears first, so afterwards this list holds exactly the other member's filter keys,
        ''' rebuilt as new ContractFilter objects.
        ''' </summary>
        Public Sub CopyFrom(poGroupMember As GroupMember)
            moDic.Clear()
            For Each loFilter As ContractFilter In poGroupMember.Contracts
                Me.Add(loFilter.ExchangeID, loFilter.ContractID)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moDic.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moDic.Values.GetEnumerator
        End Function
        Public Function GetEnumerator1() As IEnumerator(Of ContractFilter) Implements IEnumerable(Of ContractFilter).GetEnumerator
            Return moDic.Values.GetEnumerator
        End Function

        ''' <summary>
        ''' A market matches when its exact exchange and contract pair is present, or when an
        ''' exchange-wide filter exists. For example, with the filters {"EX|"}, a market on EX with
        ''' contract C2 fails the first check and passes the second. An empty list matches no
        ''' market.
        ''' </summary>
        Public Function IsInFilter(poMarket As Market) As Boolean
            If moDic.ContainsKey(ContractFilter.Key(poMarket.Exchange.ExchangeID, poMarket.Contract.ContractID)) Then Return True
            If moDic.ContainsKey(ContractFilter.Key(poMarket.Exchange.ExchangeID, "")) Then Return True
            Return False
        End Function
    End Class

    Public Class ContractFilter
        Implements IComparable(Of ContractFilter), IEquatable(Of ContractFilter)
        Public ReadOnly Host As Host
        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Private msDescription As String = ""
        ''' <summary>
        ''' Values are trimmed so that keys built from them stay consistent with the lookups in
        ''' ContractFilterList.
        ''' </summary>
        Public Sub New(poHost As Host, psExchangeID As String, psContractID As String)
            Me.Host = poHost
            Me.ExchangeID = psExchangeID.Trim
            Me.ContractID = psContractID.Trim
            ' Clearing the contract means a filter with no exchange never carries a contract, so
            ' its key is always "|".
            If String.IsNullOrWhiteSpace(ExchangeID) Then Me.ContractID = ""
        End Sub
        Friend Function Key() As String
            Return Key(ExchangeID, ContractID)
        End Function
        ''' <summary>
        ''' Shared so that the list can build lookup keys without creating a filter object.
        ''' </summary>
        Friend Shared Function Key(psExchangeID As String, psContractID As String) As String
            Return String.Format("{0}|{1}", psExchangeID, psContractID)
        End Function
        ''' <summary>
        ''' The description is built once and then kept; a blank exchange leaves it empty, so it is
        ''' rebuilt on each call. Missing exchanges or contracts in Host.MarketData produce "not
        ''' found" text instead of failing.
        ''' </summary>
        Public Overrides Function ToString() As String
            If String.IsNullOrWhiteSpace(msDescription) Then
                If String.IsNullOrWhiteSpace(ExchangeID) Then
                    msDescription = ""
                Else
                    Dim loExchange As Exchange = Host.MarketData.Exchanges(ExchangeID)
                    If loExchange Is Nothing Then
                        msDescription = String.Format("Exchange {0} not found", ExchangeID)
                    Else
                        If String.IsNullOrWhiteSpace(ContractID) Then
                            msDescription = loExchange.Description
                        Else
                            Dim loContract As Contract = loExchange.Contracts(ContractID)
                            If loContract Is Nothing Then
                                msDescription = String.Format("{0} - Contract {1} not found", loExchange.Description, ContractID)
                            Else
                                msDescription = String.Format("{0} - {1}", loExchange.Description, loContract.Display.Description(False))
                            End If
                        End If
                    End If
                End If
            End If
            Return msDescription
        End Function

        ''' <summary>
        ''' Orders filters by their description text, not by key, so two filters with different keys
        ''' but identical descriptions compare as 0.
        ''' </summary>
        Public Function CompareTo(other As ContractFilter) As Integer Implements IComparable(Of ContractFilter).CompareTo
            Return Me.ToString.CompareTo(other.ToString)
        End Function
        ''' <summary>
        ''' Equality is by key, so two filters with the same trimmed IDs are equal even when their
        ''' hosts differ.
        ''' </summary>
        Public Function Equals1(other As ContractFilter) As Boolean Implements IEquatable(Of ContractFilter).Equals
            Return Me.Key.Equals(other.Key)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Objects that are not ContractFilter fall back to the base equality check.
            If TypeOf obj Is ContractFilter Then Return Me.Key.Equals(CType(obj, ContractFilter).Key)
            Return MyBase.Equals(obj)
        End Function
    End Class


    ''' <summary>
    ''' The account
    ''' </summary>
    Public ReadOnly Account As Account

    Private miVolume As Integer
    ''' <summary>
    ''' The group member's volume.
    ''' </summary>
    Public Property Volume As Integer
        Get
            Return miVolume
        End Get
        Set(value As Integer)
            miVolume = value
        End Set
    End Property

    Private menMemberType As AccountGroup.MemberType
    ''' <summary>
    ''' The group member type
    ''' </summary>
    Public Property MemberType As AccountGroup.MemberType
        Get
            Return menMemberType
        End Get
        Set(value As AccountGroup.MemberType)
            menMemberType = value
        End Set
    End Property

    Public ReadOnly Contracts As ContractFilterList


    Friend Sub New(poAccount As Account, piVolume As Integer, penMemberType As AccountGroup.MemberType)
        Me.Account = poAccount
        miVolume = piVolume
        Me.MemberType = penMemberType
        ' The filter list takes its Host from the account so that descriptions can be resolved
        ' against that account's market data.
        Contracts = New ContractFilterList(Me.Account.Host)
    End Sub

    Friend Sub New(poAccount As Account, poNode As XmlNode)
        Me.Account = poAccount
        ' A missing V attribute gives volume 1, and a missing MT attribute gives "0".
        miVolume = Convert.ToInt32(XMLUtil.GetAttribute(poNode, "V", "1"))
        Me.MemberType = XMLUtil.GetAttribute(poNode, "MT", "0")
        Contracts = New ContractFilterList(Me.Account.Host)

        ' descendant-or-self finds Contracts elements on this node or at any depth below it. Each
        ' CF goes through Add, so it is trimmed and duplicates collapse.
        Dim loContractsList As XmlNodeList = poNode.SelectNodes("descendant-or-self::Contracts/CF")
        For Each loNode As XmlNode In loContractsList
            Dim lsExchangeID As String = XMLUtil.GetAttribute(loNode, "E", "")
            Dim lsContractID As String = XMLUtil.GetAttribute(loNode, "C", "")
            Me.Contracts.Add(lsExchangeID, lsContractID)
        Next

    End Sub
    Friend Sub Save(poNode As XmlNode)
        XMLUtil.SaveAttribute(poNode, "V", Me.Volume)
        XMLUtil.SaveAttribute(poNode, "MT", Me.MemberType)
        ' The Contracts element is written only when there are filters; on reading, its absence
        ' simply gives an empty list.
        If Me.Contracts.Count > 0 Then
            Dim loContractsNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Contracts", "")
            poNode.AppendChild(loContractsNode)
            For Each loFilter As ContractFilter In Me.Contracts
                Dim loNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "CF", "")
                loContractsNode.AppendChild(loNode)
                XMLUtil.SaveAttribute(loNode, "E", loFilter.ExchangeID)
                XMLUtil.SaveAttribute(loNode, "C", loFilter.ContractID)
            Next
        End If
    End Sub

End Class
