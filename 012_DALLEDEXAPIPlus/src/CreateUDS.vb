' Builds a UDS request from legs, sends it once, and holds the reply. The order of use is: the
' Friend constructor sets the strategy type and account, AddLeg is called once for each leg, Send
' passes the request to MarketData.SendUDS, and ProcessCreateUDSResponse stores the reply and
' raises RequestComplete. Status, StatusDetail and MarketRef read the stored response, while
' ExchangeID, ContractID and ExpiryDate read the values that the first leg set.
Imports DALLEDEX.Messages

Public Class CreateUDS
    ''' <summary>
    ''' Raised in two cases: when a send fails, and when the response arrives. A handler therefore
    ''' has to check Status or StatusDetail to tell these apart.
    ''' </summary>
    Public Event RequestComplete(ByVal poStrategy As CreateUDS)
    Private ReadOnly Data As MarketData
    Friend ReadOnly Details As New MsgCreateUDS
    ''' <summary>
    ''' Guards Send so that a request which was accepted for sending is not sent a second time.
    ''' </summary>
    Private mbSent As Boolean = False
    Friend Response As New MsgCreateUDSResponse
    Public OrderSource As OrderSource

    Public Class Leg
        Public ReadOnly Market As Market
        Public ReadOnly BuySell As BuySell
        Public ReadOnly Volume As Integer
        ''' <summary>
        ''' Price stays Nothing unless the caller sets it, and it is passed to the leg list as it
        ''' stands.
        ''' </summary>
        Public Price As DALLEDEX.Price? = Nothing
        Public Delta As String = ""

        Public Sub New(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer)
            ' Only markets whose Type is 0 are accepted. Volume must be greater than zero, since the
            ' side is carried by its sign once multiplied by BuySell.
            If poMarket.Type <> 0 Then Throw New Exception("Leg market must be a real exchange market")
            If penBuySell = BuySell.Undefined Then Throw New Exception("BuySell cannot be Undefined")
            If piVolume <= 0 Then Throw New Exception("Volume must be positive")
            Market = poMarket
            BuySell = penBuySell
            Volume = piVolume
        End Sub
    End Class

    Friend Sub New(ByVal poData As MarketData, ByVal penStrategyType As StrategyType, ByVal poAccount As Account)
        Data = poData
        Details.Details.StrategyType = penStrategyType
        ' A group account cannot be used directly. Its first electronic member account supplies
        ' the AccountID instead.
        If poAccount.Type = Account.AccountType.Group Then
            Dim electronicaccount As Account = CType(poAccount, AccountGroup).GroupMembers.FirstElectronicAccount
            If electronicaccount IsNot Nothing Then
                Details.AccountID = electronicaccount.AccountID
            Else
                ' If no electronic account is found, AccountID keeps its default value and the
                ' request still goes ahead.
                Trace.WriteLine(String.Format("CreateUDS::New Failed to find electronic account for group: [{0}]", poAccount.AccountName), "Error")
            End If
        Else
            Details.AccountID = poAccount.AccountID
        End If
    End Sub

    Public Sub Send()
        If Not mbSent Then
            If Data.SendUDS(Me) Then
                mbSent = True
            Else
                ' On failure the event is raised at once, and mbSent stays False, so the caller
                ' may call Send again.
                Response.StatusDetail = "Failed to send request"
                RaiseEvent RequestComplete(Me)
            End If
        End If
    End Sub

    Friend Sub ProcessCreateUDSResponse(ByVal poMessage As MsgCreateUDSResponse)
        ' Replaces the whole response object, so the default values held until now are discarded.
        Response = poMessage
        RaiseEvent RequestComplete(Me)
    End Sub

    Public Function AddLeg(ByVal poLeg As Leg) As String
        Dim Market As MsgMarketDetails = Details.Details
        If Not poLeg.Market.Exchange.UDS Then
            Return "This exchange does not support UDS"
        End If
        ' The first leg fixes the exchange, the contract and the expiry reported by this request.
        ' Later legs do not change them.
        If Market.Legs.Count = 0 Then
            Market.ExchangeID = poLeg.Market.Exchange.ExchangeID
            Market.ContractID = poLeg.Market.Contract.ContractID
            Market.ExpiryDate = poLeg.Market.ExpiryDate
        Else
            ' Only the part of the ID before the first underscore is compared. For example, "A_1"
            ' and "A_2" are accepted together, but "A_1" followed by "B_1" is rejected.
            Dim aAlreadyHave As String() = Market.ExchangeID.Split("_"c)
            Dim aNeedToAdd As String() = poLeg.Market.Exchange.ExchangeID.Split("_"c)
            If (aNeedToAdd.Length = 0) OrElse (aAlreadyHave.Length = 0) OrElse (aNeedToAdd(0) <> aAlreadyHave(0)) Then
                Return "All legs must be for the same exchange"
            End If
        End If
        ' The leg index is the current count, so legs are numbered 0, 1, 2 in the order they are
        ' added. The volume is signed by BuySell.
        Market.Legs.Add(Market.Legs.Count, poLeg.Market.MarketID, poLeg.BuySell * poLeg.Volume, "", poLeg.Delta, poLeg.Price, 0)

        ' An empty string means the leg was added. Any other value is the reason it was refused.
        Return ""
    End Function

    Public ReadOnly Property RequestID() As String
        Get
            Return Details.RequestID
        End Get
    End Property

    ''' <summary>
    ''' Until a response is processed, this returns the value held by a freshly made
    ''' MsgCreateUDSResponse.
    ''' </summary>
    Public ReadOnly Property Status() As UDSStatus
        Get
            Return Response.Status
        End Get
    End Property

    Public ReadOnly Property StatusDetail() As String
        Get
            Return Response.StatusDetail
        End Get
    End Property

    Public ReadOnly Property MarketRef() As String
        Get
            Return Response.MarketRef
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return Details.Details.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return Details.Details.ContractID
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return Details.Details.ExpiryDate
        End Get
    End Property

End Class
