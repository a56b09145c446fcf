' Two order template kinds are defined here. The first ties its legs to a market link. Its
' reference leg, the one with PriceLevel 0, is priced by the base class from the clicked price.
' Every other leg is priced from its PriceLevel, counted in market price increments. Validation
' splits those offset legs by sign relative to the reference leg's buy/sell, and each side's total
' volume must equal the reference volume. The batch template only fixes its type and uses no order
' link.
Namespace OrderTemplates.Templates
Public Class AutoOCOmOrderTemplate
    Inherits OrderSubmissionTemplateBase

    Public Sub New(uniqueid As String)
        MyBase.New(uniqueid)
    End Sub

    Public Overrides ReadOnly Property TemplateType As OrderTemplateType
        Get
            Return OrderTemplateType.AutoOCOm
        End Get
    End Property

    Public Overrides ReadOnly Property OrderLink As OrderLink
        Get
            Return OrderLink.Market
        End Get
    End Property

    ''' <summary>
    ''' Uses the same sign test that IsValid uses for its profit-target tally. A buy reference with
    ''' level +2 gives Stop, while level -2 or 0 gives Normal; a sell reference mirrors this.
    ''' </summary>
    Private Function GetExitOCORole(leg As OrderTemplateLeg) As OCORole

        ' the profit taking leg (the leg furthest from the market with the opposite buy/sell than the ref leg)
        ' is the stop leg, and all legs with the same buy/sell as the ref leg are profit taking legs...
        If (RefLeg.BuySell = BuySell.Buy AndAlso leg.PriceLevel > 0) OrElse (RefLeg.BuySell = BuySell.Sell AndAlso leg.PriceLevel < 0) Then
            Return OCORole.Stop
        Else
            Return OCORole.Normal
        End If

    End Function

    ''' <summary>
    ''' Returns True only when a price was produced. With no clicked price or no leg it returns
    ''' False and leaves the ByRef prices untouched.
    ''' </summary>
    Protected Overrides Function TryUpdateLegPrice(market As Market, priceclicked As Price?, leg As OrderTemplateLeg, reverse As Boolean, ByRef limitprice As Price?, ByRef stopprice As Price?, ByRef trailingprice As Price?) As Boolean

        Dim lbHandled As Boolean = False

        Try

            If priceclicked.HasValue AndAlso leg IsNot Nothing Then

                ' The reference leg takes its price from the clicked price through the base
                ' implementation.
                If leg.PriceLevel = 0 Then

                    lbHandled = MyBase.TryUpdateLegPrice(market, priceclicked, leg, reverse, limitprice, stopprice, trailingprice)

                Else

                    ' reverse flips the offset's sign: PriceLevel 4 gives +4 increments normally
                    ' and -4 when reversed.
                    Dim direction As Integer = 1
                    If reverse = True Then
                        direction = -1
                    End If

                    Dim resultLimitPrice As Price? = Nothing
                    Dim resultStopPrice As Price? = Nothing
                    Dim resultTrailingPrice As Price? = Nothing

                    Select Case leg.PriceType

                    Case PriceType.Limit

                        resultLimitPrice = Price.FromIncrements(market, leg.PriceLevel * direction)

                        If leg.IsTrailing = True Then
                            ' The trailing amount uses the absolute level, so level -3 gives a
                            ' 3-increment trail whatever the sign or reverse.
                            resultTrailingPrice = Price.FromIncrements(market, Math.Abs(leg.PriceLevel))
                        End If

                        lbHandled = True

                    Case PriceType.Stop, PriceType.Trailing

                        resultStopPrice = Price.FromIncrements(market, leg.PriceLevel * direction)

                        If leg.IsTrailing = True Then
                            resultTrailingPrice = Price.FromIncrements(market, Math.Abs(leg.PriceLevel))
                        End If

                        lbHandled = True

                    Case PriceType.StopLimit

                        resultStopPrice = Price.FromIncrements(market, leg.PriceLevel * direction)
                        If leg.PriceLevel = 0 Then
                            resultLimitPrice = Price.FromIncrements(market, leg.StopLimitLevel * direction * leg.BuySell)
                        End If

                        If leg.IsTrailing = True Then
                            resultTrailingPrice = Price.FromIncrements(market, Math.Abs(leg.PriceLevel))
                        End If

                        lbHandled = True

                    End Select

                    ' Only computed values are written back, so prices the caller already set
                    ' survive when a case yields nothing. A price type outside these cases also
                    ' leaves lbHandled False.
                    If resultLimitPrice.HasValue Then
                        limitprice = resultLimitPrice
                    End If

                    If resultStopPrice.HasValue Then
                        stopprice = resultStopPrice
                    End If

                    If resultTrailingPrice.HasValue Then
                        trailingprice = resultTrailingPrice
                    End If

                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return lbHandled

    End Function

    Public Overrides Function IsLegPriceTypeSupported(leg As OrderTemplateLeg, pricetype As PriceType) As Boolean

        ' Nothing or a reference leg keeps the base decision. An offset leg additionally cannot be
        ' StopLimit or QuoteAtClose.
        Dim lbResult As Boolean = MyBase.IsLegPriceTypeSupported(leg, pricetype)

        If leg IsNot Nothing AndAlso leg.PriceLevel <> 0 Then

            Select Case pricetype
            Case PriceType.StopLimit, PriceType.QuoteAtClose
                lbResult = False
            End Select

        End If

        Return lbResult

    End Function

    Public Overrides Function IsLegMaxShowSupported(leg As OrderTemplateLeg) As Boolean

        ' For any non-Nothing leg this replaces the base answer: only the reference leg, at level
        ' 0, supports max show.
        Dim lbResult As Boolean = MyBase.IsLegMaxShowSupported(leg)

        If leg IsNot Nothing Then

            If leg.PriceLevel = 0 Then
                lbResult = True
            Else
                lbResult = False
            End If

        End If

        Return lbResult

    End Function

    Public Overrides Function IsValid(ByRef firstreason As String) As Boolean

        ' The volume checks run only when the base validation passed, so the base's firstreason is
        ' kept otherwise.
        Dim lbValid As Boolean = MyBase.IsValid(firstreason)

        Try

            If lbValid = True Then

                ' Check total volume is consistent...
                Dim profittakersvolume As Integer = 0
                Dim losslimitersvolume As Integer = 0
                Dim motakecolor As String = ""

                ' Example: a buy reference of 10 with legs +5, +5 and -10 gives 10 profit and 10
                ' loss, which is valid. Legs +5 and -10 give 5 profit, so validation fails.
                For Each leg As OrderTemplateLeg In Legs.Values
                    If leg.PriceLevel <> 0 Then
                        If (RefLeg.BuySell = BuySell.Buy AndAlso leg.PriceLevel > 0) OrElse (RefLeg.BuySell = BuySell.Sell AndAlso leg.PriceLevel < 0) Then
                            profittakersvolume += leg.Volume
                        Else
                            losslimitersvolume += leg.Volume
                        End If
                        ' The colour named in the profit message is red for a buy reference and
                        ' blue for a sell. It stays empty if there are no offset legs.
                        If RefLeg.BuySell = BuySell.Buy Then
                            motakecolor = "red"
                        ElseIf RefLeg.BuySell = BuySell.Sell Then
                            motakecolor = "blue"
                        End If
                    End If
                Next

                lbValid = True

                ' The profit check runs first, so firstreason reports only the first mismatch
                ' found.
                If lbValid = True AndAlso RefLeg.Volume <> profittakersvolume Then
                    firstreason = String.Format(ResourceManager.GetResourceString(Me.GetType(), "The total quantity of the profit target legs in {0} must equal {1}."), motakecolor, RefLeg.Volume)
                    lbValid = False
                End If


                If lbValid = True AndAlso RefLeg.Volume <> losslimitersvolume Then
                    firstreason = String.Format(ResourceManager.GetResourceString(Me.GetType(), "The total quantity of the loss limit legs in {0} must equal {1}."), ResourceManager.GetResourceString(Me.GetType(), "white"), RefLeg.Volume)
                    lbValid = False
                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return lbValid

    End Function

End Class
End Namespace

Namespace OrderTemplates.Templates
''' <summary>
''' A template with no order link that adds nothing to the base beyond its type.
''' </summary>
Public Class BatchOrderTemplate
    Inherits OrderSubmissionTemplateBase

    Public Sub New(uniqueid As String)
        MyBase.New(uniqueid)
    End Sub

    Public Overrides ReadOnly Property TemplateType As OrderTemplateType
        Get
            Return OrderTemplateType.Batch
        End Get
    End Property

    Public Overrides ReadOnly Property OrderLink As OrderLink
        Get
            Return OrderLink.None
        End Get
    End Property

End Class

End Namespace
