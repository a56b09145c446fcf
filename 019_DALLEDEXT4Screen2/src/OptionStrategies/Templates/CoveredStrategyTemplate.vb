' Wraps another option strategy template so that it can also handle legs that are not options,
' such as an underlying future. Option legs are split out and given to the wrapped template for
' matching, bias detection and side assignment. Future legs have their sides flipped together when
' the bias read from the incoming option legs differs from the requested one. The wrapped template
' is fixed at construction and used by every call.
Imports T4.Usertype

Namespace OptionStrategies.Templates

    Friend Class CoveredStrategyTemplate
        Inherits StrategyTemplateBase


        ''' <summary>
        ''' Template that judges and assigns the option legs; set once in the constructor and never
        ''' replaced.
        ''' </summary>
        Dim moOptionTemplate As StrategyTemplateBase = Nothing


        Public Sub New(underlyingtemplate As StrategyTemplateBase)
            MyBase.New()
            If underlyingtemplate Is Nothing Then Throw New Exception("CoveredStrategyTemplate - UnderlyingTemplate cannot be nothing")
            moOptionTemplate = underlyingtemplate
        End Sub

        Public Overrides ReadOnly Property name As String
            Get
                ' The resource key is the wrapped template's name with a fixed character in front,
                ' so each wrapped template gets its own covered name.
                Return ResourceManager.GetResourceString(Me.GetType(), $"©{moOptionTemplate.name}")
            End Get
        End Property
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            ' A list qualifies only if it has at least one non-option leg; its option legs must
            ' then satisfy the wrapped template, with the buy/sell flag passed through.
            If Not AllOptionLegs(poLegs) Then
                Dim oopts As New List(Of IStrategyLeg)
                oopts.AddRange(GetOptionLegs(poLegs))
                ret = moOptionTemplate.IsApplicable(oopts, CheckBuySell)
            End If
            Return ret
        End Function

        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing Then
                    Dim oopts As List(Of IStrategyLeg) = poLegs.FindAll(Function(a) a.IsOption)
                    Dim ufutures As List(Of IStrategyLeg) = poLegs.FindAll(Function(a) a.IsFuture)

                    ' Both checks read the option legs before the wrapped template reassigns their
                    ' sides, so they describe the sides the caller supplied.
                    Dim bisvalidlegs As Boolean = moOptionTemplate.IsApplicable(oopts, True)
                    Dim bisbuysidebiased As Boolean = moOptionTemplate.IsBuySideBiased(oopts)

                    ' Stays True only when every leg, futures included, already has a defined
                    ' side; a single Undefined leg leaves the futures untouched below.
                    Dim bbuysall As Boolean = True
                    For Each leg As IStrategyLeg In poLegs
                        If leg.BuySell <> BuySell.Undefined Then
                        Else
                            bbuysall = False
                            Exit For
                        End If
                    Next

                    moOptionTemplate.ApplyStrategy(oopts, buySideBiased)

                    If bbuysall AndAlso bisvalidlegs Then
                        For Each leg As IStrategyLeg In ufutures
                            ' The first branch holds when the detected bias equals the requested
                            ' one, so futures flip only on a mismatch. Example: the options
                            ' arrived sell-side biased and True is requested, so a bought future
                            ' becomes sold.
                            If (bisbuysidebiased = False OrElse buySideBiased) AndAlso (bisbuysidebiased OrElse buySideBiased = False) Then
                            Else
                                If leg.BuySell = BuySell.Buy Then
                                    leg.BuySell = BuySell.Sell
                                ElseIf leg.BuySell = BuySell.Sell Then
                                    leg.BuySell = BuySell.Buy
                                End If
                            End If
                        Next
                    End If

                    ' The caller's list is rebuilt with option legs first, then futures; legs that
                    ' are neither are not added back.
                    poLegs.Clear()
                    poLegs.AddRange(oopts)
                    poLegs.AddRange(ufutures)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function IsBuySideBiased(poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = True
            Try
                If Not poLegs Is Nothing Then
                    ' Returns True for a Nothing list or when an exception is logged.
                    ret = moOptionTemplate.IsBuySideBiased(GetOptionLegs(poLegs))
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Return False
        End Function
    End Class
End Namespace
