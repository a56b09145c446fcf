' Holds a step size, a fixed up-or-down direction and a current adjustment, and computes the net
' adjustment as the current amount plus the step, signed by direction.
Namespace OptionSheet
Public Class IncrementVolatility
    Private mIsIncrementUp As Boolean
    Private mAdjustmentIncrement As Double
    Private mNetAdjustment As Double
    Private mCurrentAmountOfAdj As Double

    Sub New(ByVal IsIncrementUp As Boolean, ByVal AdjustmentIncrement As Double, ByVal CurrentAmountOfAdj As Double)
        Me.mIsIncrementUp = IsIncrementUp
        Me.mAdjustmentIncrement = AdjustmentIncrement
        Me.mCurrentAmountOfAdj = CurrentAmountOfAdj
    End Sub

    Public ReadOnly Property IsIncrementUp() As Boolean
        Get
            Return mIsIncrementUp
        End Get
    End Property

    Public Property AdjustmentIncrement() As Double
        Get
            ' Reading normalises the stored field itself, so a negative value set earlier becomes
            ' positive.
            mAdjustmentIncrement = System.Math.Abs(mAdjustmentIncrement)
            Return mAdjustmentIncrement
        End Get
        Set(ByVal value As Double)
            mAdjustmentIncrement = value
        End Set
    End Property


    Public Property CurrentAmountOfAdj() As Double
        Get
            Return mCurrentAmountOfAdj
        End Get
        Set(ByVal value As Double)
            mCurrentAmountOfAdj = value
        End Set
    End Property

    Public Property NetAdjustment() As Double
        Get
            mAdjustmentIncrement = System.Math.Abs(mAdjustmentIncrement)
            If Not IsIncrementUp Then
                ' This leaves the field negative until the next read re-applies Abs. Example: step
                ' 0.5, current 2, down gives 2 + (-0.5) = 1.5.
                mAdjustmentIncrement *= -1
            End If
            mNetAdjustment = CurrentAmountOfAdj + mAdjustmentIncrement
            Return mNetAdjustment
        End Get
        Set(ByVal value As Double)
            ' A value set here is replaced whenever the getter recomputes.
            mNetAdjustment = value
        End Set
    End Property

End Class
End Namespace
