''' <summary>
''' SortedLists are Threadsafe for read only operations so long as no enumeration is attempted during updates.
''' Many calculations are performed in this subroutine so it is worth the effort to make it threadsafe.
'''   Threads could be updating while the GridController is enumerating to draw the Form UI (which it does hundreds of times per second)
'''   Very important that the GridController not fail to draw. 
'''   Locks within GridController can cause the UI to hang or not update.
'''   GridController only reads SortedList (just dont enumerate simultaneously)
''' </summary>
Public Class Snapshot
    ''' <summary>
    ''' Fields are set only in the constructor, but the lists passed in are stored by reference, not
    ''' copied.
    ''' </summary>
    Public ReadOnly UnderlyingElectronicCash As Double?
    Public ReadOnly UnderlyingSettlementCash As Double?
    Public ReadOnly UnderlyingClosestStrikeCash As Double?
    Public ReadOnly UnderlyingCash As Double?
    Public ReadOnly TimeInYears As Double?
    ''' <summary>
    ''' Empty defaults mean readers never see Nothing for a knot list.
    ''' </summary>
    Public ReadOnly SettlementKnots As New SortedList(Of Double, VolatilityItem)
    Public ReadOnly ElectronicKnots As New SortedList(Of Double, VolatilityItem)
    Public ReadOnly SettlementKnotsWithMinTick As New SortedList(Of Double, VolatilityItem)
    Public ReadOnly ElectronicKnotsWithMinTick As New SortedList(Of Double, VolatilityItem)
    Public ReadOnly SettlementComplete As Boolean
    Public ReadOnly ElectronicComplete As Boolean
    ''' <summary>
    ''' Leaves all values Nothing, all lists empty and both flags False.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Parameter order differs from field order: underlyingcash precedes closest strike and
    ''' electronic precedes settlement.
    ''' </summary>
    Public Sub New(underlyingelectroniccash As Double?, underlyingsettlementcash As Double?, underlyingcash As Double?, underlyingcloseststrikecash As Double?, timeinyears As Double?, electronic As SortedList(Of Double, VolatilityItem), settlement As SortedList(Of Double, VolatilityItem), electronicwithmintick As SortedList(Of Double, VolatilityItem), settlementwithmintick As SortedList(Of Double, VolatilityItem))
        UnderlyingElectronicCash = underlyingelectroniccash
        UnderlyingSettlementCash = underlyingsettlementcash
        UnderlyingCash = underlyingcash
        UnderlyingClosestStrikeCash = underlyingcloseststrikecash
        TimeInYears = timeinyears
        If Not electronic Is Nothing Then
            ElectronicKnots = electronic
        End If
        If Not settlement Is Nothing Then
            SettlementKnots = settlement
        End If
        If Not electronicwithmintick Is Nothing Then
            ElectronicKnotsWithMinTick = electronicwithmintick
        End If
        If Not settlementwithmintick Is Nothing Then
            SettlementKnotsWithMinTick = settlementwithmintick
        End If
        ' A side is complete only with time, its underlying cash and at least one knot. The
        ' min-tick lists play no part.
        If timeinyears.HasValue Then
            If underlyingsettlementcash.HasValue AndAlso Not settlement Is Nothing AndAlso settlement.Count > 0 Then
                SettlementComplete = True
            End If
            If underlyingelectroniccash.HasValue AndAlso Not electronic Is Nothing AndAlso electronic.Count > 0 Then
                ElectronicComplete = True
            End If
        End If
    End Sub
End Class
