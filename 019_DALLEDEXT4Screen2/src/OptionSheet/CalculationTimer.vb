' Schedules a Tick event on a worker thread that fires once per interval and re-arms only after
' the handlers return, so ticks never overlap. Start arms the one-shot System.Threading.Timer,
' moTimer_Tick disarms it and raises Tick, and the Finally block re-arms it unless Stop or Dispose
' intervened. A negative interval creates no timer at all; callers then raise Tick by hand through
' InvokeTimer. Start, Stop, the tick callback and Dispose coordinate through mblnIsActive and
' mblnStopRequested.
Imports System.Threading

Namespace OptionSheet

    Public Class CalculationTimer
        Implements IDisposable

        Private moTimer As System.Threading.Timer
        Private mblnIsActive As Boolean
        Private mblnStopRequested As Boolean
        Private miInterval As Integer

#Region " New "

        ''' <summary>
        ''' Intervals from 0 to 50 ms throw, and exactly 50 is rejected because the test is strictly
        ''' greater. A negative value selects manual mode, where IsActive reports True and Start has
        ''' no timer to arm.
        ''' </summary>
        Public Sub New(ByVal interval As Integer)
            If interval < 0 Then
                mblnIsActive = True
                miInterval = -1
                moTimer = Nothing
            ElseIf (interval > 50) Then
                miInterval = interval
                ' Created disarmed, with both due time and period infinite, so nothing fires until
                ' Start is called.
                moTimer = New System.Threading.Timer(AddressOf moTimer_Tick, Nothing, Timeout.Infinite, Timeout.Infinite)
            Else
                Throw New Exception("CalculationTimer::New interval must be greater then 50ms.")
            End If
        End Sub
        Private mbIsDisposed As Boolean = False

#End Region

#Region " Properties "

        Public ReadOnly Property Interval() As Integer
            Get
                Return miInterval
            End Get
        End Property

#End Region

#Region " Timer "

        ''' <summary>
        ''' Clearing mblnIsActive and disarming before raising Tick means a slow handler delays the
        ''' next tick instead of stacking another callback.
        ''' </summary>
        Private Sub moTimer_Tick(ByVal stateinfo As Object)
            Try
                If Not mbIsDisposed AndAlso mblnIsActive Then
                    mblnIsActive = False
                    moTimer.Change(Timeout.Infinite, Timeout.Infinite)
                    RaiseEvent Tick()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' Re-arms for one more interval after every callback, including one whose handler
                ' threw.
                If Not mbIsDisposed AndAlso Not mblnStopRequested Then Start()
            End Try
        End Sub

#End Region

#Region " Public Methods "

        Public Sub Start()
            mblnStopRequested = False
            If moTimer IsNot Nothing AndAlso Not mblnIsActive Then
                mblnIsActive = True
                moTimer.Change(miInterval, Timeout.Infinite)
            End If
        End Sub

        Public Sub [Stop]()
            mblnStopRequested = True
            If moTimer IsNot Nothing AndAlso mblnIsActive Then
                mblnIsActive = False
                moTimer.Change(Timeout.Infinite, Timeout.Infinite)
            End If
        End Sub

        Public Sub InvokeTimer()
            If miInterval < 0 Then
                RaiseEvent Tick()
            End If
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property IsActive() As Boolean
            Get
                Return mblnIsActive
            End Get
        End Property

#End Region

#Region " IDisposable "

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If Not mbIsDisposed Then
                    mbIsDisposed = True
                    If moTimer IsNot Nothing Then
                        [Stop]()
                        moTimer.Dispose()
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region " Events "

        Public Event Tick()

#End Region

    End Class

End Namespace
