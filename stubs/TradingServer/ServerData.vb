' Stand-in trading server (stands in for the trading server these machines lack): the data file
' TradingServerData.xml read into users, the firm, accounts, exchanges, contracts and markets.

Public Class DataUser
    Public Username As String
    Public Password As String
    Public UserID As String
    Public Roles As String
    Public AccountIDs As New List(Of String)
    Public AutoPull As Boolean
    ''' <summary>"" when the user logs in with the password alone, else "Email" or "SMS".</summary>
    Public TwoFactor As String = ""
    Public TwoFactorCode As String = ""
End Class

Public Class DataAccount
    Public AccountID As String
    Public AccountNumber As String
    Public Description As String
    Public Currency As String
    Public Balance As Decimal
End Class

Public Class DataExchange
    Public ExchangeID As String
    Public Description As String
    Public ContractType As ContractType
End Class

Public Class DataContract
    Public ExchangeID As String
    Public ContractID As String
    Public Description As String
    Public ContractType As ContractType
    Public Currency As String
    Public MinPriceIncrement As Decimal
    Public TickValue As Decimal
    Public Decimals As Integer
    Public Margin As Decimal
    Public VTT As String = ""
    Public Underlying As String = ""
    ''' <summary>The exchange lists a calendar spread between each two of the contract's outright expiries.</summary>
    Public CalendarSpreads As Boolean
    Public Markets As New List(Of DataMarket)

    ''' <summary>Cash value of a price move of 1.</summary>
    Public ReadOnly Property PointValue As Decimal
        Get
            Return TickValue / MinPriceIncrement
        End Get
    End Property
End Class

Public Class DataMarket
    Public Contract As DataContract
    Public MarketID As String
    Public ExpiryDate As Integer
    Public Description As String
    Public LastTradingDate As Date
    Public Strike As Decimal
    Public CallPut As String = ""
    Public StartPrice As Decimal
    ''' <summary>Not "" when the exchange rejects every order on the market, with this reason.</summary>
    Public RejectOrders As String = ""
    Public StrategyType As StrategyType = StrategyType.None
    ''' <summary>A spread's legs with their volumes: positive bought, negative sold with one spread bought.</summary>
    Public Legs As New List(Of KeyValuePair(Of DataMarket, Integer))
End Class

''' <summary>A news story the server sends its news subscribers (categories separated by commas).</summary>
Public Class DataNewsStory
    Public ID As String
    Public Title As String
    Public Description As String
    Public Author As String
    Public Text As String
    Public Categories As New List(Of String)
    Public Created As Date
End Class

''' <summary>An economic indicator of the server's calendar (sent to subscribers of direct news).</summary>
Public Class DataIndicator
    Public UID As String
    Public ReportID As String
    Public Name As String
    Public Category As String
    Public Country As String
    Public Unit As String
    Public Consensus As Decimal?
    Public Previous As Decimal?
    Public Current As Decimal?
    Public Released As Date
    ''' <summary>012's display level flags: 1 marks a high-impact indicator.</summary>
    Public DisplayLevelFlags As Integer
End Class

