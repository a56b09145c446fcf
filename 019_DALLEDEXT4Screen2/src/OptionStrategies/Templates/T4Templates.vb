Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates

    ' The T4 set names these strategies as the CME set does; they are the same templates.

    ''' <summary>A call and a put at different strikes, both on one side.</summary>
    Friend Class StrangleTemplate
        Inherits CME.StrangleTemplate
    End Class

    ''' <summary>A call and a put at one strike, both on one side.</summary>
    Friend Class StraddleTemplate
        Inherits CME.StraddleTemplate
    End Class

    ''' <summary>Three options of one type, one side against the other two.</summary>
    Friend Class ThreeWayTemplate
        Inherits CME.ThreeWayTemplate
    End Class

    ''' <summary>The Christmas tree: one strike bought against two further strikes sold.</summary>
    Friend Class TreeTemplate
        Inherits CME.XmasTreeTemplate

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Tree")
            End Get
        End Property
    End Class

    ''' <summary>Two options of one type at different strikes, both on one side (the CME double).</summary>
    Friend Class StupidTemplate
        Inherits CME.DoubleTemplate

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Stupid")
            End Get
        End Property
    End Class

    ''' <summary>A straddle against a straddle in another expiry (the CME horizontal straddle).</summary>
    Friend Class StraddleSwapTemplate
        Inherits CME.HorizontalStraddleTemplate

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "StraddleSwap")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Two options of one type on opposite sides (vertical, calendar or diagonal). Buy-biased buys
    ''' the dearer leg and sells the cheaper one.
    ''' </summary>
    Friend Class SpreadTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Spread")
            End Get
        End Property

        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                ret = poLegs(0).Market.ContractType = poLegs(1).Market.ContractType AndAlso poLegs(0).MarketID <> poLegs(1).MarketID
                If ret AndAlso CheckBuySell Then ret = (poLegs(0).BuySell <> poLegs(1).BuySell)
            End If
            Return ret
        End Function

        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    poLegs.Sort(New SpreadPremiumComparer)
                    poLegs(0).BuySell = If(buySideBiased, BuySell.Sell, BuySell.Buy)
                    poLegs(1).BuySell = If(buySideBiased, BuySell.Buy, BuySell.Sell)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function IsBuySideBiased(poLegs As List(Of IStrategyLeg)) As Boolean
            If poLegs Is Nothing OrElse poLegs.Count < 2 Then Return True
            Dim legs As New List(Of IStrategyLeg)(poLegs)
            legs.Sort(New SpreadPremiumComparer)
            Return legs(1).BuySell = BuySell.Buy
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Return False
        End Function
    End Class
End Namespace
