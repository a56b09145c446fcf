' Orders strategy legs by strike ascending, then expiry ascending, then put before call. MarketID
' is the final tiebreak, and the only key when either leg lacks a Market. A missing strike counts
' as the default value. Any exception is written to trace, and Compare then returns 0, the Integer
' default.
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionStrategies
    Friend Class OptionStrategyLegComparer
        Implements IComparer(Of IStrategyLeg)
        Public Function Compare(ByVal x As IStrategyLeg, ByVal y As IStrategyLeg) As Integer Implements System.Collections.Generic.IComparer(Of IStrategyLeg).Compare
            Try

                If x.Market Is Nothing OrElse y.Market Is Nothing Then
                    Return x.MarketID.CompareTo(y.MarketID)
                ElseIf x.Market.StrikePriceValue.GetValueOrDefault < y.Market.StrikePriceValue.GetValueOrDefault Then
                    Return -1
                ElseIf x.Market.StrikePriceValue.GetValueOrDefault > y.Market.StrikePriceValue.GetValueOrDefault Then
                    Return 1
                ElseIf x.Market.ExpiryDate < y.Market.ExpiryDate Then
                    Return -1
                ElseIf x.Market.ExpiryDate > y.Market.ExpiryDate Then
                    Return 1
                Else
                    'same strike and expiry date
                    'so prob a 1x2
                    If (x.Market.ContractType = ContractType.Put) And (y.Market.ContractType = ContractType.Call) Then
                        Return -1
                    ElseIf (x.Market.ContractType = ContractType.Call) And (y.Market.ContractType = ContractType.Put) Then
                        Return 1
                    Else
                        Return x.MarketID.CompareTo(y.MarketID)
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Carries the reason a strategy calculation was disqualified; it is fixed at construction and
    ''' defaults to None.
    ''' </summary>
    Friend Class StrategyCalculationEventArgs
        Inherits EventArgs

        Private meDQReason As DisqualifyingReason = DisqualifyingReason.None

        Public Sub New(ByVal eDQReason As DisqualifyingReason)
            meDQReason = eDQReason
        End Sub

        Public ReadOnly Property DisqualifyingReason() As DisqualifyingReason
            Get
                Return meDQReason
            End Get
        End Property
    End Class
End Namespace
