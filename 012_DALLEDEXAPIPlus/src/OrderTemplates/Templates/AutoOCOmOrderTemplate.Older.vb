' Defines an automatic OCO order template made of a reference leg at price level zero plus offset
' legs whose prices are counted in market increments. TryUpdateLegPrice turns each offset leg's
' level into limit, stop or trailing prices and hands the reference leg to the base class. The two
' support checks narrow which price types and max-show settings offset legs may use. IsValid
' requires the offset legs on each side to add up to the reference volume. The support and
' validity checks start from the base class answer and only tighten or replace it, and every
' override treats PriceLevel zero as the reference leg.
Option Strict On

Option Explicit On

Imports System.Xml

Namespace OrderTemplates.Templates
Public Class AutoOCOmOrderTemplate
    Inherits OrderSubmissionTemplateBase

    Public Sub New(ByVal uniqueid As String)
        MyBase.New(uniqueid)
    End Sub

    Public Overrides ReadOnly Property TemplateType() As OrderTemplateType
        Get
            Return OrderTemplateType.AutomaticOCO
        End Get
    End Property

    Public Overrides ReadOnly Property OrderLink() As OrderLink
        Get
            Return OrderLink.OCO
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a handled price type was applied. A ByRef price is overwritten only
    ''' when a new value was computed, so callers keep their earlier value for any price left as
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function TryUpdateLegPrice(ByVal market As Market, _
                                                   ByVal priceclicked As Price?, _
                                                   ByVal leg As OrderTemplateLeg, _
                                                   ByVal reverse As Boolean, _
                                                   ByRef limitprice As Price?, _
                                                   ByRef stopprice As Price?, _
                                                   ByRef trailingprice As Price?) As Boolean
        Dim bUpdated As Boolean = False
        Try
            ' A missing clicked price or leg returns False and leaves all three output prices
            ' untouched. For offset legs the clicked price only gates the call; their prices come
            ' from PriceLevel alone.
            If Not priceclicked.HasValue OrElse leg Is Nothing Then Return bUpdated

            'The reference leg has a price level of zero and is handled by the base class
            If leg.PriceLevel = 0 Then
                bUpdated = MyBase.TryUpdateLegPrice(market, priceclicked, leg, reverse, limitprice, stopprice, trailingprice)
            Else
                'The sign of the quantity raio multiplier
                Dim signmultiplier As Integer = 1
                ' Reverse flips the sign of the offset. For example, PriceLevel 3 with reverse
                ' gives FromIncrements(market, -3), while the trailing amount uses Math.Abs and
                ' stays 3 increments.
                If reverse Then signmultiplier = -1

                'The 3 possible prices for a leg
                Dim newlimitprice As Price? = Nothing
                Dim newstopprice As Price? = Nothing
                Dim newtrailingprice As Price? = Nothing

                'Depends on the price type of the leg
                Select Case leg.PriceType
                    ' A far-touch offset becomes a limit price, whereas near-touch and last
                    ' offsets below become stop prices.
                    Case PriceType.FarTouch
                        newlimitprice = Price.FromIncrements(market, leg.PriceLevel * signmultiplier)
                        If leg.IsTrailing Then newtrailingprice = Price.FromIncrements(market, Math.Abs(leg.PriceLevel))
                        bUpdated = True
                    Case PriceType.NearTouch, PriceType.Last
                        newstopprice = Price.FromIncrements(market, leg.PriceLevel * signmultiplier)
                        If leg.IsTrailing Then newtrailingprice = Price.FromIncrements(market, Math.Abs(leg.PriceLevel))
                        bUpdated = True
                    Case PriceType.StopLimit
                        newstopprice = Price.FromIncrements(market, leg.PriceLevel * signmultiplier)
                        If leg.PriceLevel <> 0 Then
                        Else
                            newlimitprice = Price.FromIncrements(market, leg.StopLimitLevel * signmultiplier * CInt(leg.BuySell))
                        End If
                        If leg.IsTrailing Then newtrailingprice = Price.FromIncrements(market, Math.Abs(leg.PriceLevel))
                        bUpdated = True
                    ' Unhandled price types leave bUpdated False and all outputs unchanged.
                    Case Else
                        'Other price types not supported right now
                End Select

                'Update the input prices
                If newlimitprice.HasValue Then limitprice = newlimitprice
                If newstopprice.HasValue Then stopprice = newstopprice
                If newtrailingprice.HasValue Then trailingprice = newtrailingprice

            End If

        Catch ex As System.Exception
            ' On an exception the method returns whatever bUpdated held, so a failure inside a
            ' case reads as not updated.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return bUpdated
    End Function

    Public Overrides Function IsLegPriceTypeSupported(ByVal leg As OrderTemplateLeg, ByVal pricetype As PriceType) As Boolean
        ' For a null leg or the reference leg the base answer stands; for offset legs StopLimit
        ' and Maximum are refused.
        Dim bretval As Boolean = MyBase.IsLegPriceTypeSupported(leg, pricetype)
        If leg Is Nothing Then
            'Allow adding presumably
        ElseIf leg.PriceLevel = 0 Then
            'These are supported for the reference price
        Else
            ' Select Case True runs the first branch whose condition is true.
            Select Case True
                Case pricetype.Equals(PriceType.StopLimit)
                    'Not allow for profit target and loss limit legs
                    bretval = False
                Case pricetype.Equals(PriceType.Maximum)
                    'Not supported for loss limit leg
                    bretval = False
                Case Else
            End Select
        End If
        Return bretval
    End Function

    Public Overrides Function IsLegMaxShowSupported(ByVal leg As OrderTemplateLeg) As Boolean
        ' Max show is always allowed on the reference leg and never on offset legs, whatever the
        ' base says; a null leg keeps the base answer.
        Dim bretval As Boolean = MyBase.IsLegMaxShowSupported(leg)
        If leg Is Nothing Then
            'Allow adding presumably?
        ElseIf leg.PriceLevel = 0 Then
            bretval = True
        Else
            bretval = False
        End If
        Return bretval
    End Function

    Public Overrides Function IsValid(ByRef firstreason As String) As Boolean
        Dim bretval As Boolean = MyBase.IsValid(firstreason)
        Try
            ' A base failure returns at once, keeping the base's reason.
            If Not bretval Then Return bretval

            'Totals by buysell
            Dim nRedVolume As Integer = 0 'profit target orders - opposite direction from ref
            Dim nWhiteVolume As Integer = 0 'loss limit orders - same direction as ref
            Dim strRedBlue As String = ""

            ' With a Buy reference, a positive level counts as profit target and the rest as loss
            ' limit; with a reference whose BuySell value is -1, a negative level counts as profit
            ' target. Example: a Buy reference of volume 2 with legs at +4 (volume 2) and -4
            ' (volume 2) gives 2 and 2, which passes.
            For Each leg As OrderTemplateLeg In Legs.Values
                'Assume that the reference leg has a Price Level of zero, and so it is not included in the totals below
                If leg.PriceLevel <> 0 Then
                    If (RefLeg.BuySell = BuySell.Buy AndAlso leg.PriceLevel > 0) OrElse
          (CInt(RefLeg.BuySell) = -1 AndAlso leg.PriceLevel < 0) Then
                        nRedVolume += leg.Volume
                    Else
                        nWhiteVolume += leg.Volume
                    End If
                    ' The side label is set only when an offset leg exists, so with none it stays
                    ' empty in the message.
                    If RefLeg.BuySell = BuySell.Buy Then
                        strRedBlue = "red"
                    ElseIf CInt(RefLeg.BuySell) = -1 Then
                        strRedBlue = "blue"
                    End If
                End If
            Next

            bretval = True
            ' The profit target check runs first, and only the first failing reason is reported.
            If bretval AndAlso RefLeg.Volume <> nRedVolume Then
                firstreason = String.Format(ResourceManager.GetResourceString([GetType](), _
                    "The total quantity of the profit target legs in {0} must equal {1}."), _
                    strRedBlue, _
                    RefLeg.Volume)
                bretval = False
            End If

            If bretval AndAlso RefLeg.Volume <> nWhiteVolume Then
                firstreason = String.Format(ResourceManager.GetResourceString([GetType](), _
    "The total quantity of the loss limit legs in {0} must equal {1}."), _
        ResourceManager.GetResourceString([GetType](), "white"), _
        RefLeg.Volume)
                bretval = False
            End If

        Catch ex As Exception
            ' On an exception the current bretval is returned as it stood.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return bretval
    End Function

End Class
End Namespace
