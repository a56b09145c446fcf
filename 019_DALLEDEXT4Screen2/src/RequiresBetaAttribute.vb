''' <summary>
''' <seealso cref="BetaLevel"/>
''' </summary>
Public Class RequiresBetaAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' Read-only field, set only by the constructor from the attribute argument.
    ''' </summary>
    Public ReadOnly BetaLevel As BetaLevel

    Public Sub New(penBetaLevel As BetaLevel)
        Me.BetaLevel = penBetaLevel
    End Sub

End Class