Public Class ServerData
    Public ServerName As String = "StandIn"
    Public ServerVersion As String = "1.0.0"
    Public BrandName As String = ""
    Public TickMilliseconds As Integer = 500
    Public FirmID As String
    Public Firm As String
    Public ParentFirmID As String
    Public ParentFirm As String
    ''' <summary>The firm's disclaimer text (served as /Disclaimers/FIRM.rtf); "" serves none.</summary>
    Public Disclaimer As String = ""
    Public ReadOnly Users As New Dictionary(Of String, DataUser)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Accounts As New Dictionary(Of String, DataAccount)
    Public ReadOnly Exchanges As New List(Of DataExchange)
    Public ReadOnly Contracts As New List(Of DataContract)
    Public ReadOnly Markets As New Dictionary(Of String, DataMarket)
    Public ReadOnly NewsStories As New List(Of DataNewsStory)
    Public ReadOnly Indicators As New List(Of DataIndicator)

    Public Shared Function Load(psPath As String) As ServerData
        Dim oDoc As New XmlDocument
        oDoc.Load(psPath)
        Return Load(oDoc)
    End Function

    Public Shared Function Load(poDoc As XmlDocument) As ServerData
        Dim oInv = Globalization.CultureInfo.InvariantCulture
        Dim oData As New ServerData
        Dim oRoot As XmlElement = poDoc.DocumentElement
        oData.ServerName = Attr(oRoot, "ServerName", oData.ServerName)
        oData.ServerVersion = Attr(oRoot, "ServerVersion", oData.ServerVersion)
        oData.BrandName = Attr(oRoot, "BrandName", "")
        oData.TickMilliseconds = CInt(Attr(oRoot, "TickMilliseconds", "500"))

        Dim oFirm = CType(oRoot.SelectSingleNode("Firm"), XmlElement)
        oData.FirmID = Attr(oFirm, "FirmID", "")
        oData.Firm = Attr(oFirm, "Firm", "")
        oData.ParentFirmID = Attr(oFirm, "ParentFirmID", "")
        oData.ParentFirm = Attr(oFirm, "ParentFirm", "")
        oData.Disclaimer = Attr(oFirm, "Disclaimer", "")

        For Each oNode As XmlElement In oRoot.SelectNodes("Users/User")
            Dim oUser As New DataUser With {
                .Username = Attr(oNode, "Username", ""),
                .Password = Attr(oNode, "Password", ""),
                .UserID = Attr(oNode, "UserID", ""),
                .Roles = Attr(oNode, "Roles", "||"),
                .AutoPull = Boolean.Parse(Attr(oNode, "AutoPull", "False")),
                .TwoFactor = Attr(oNode, "TwoFactor", ""),
                .TwoFactorCode = Attr(oNode, "TwoFactorCode", "")}
            For Each sID As String In Attr(oNode, "Accounts", "").Split(","c)
                If sID.Trim <> "" Then oUser.AccountIDs.Add(sID.Trim)
            Next
            oData.Users(oUser.Username) = oUser
        Next

        For Each oNode As XmlElement In oRoot.SelectNodes("Accounts/Account")
            Dim oAcc As New DataAccount With {
                .AccountID = Attr(oNode, "AccountID", ""),
                .AccountNumber = Attr(oNode, "AccountNumber", ""),
                .Description = Attr(oNode, "Description", ""),
                .Currency = Attr(oNode, "Currency", "USD"),
                .Balance = Decimal.Parse(Attr(oNode, "Balance", "0"), oInv)}
            oData.Accounts(oAcc.AccountID) = oAcc
        Next

        For Each oNode As XmlElement In oRoot.SelectNodes("Exchanges/Exchange")
            oData.Exchanges.Add(New DataExchange With {
                .ExchangeID = Attr(oNode, "ExchangeID", ""),
                .Description = Attr(oNode, "Description", ""),
                .ContractType = CType([Enum].Parse(GetType(ContractType), Attr(oNode, "ContractType", "Future")), ContractType)})
        Next

        For Each oNode As XmlElement In oRoot.SelectNodes("Contracts/Contract")
            Dim oCon As New DataContract With {
                .ExchangeID = Attr(oNode, "ExchangeID", ""),
                .ContractID = Attr(oNode, "ContractID", ""),
                .Description = Attr(oNode, "Description", ""),
                .ContractType = CType([Enum].Parse(GetType(ContractType), Attr(oNode, "ContractType", "Future")), ContractType),
                .Currency = Attr(oNode, "Currency", "USD"),
                .MinPriceIncrement = Decimal.Parse(Attr(oNode, "MinPriceIncrement", "1"), oInv),
                .TickValue = Decimal.Parse(Attr(oNode, "TickValue", "1"), oInv),
                .Decimals = CInt(Attr(oNode, "Decimals", "2")),
                .Margin = Decimal.Parse(Attr(oNode, "Margin", "0"), oInv),
                .VTT = Attr(oNode, "VTT", ""),
                .Underlying = Attr(oNode, "Underlying", ""),
                .CalendarSpreads = Boolean.Parse(Attr(oNode, "CalendarSpreads", "False"))}
            For Each oMkt As XmlElement In oNode.SelectNodes("Market")
                Dim oMarket As New DataMarket With {
                    .Contract = oCon,
                    .MarketID = Attr(oMkt, "MarketID", ""),
                    .ExpiryDate = CInt(Attr(oMkt, "ExpiryDate", "0")),
                    .Description = Attr(oMkt, "Description", ""),
                    .LastTradingDate = Date.Parse(Attr(oMkt, "LastTradingDate", "2099-12-31"), oInv),
                    .Strike = Decimal.Parse(Attr(oMkt, "Strike", "0"), oInv),
                    .CallPut = Attr(oMkt, "CallPut", ""),
                    .StartPrice = Decimal.Parse(Attr(oMkt, "Price", "0"), oInv),
                    .RejectOrders = Attr(oMkt, "RejectOrders", "")}
                oCon.Markets.Add(oMarket)
                oData.Markets(oMarket.MarketID) = oMarket
            Next
            If oCon.CalendarSpreads Then AddCalendarSpreads(oData, oCon)
            oData.Contracts.Add(oCon)
        Next

        For Each oNode As XmlElement In oRoot.SelectNodes("News/Story")
            Dim oStory As New DataNewsStory With {
                .ID = Attr(oNode, "ID", ""),
                .Title = Attr(oNode, "Title", ""),
                .Description = Attr(oNode, "Description", ""),
                .Author = Attr(oNode, "Author", ""),
                .Text = Attr(oNode, "Text", ""),
                .Created = Date.Parse(Attr(oNode, "Created", "2026-01-01T00:00:00Z"), oInv, Globalization.DateTimeStyles.AdjustToUniversal)}
            oStory.Categories.AddRange(Attr(oNode, "Categories", "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(c) c.Trim))
            oData.NewsStories.Add(oStory)
        Next
        For Each oNode As XmlElement In oRoot.SelectNodes("News/Indicator")
            oData.Indicators.Add(New DataIndicator With {
                .UID = Attr(oNode, "UID", ""),
                .ReportID = Attr(oNode, "ReportID", ""),
                .Name = Attr(oNode, "Name", ""),
                .Category = Attr(oNode, "Category", ""),
                .Country = Attr(oNode, "Country", ""),
                .Unit = Attr(oNode, "Unit", ""),
                .Consensus = If(oNode.HasAttribute("Consensus"), Decimal.Parse(Attr(oNode, "Consensus", "0"), oInv), CType(Nothing, Decimal?)),
                .Previous = If(oNode.HasAttribute("Previous"), Decimal.Parse(Attr(oNode, "Previous", "0"), oInv), CType(Nothing, Decimal?)),
                .Current = If(oNode.HasAttribute("Current"), Decimal.Parse(Attr(oNode, "Current", "0"), oInv), CType(Nothing, Decimal?)),
                .Released = Date.Parse(Attr(oNode, "Released", "2026-01-01T00:00:00Z"), oInv, Globalization.DateTimeStyles.AdjustToUniversal),
                .DisplayLevelFlags = CInt(Attr(oNode, "DisplayLevelFlags", "0"))})
        Next
        Return oData
    End Function

    ''' <summary>
    ''' A calendar spread for each two outright expiries, near and far: buying it buys the near
    ''' expiry and sells the far one, it is priced near - far and named after both expiry codes,
    ''' "XNYMEX CL (N27-Q27)".
    ''' </summary>
    Private Shared Sub AddCalendarSpreads(poData As ServerData, poCon As DataContract)
        Dim oOutrights = poCon.Markets.OrderBy(Function(m) m.ExpiryDate).ToList
        For i As Integer = 0 To oOutrights.Count - 2
            For j As Integer = i + 1 To oOutrights.Count - 1
                Dim oNear = oOutrights(i), oFar = oOutrights(j)
                Dim iOpen As Integer = oNear.MarketID.LastIndexOf("("c)
                Dim sFarCode As String = oFar.MarketID.Substring(oFar.MarketID.LastIndexOf("("c) + 1).TrimEnd(")"c)
                Dim oSpread As New DataMarket With {
                    .Contract = poCon,
                    .MarketID = oNear.MarketID.TrimEnd(")"c) & "-" & sFarCode & ")",
                    .ExpiryDate = oNear.ExpiryDate,
                    .Description = oNear.Description & "-" & oFar.Description.Substring(oFar.Description.LastIndexOf(" "c) + 1),
                    .LastTradingDate = If(oNear.LastTradingDate < oFar.LastTradingDate, oNear.LastTradingDate, oFar.LastTradingDate),
                    .StartPrice = oNear.StartPrice - oFar.StartPrice,
                    .StrategyType = StrategyType.CalendarSpread}
                oSpread.Legs.Add(New KeyValuePair(Of DataMarket, Integer)(oNear, 1))
                oSpread.Legs.Add(New KeyValuePair(Of DataMarket, Integer)(oFar, -1))
                poCon.Markets.Add(oSpread)
                poData.Markets(oSpread.MarketID) = oSpread
            Next
        Next
    End Sub

    Public Function GetContract(psExchangeID As String, psContractID As String) As DataContract
        Return Contracts.FirstOrDefault(Function(c) c.ExchangeID = psExchangeID AndAlso c.ContractID = psContractID)
    End Function

    Private Shared Function Attr(poNode As XmlElement, psName As String, psDefault As String) As String
        If poNode Is Nothing OrElse Not poNode.HasAttribute(psName) Then Return psDefault
        Return poNode.GetAttribute(psName)
    End Function
End Class
