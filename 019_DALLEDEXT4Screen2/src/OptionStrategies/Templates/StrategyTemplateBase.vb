Namespace OptionStrategies.Templates

    ''' <summary>
    ''' Base of the strategy templates: a template recognises a set of legs (IsApplicable), gives
    ''' them their sides (ApplyStrategy), says which way they lean (IsBuySideBiased) and may put
    ''' them in the order the exchange lists them (SortToCMEStandards).
    ''' </summary>
    Friend MustInherit Class StrategyTemplateBase

        Public Sub New()
        End Sub

        Public MustOverride ReadOnly Property name As String

        Public MustOverride Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean

        Public MustOverride Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)

        ''' <summary>
        ''' Applies the template keeping the side the legs lean to now.
        ''' </summary>
        Public Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg))
            ApplyStrategy(poLegs, IsBuySideBiased(poLegs))
        End Sub

        ''' <summary>
        ''' True when the first leg, in strike/expiry order, is bought.
        ''' </summary>
        Public Overridable Function IsBuySideBiased(poLegs As List(Of IStrategyLeg)) As Boolean
            If poLegs Is Nothing OrElse poLegs.Count = 0 Then Return True
            Dim legs As New List(Of IStrategyLeg)(poLegs)
            legs.Sort(New OptionStrategyLegComparer)
            Return legs(0).BuySell = BuySell.Buy
        End Function

        Public MustOverride Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean

        ''' <summary>
        ''' The template's name, led by the leg ratios ("1x2 Fly") when the legs are not all of
        ''' one ratio.
        ''' </summary>
        Public Overridable Function GetDisplayName(legs As List(Of IStrategyLeg)) As String
            If legs IsNot Nothing AndAlso legs.Count > 1 AndAlso legs.Exists(Function(l) l.Ratio <> legs(0).Ratio) Then
                Return String.Join("x", legs.Select(Function(l) l.Ratio.ToString)) & " " & name
            End If
            Return name
        End Function

        Public Function AllOptionLegs(poLegs As List(Of IStrategyLeg)) As Boolean
            If poLegs Is Nothing Then Return False
            For Each leg As IStrategyLeg In poLegs
                If Not leg.IsOption Then Return False
            Next
            Return True
        End Function

        Public Function GetOptionLegs(poLegs As List(Of IStrategyLeg)) As List(Of IStrategyLeg)
            If poLegs Is Nothing Then Return New List(Of IStrategyLeg)
            Return poLegs.FindAll(Function(l) l.IsOption)
        End Function

        Public Overrides Function ToString() As String
            Return name
        End Function
    End Class
End Namespace
