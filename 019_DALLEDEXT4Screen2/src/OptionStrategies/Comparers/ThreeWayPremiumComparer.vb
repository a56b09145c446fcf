' Orders strategy legs for a premium-based view. Legs that are Nothing come first, and legs
' without a Market fall back to MarketID order. Otherwise puts come before calls, and legs without
' a premium come before priced ones. Priced legs of the same kind are ordered by premium, each
' converted with ToRealDecimal against its own market, so calls run from highest premium to lowest
' and puts from lowest to highest.
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionStrategies.Comparers
    Friend Class ThreeWayPremiumComparer
        Implements IComparer(Of IStrategyLeg)

        Public Function Compare(ByVal x As IStrategyLeg, ByVal y As IStrategyLeg) As Integer Implements System.Collections.Generic.IComparer(Of IStrategyLeg).Compare
            ' A Nothing leg sorts before any real leg, and two Nothing legs are equal.
            If x Is Nothing And y Is Nothing Then
                Return 0
            ElseIf x Is Nothing And y IsNot Nothing Then
                Return -1
            ElseIf x IsNot Nothing And y Is Nothing Then
                Return 1
            End If

            ' Without both Market objects neither contract type nor premium can be read, so the
            ' market IDs decide.
            If x.Market Is Nothing OrElse y.Market Is Nothing Then
                Return x.MarketID.CompareTo(y.MarketID)
            ElseIf (x.Market.ContractType = ContractType.Call) And (y.Market.ContractType = ContractType.Put) Then
                'calls always the opposite of puts
                Return 1
            ElseIf (x.Market.ContractType = ContractType.Put) And (y.Market.ContractType = ContractType.Call) Then
                Return -1
            ElseIf Not x.PremiumPrice.HasValue AndAlso Not y.PremiumPrice.HasValue Then
                ' Both legs lack a premium, so they tie; the next two branches put the unpriced
                ' leg first.
                Return 0
            ElseIf Not x.PremiumPrice.HasValue AndAlso y.PremiumPrice.HasValue Then
                Return -1
            ElseIf x.PremiumPrice.HasValue AndAlso Not y.PremiumPrice.HasValue Then
                Return 1
            Else
                If Not x.PremiumPrice.HasValue AndAlso Not y.PremiumPrice.HasValue Then
                    Return 0
                ElseIf Not x.PremiumPrice.HasValue AndAlso y.PremiumPrice.HasValue Then
                    Return -1
                ElseIf x.PremiumPrice.HasValue AndAlso Not y.PremiumPrice.HasValue Then
                    Return 1
                Else
                    ' Only x's contract type is checked, because a call paired with a put has
                    ' already returned above. Example for calls: x=3.0 against y=5.0 returns 1, so
                    ' 5.0 sorts first.
                    If x.Market.ContractType = ContractType.Call Then
                        'calls sorted highest to lowest
                        If x.PremiumPrice.Value.ToRealDecimal(x.Market) < y.PremiumPrice.Value.ToRealDecimal(y.Market) Then
                            Return 1
                        Else
                            Return -1
                        End If
                    ElseIf x.Market.ContractType = ContractType.Put Then
                        'puts sorted lowest to highest
                        If x.PremiumPrice.Value.ToRealDecimal(x.Market) > y.PremiumPrice.Value.ToRealDecimal(y.Market) Then
                            ' Example for puts: x=5.0 against y=3.0 returns 1, so 3.0 sorts first.
                            Return 1
                        Else
                            Return -1
                        End If
                    End If
                End If
            End If

        End Function
    End Class
End Namespace
