' Accumulates a market's short description in one StringBuilder that every method appends to, so
' the order of calls sets the order of the text. AddLeg runs the volume, contract, expiry,
' contract-type and delta/price pieces for one leg in that order. The overloads that also take a
' first leg print a piece for a later leg only when it differs from the first leg's, so repeated
' details appear once. AppendGap is the shared separator rule, and Description reads the text
' built so far without clearing it.
Imports System.Text

Public Class MarketDescriptionBuilder
    Public Sub New()
        SB = New StringBuilder
    End Sub
    Public ReadOnly Property Description As String
        Get
            Return SB.ToString
        End Get
    End Property
    Private ReadOnly SB As StringBuilder
    Public Sub Append(ByVal psText As String)
        SB.Append(psText)
    End Sub
    Public Sub AppendFormat(ByVal psFormat As String, ByVal ParamArray args() As Object)
        SB.AppendFormat(psFormat, args)
    End Sub
    ''' <summary>
    ''' Adds one space unless the text is empty or already ends in a space, a bracket or a sign. A
    ''' volume sign is therefore followed directly by the expiry, giving "+&lt;expiry&gt;" rather
    ''' than "+ &lt;expiry&gt;".
    ''' </summary>
    Public Sub AppendGap()
        If SB.Length > 0 Then
            Select Case SB(SB.Length - 1)
                Case " "c, "("c, ")"c, "+"c, "-"c
                Case Else
                    SB.Append(" "c)
            End Select
        End If
    End Sub
    Public Sub AppendOpenBracket()
        SB.Append("("c)
    End Sub
    Public Sub AppendCloseBracket()
        SB.Append(")"c)
    End Sub

    ''' <summary>
    ''' Volume and contract are written with no gap, so a later leg's sign follows the previous text
    ''' directly. For example, a +1/-1 calendar on the market's own contract with equal strikes
    ''' gives "+&lt;expiry1&gt; &lt;strike&gt;-&lt;expiry2&gt;"; the second strike is left out
    ''' because it matches the first.
    ''' </summary>
    Public Sub AddLeg(ByVal poLeg As APIPlus.MarketLeg, ByVal poFirstLeg As APIPlus.MarketLeg, ByVal poMarketContract As APIPlus.Contract)
        AddVolume(poLeg)
        AddContract(poLeg, poFirstLeg, poMarketContract)
        AddExpiryDate(poLeg, poFirstLeg)
        AddContractTypeDetails(poLeg, poFirstLeg)
        AddDeltaPrice(poLeg, poFirstLeg)
    End Sub
    Public Sub AddStrategyPrefix(ByVal penStrategyType As StrategyType)
        SB.Append(MarketUtil.GetStrategyAbbreviation(penStrategyType))
        SB.Append(" "c)
    End Sub

    ''' <summary>
    ''' Uses a two-section format, so 2 gives "+2x" and -3 gives "-3x". A volume of 1 or -1 gives
    ''' only "+" or "-", and 0 writes nothing.
    ''' </summary>
    Public Sub AddVolume(ByVal poLeg As APIPlus.MarketLeg)
        If poLeg.Volume > 1 OrElse poLeg.Volume < -1 Then
            SB.AppendFormat("{0:+0;-0}x", poLeg.Volume)
        ElseIf poLeg.Volume > 0 Then
            SB.Append("+"c)
        ElseIf poLeg.Volume < 0 Then
            SB.Append("-"c)
        End If
    End Sub


    Public Sub AddExpiryDate(ByVal poMarket As APIPlus.Market)
        AppendGap()
        SB.Append(poMarket.Display.ExpiryDate)
    End Sub
    Public Sub AddExpiryDate(ByVal poLeg As APIPlus.MarketLeg, ByVal poFirstLeg As APIPlus.MarketLeg)
        If (poLeg Is poFirstLeg OrElse (poLeg IsNot poFirstLeg AndAlso poLeg.Market.Display.ExpiryDate <> poFirstLeg.Market.Display.ExpiryDate)) Then
            AppendGap()
            SB.Append(poLeg.Market.Display.ExpiryDate)
        End If
    End Sub
    
    Public Sub AddContractTypeDetails(ByVal poMarket As APIPlus.Market)
        Dim lsDescription As String = GetContractTypeDetails(poMarket)
        If lsDescription <> "" Then
            AppendGap()
            SB.Append(lsDescription)
        End If
    End Sub
    ''' <summary>
    ''' A later leg prints its own strike/type text only when the string differs from the first
    ''' leg's.
    ''' </summary>
    Public Sub AddContractTypeDetails(ByVal poLeg As APIPlus.MarketLeg, ByVal poFirstLeg As APIPlus.MarketLeg)
        Dim lsDescription As String = GetContractTypeDetails(poLeg.Market)
        Dim lsFirstDescription As String = GetContractTypeDetails(poFirstLeg.Market)
        If (poLeg Is poFirstLeg OrElse (poLeg IsNot poFirstLeg AndAlso lsDescription <> lsFirstDescription)) Then
            AppendGap()
            SB.Append(lsDescription)
        End If
    End Sub

    Private Function GetContractTypeDetails(ByVal poMarket As APIPlus.Market) As String
        Select Case poMarket.ContractType
            Case ContractType.Future
                Return Price.ToStrikeDisplay(poMarket.GetUnderlyingOrSelf(), poMarket.StrikePrice)
            Case ContractType.Call
                Return Price.ToStrikeDisplay(poMarket.GetUnderlyingOrSelf(), poMarket.StrikePrice) + "C"
            Case ContractType.Put
                Return Price.ToStrikeDisplay(poMarket.GetUnderlyingOrSelf(), poMarket.StrikePrice) + "P"
            Case Else
                If Not String.IsNullOrEmpty(poMarket.Details) Then
                    Return poMarket.Details
                Else
                    Return ""
                End If
        End Select
    End Function
    ''' <summary>
    ''' Prints the leg's contract description when the leg is not on the strategy's own contract, or
    ''' is on a different contract object from the first leg. The text is appended without a gap,
    ''' straight after the volume sign.
    ''' </summary>
    Public Function AddContract(ByVal poLeg As APIPlus.MarketLeg, ByVal poFirstLeg As APIPlus.MarketLeg, ByVal poMarketContract As APIPlus.Contract) As Boolean
        If poLeg.Market.Contract IsNot poMarketContract OrElse poLeg.Market.Contract IsNot poFirstLeg.Market.Contract Then
            SB.Append(poLeg.Market.Contract.Display.Description(True))
        End If
    End Function

    Public Sub AddDeltaPrice(ByVal poLeg As APIPlus.MarketLeg)
        If Not String.IsNullOrWhiteSpace(poLeg.Delta) AndAlso poLeg.Price.HasValue Then
            AppendGap()
            SB.Append("d"c)
            SB.Append(poLeg.Delta)
            SB.Append("@"c)
            SB.Append(Price.ToDisplay(poLeg.Market, poLeg.Price))
        End If
    End Sub
    ''' <summary>
    ''' Delta is compared by VB string equality and price by Nullable equality, so two legs with no
    ''' price count as equal. The delta/price text is written only when the leg has both a non-blank
    ''' delta and a price.
    ''' </summary>
    Public Sub AddDeltaPrice(ByVal poLeg As APIPlus.MarketLeg, ByVal poFirstLeg As APIPlus.MarketLeg)
        If (poLeg Is poFirstLeg OrElse (poLeg IsNot poFirstLeg AndAlso (poLeg.Delta <> poFirstLeg.Delta OrElse Not poLeg.Price.Equals(poFirstLeg.Price)))) Then
            If Not String.IsNullOrWhiteSpace(poLeg.Delta) AndAlso poLeg.Price.HasValue Then
                AppendGap()
                SB.Append("d"c)
                SB.Append(poLeg.Delta)
                SB.Append("@"c)
                SB.Append(Price.ToDisplay(poLeg.Market, poLeg.Price))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a count and a spacing letter such as ":3m" or ":2y". A count of zero or less writes
    ''' nothing.
    ''' </summary>
    Public Sub AddRepeater(ByVal piLegs As Integer, ByVal psDifferential As String)
        If piLegs > 0 Then
            SB.Append(":"c)
            SB.Append(piLegs)
            SB.Append(psDifferential)
        End If
    End Sub

    Public Sub AddStrategyRatio(ByVal poMarket As Market)
        If poMarket.StrategyRatio > 0 Then
            AppendGap()
            SB.Append("r"c)
            SB.Append(poMarket.StrategyRatio)
        End If
    End Sub
End Class
