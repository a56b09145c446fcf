' Carries two Double-keyed sets of volatility items, one for settlement and one for current
' values, plus a snapshot result, to event handlers. All three are set once in the constructor and
' exposed only through read-only properties.
Imports DALLEDEX.APIPlus
Imports System.Collections.Generic

Namespace ModelManagement.EventArgs

    Public Class FitCalculatorEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' SortedList keeps entries in ascending key order, so handlers reading either set see the
        ''' items already sorted by key.
        ''' </summary>
        Private moSettleVols As SortedList(Of Double, VolatilityItem)
        Private moCurrentVols As SortedList(Of Double, VolatilityItem)
        ''' <summary>
        ''' The None default never survives construction, because the only constructor overwrites
        ''' it.
        ''' </summary>
        Private meSnapshotResult As SnapshotResult = SnapshotResult.None

        ''' <summary>
        ''' Both lists are kept by reference, so a handler that changes them changes the lists the
        ''' raiser passed in.
        ''' </summary>
        Public Sub New(settles As SortedList(Of Double, VolatilityItem), current As SortedList(Of Double, VolatilityItem), result As SnapshotResult)
            moSettleVols = settles
            moCurrentVols = current
            meSnapshotResult = result
        End Sub

        Public ReadOnly Property SettlementImpliedVolatilities() As SortedList(Of Double, VolatilityItem)
            Get
                Return moSettleVols
            End Get
        End Property

        Public ReadOnly Property CurrentImpliedVolatilities() As SortedList(Of Double, VolatilityItem)
            Get
                Return moCurrentVols
            End Get
        End Property

        Public ReadOnly Property SnapshotResult() As SnapshotResult
            Get
                Return meSnapshotResult
            End Get
        End Property

    End Class

End Namespace
