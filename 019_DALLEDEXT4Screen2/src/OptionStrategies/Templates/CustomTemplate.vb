' Fallback template that accepts any non-empty set of legs and keeps their sides relative to one
' another, flipping every leg at once to match the requested bias. The bias is read from the first
' leg alone, and the CME sort reuses the applicability check and the side assignment with a
' buy-side bias.
Imports T4.Usertype

Namespace OptionStrategies.Templates

    Friend Class CustomTemplate
        Inherits StrategyTemplateBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Generic")
            End Get
        End Property

        Public Overrides Function IsApplicable(poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            ' Leg count, leg kind and sides are not checked; any non-empty list qualifies, and the
            ' buy/sell flag is ignored.
            If (poLegs IsNot Nothing AndAlso poLegs.Count > 0) Then ret = True
            Return ret
        End Function

        Public Overrides Sub ApplyStrategy(ByRef legs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If Not legs Is Nothing AndAlso legs.Count > 0 Then
                    Dim bNeedsTweak As Boolean = False
                    ' Example: legs Buy, Sell, Buy with False requested read as buy-side biased,
                    ' so they become Sell, Buy, Sell. Undefined legs stay Undefined.
                    If (buySideBiased <> IsBuySideBiased(legs)) Then bNeedsTweak = True
                    If bNeedsTweak Then
                        For Each leg As IStrategyLeg In legs
                            If leg.BuySell = BuySell.Buy Then
                                leg.BuySell = BuySell.Sell
                            ElseIf leg.BuySell = BuySell.Sell Then
                                leg.BuySell = BuySell.Buy
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub test(blah As System.Collections.Generic.List(Of IStrategyLeg))
        End Sub


        Public Overrides Function IsBuySideBiased(legs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = True
            Try
                If Not legs Is Nothing AndAlso legs.Count > 0 Then
                    ' Only the first leg decides; an empty or Nothing list reports True.
                    ret = (legs(0).BuySell = BuySell.Buy)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = False
            Try
                ' Forces a buy-side bias, so a first leg with a defined side ends up bought; an
                ' empty list returns False without changes.
                If IsApplicable(poLegs, True) Then
                    ApplyStrategy(poLegs, True)
                    ret = True
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function
    End Class
End Namespace
