Imports System.Globalization
Imports System.Text

''' <summary>
''' Builds and reads market IDs of the "X" form that name a market by what it is rather than by the
''' server's key: the strategy type, exchange and contract, then each leg with its volume (signed:
''' buy positive, sell negative), exchange, contract, contract type, expiry (yyyymmdd), details,
''' delta and price. Text fields are escaped so that details such as "OPT=1;PC=2" survive:
''' X{strategy}:{exchange}:{contract}|{volume}:{exchange}:{contract}:{type}:{expiry}:{details}:{delta}:{price}|…
''' One leg with StrategyType.None names an outright. GetOldFormatID gives the readable ID the
''' server uses for outrights: "X{exchange} {contract} ({month code}{yy})[ {details}]".
''' </summary>
Public Class MarketIDGenerator

    Private Const FIELD_SEP As Char = ":"c
    Private Const LEG_SEP As Char = "|"c

    Private ReadOnly moLegs As New List(Of Leg)
    Private menStrategyType As StrategyType
    Private msExchangeID As String
    Private msContractID As String
    Private msMarketID As String = ""

    ''' <summary>A generator to fill with legs and Generate.</summary>
    Public Sub New(ByVal penStrategyType As StrategyType, ByVal psExchangeID As String, ByVal psContractID As String)
        menStrategyType = penStrategyType
        msExchangeID = If(psExchangeID, "")
        msContractID = If(psContractID, "")
    End Sub

    ''' <summary>
    ''' Reads an ID. An ID not of the generated form gives no legs and empty exchange and contract;
    ''' a generated one with a field that does not read throws.
    ''' </summary>
    Public Sub New(ByVal psMarketID As String)
        msMarketID = If(psMarketID, "")
        msExchangeID = ""
        msContractID = ""
        If Not msMarketID.StartsWith("X") OrElse msMarketID.IndexOf(LEG_SEP) < 0 Then Return

        Dim asParts() As String = msMarketID.Substring(1).Split(LEG_SEP)
        Dim asHead() As String = asParts(0).Split(FIELD_SEP)
        If asHead.Length <> 3 Then Return

        menStrategyType = CType(Integer.Parse(asHead(0), CultureInfo.InvariantCulture), StrategyType)
        msExchangeID = Unescape(asHead(1))
        msContractID = Unescape(asHead(2))
        For i As Integer = 1 To asParts.Length - 1
            Dim asLeg() As String = asParts(i).Split(FIELD_SEP)
            If asLeg.Length <> 8 Then Throw New FormatException("MarketIDGenerator: leg " & i & " of [" & msMarketID & "] has " & asLeg.Length & " fields")
            moLegs.Add(New Leg(Unescape(asLeg(1)), Unescape(asLeg(2)), Integer.Parse(asLeg(4), CultureInfo.InvariantCulture),
                               CType(Integer.Parse(asLeg(3), CultureInfo.InvariantCulture), ContractType), Unescape(asLeg(5)),
                               Integer.Parse(asLeg(0), CultureInfo.InvariantCulture), Unescape(asLeg(6)), Price.FromInvariant(Unescape(asLeg(7)))))
        Next
    End Sub

    Public ReadOnly Property StrategyType As StrategyType
        Get
            Return menStrategyType
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property Legs As List(Of Leg)
        Get
            Return moLegs
        End Get
    End Property

    ''' <summary>The ID read, or the one the last successful Generate built.</summary>
    Public ReadOnly Property MarketID As String
        Get
            Return msMarketID
        End Get
    End Property

    ''' <summary>
    ''' Builds MarketID from the strategy type, exchange, contract and legs. False, and MarketID
    ''' unchanged, when there is no leg or a leg lacks its exchange or contract.
    ''' </summary>
    Public Function Generate() As Boolean
        If moLegs.Count = 0 OrElse String.IsNullOrEmpty(msExchangeID) OrElse String.IsNullOrEmpty(msContractID) Then Return False
        Dim sb As New StringBuilder("X")
        sb.Append(CInt(menStrategyType).ToString(CultureInfo.InvariantCulture)).Append(FIELD_SEP).Append(Escape(msExchangeID)).Append(FIELD_SEP).Append(Escape(msContractID))
        For Each oLeg As Leg In moLegs
            If String.IsNullOrEmpty(oLeg.ExchangeID) OrElse String.IsNullOrEmpty(oLeg.ContractID) Then Return False
            sb.Append(LEG_SEP).Append(oLeg.LegVolume.ToString(CultureInfo.InvariantCulture))
            sb.Append(FIELD_SEP).Append(Escape(oLeg.ExchangeID))
            sb.Append(FIELD_SEP).Append(Escape(oLeg.ContractID))
            sb.Append(FIELD_SEP).Append(CInt(oLeg.ContractType).ToString(CultureInfo.InvariantCulture))
            sb.Append(FIELD_SEP).Append(oLeg.ExpiryDate.ToString(CultureInfo.InvariantCulture))
            sb.Append(FIELD_SEP).Append(Escape(oLeg.Details))
            sb.Append(FIELD_SEP).Append(Escape(oLeg.LegDelta))
            sb.Append(FIELD_SEP).Append(Escape(Price.ToInvariant(oLeg.LegPrice)))
        Next
        msMarketID = sb.ToString()
        Return True
    End Function

    ''' <summary>
    ''' The server's readable ID of the same outright: one leg and StrategyType.None give
    ''' "X{exchange} {contract} ({month code}{yy})" plus " {details}" when there are details. A
    ''' strategy has no such form: "".
    ''' </summary>
    Public Function GetOldFormatID() As String
        If moLegs.Count <> 1 OrElse menStrategyType <> StrategyType.None Then Return ""
        Dim oLeg As Leg = moLegs(0)
        Dim sExpiry As String = MarketUtil.GetExpiryDate(oLeg.ExpiryDate, ExpiryDisplayMode.Code)
        If sExpiry = "" Then Return ""
        Dim sID As String = "X" & oLeg.ExchangeID & " " & oLeg.ContractID & " (" & sExpiry & ")"
        If Not String.IsNullOrWhiteSpace(oLeg.Details) Then sID &= " " & oLeg.Details.Trim()
        Return sID
    End Function

    Private Shared Function Escape(ByVal psText As String) As String
        Return If(psText, "").Replace("%", "%25").Replace(":", "%3A").Replace("|", "%7C")
    End Function

    Private Shared Function Unescape(ByVal psText As String) As String
        Return psText.Replace("%7C", "|").Replace("%3A", ":").Replace("%25", "%")
    End Function

    ''' <summary>One leg: which market (exchange, contract, type, expiry, details) and how much of it.</summary>
    Public Class Leg

        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly ExpiryDate As Integer
        Public ReadOnly ContractType As ContractType
        Public ReadOnly Details As String
        ''' <summary>Signed: positive buys, negative sells.</summary>
        Public ReadOnly LegVolume As Integer
        Public ReadOnly LegDelta As String
        Public ReadOnly LegPrice As Price?

        Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer, ByVal penContractType As ContractType, ByVal psDetails As String, ByVal piLegVolume As Integer, ByVal psLegDelta As String, ByVal poLegPrice As Price?)
            ExchangeID = If(psExchangeID, "")
            ContractID = If(psContractID, "")
            ExpiryDate = piExpiryDate
            ContractType = penContractType
            Details = If(psDetails, "")
            LegVolume = piLegVolume
            LegDelta = If(psLegDelta, "")
            LegPrice = poLegPrice
        End Sub

    End Class

End Class
