Namespace OptionSheet.EventArgs

    ''' <summary>
    ''' Carries an optional reference price and an optional float rate to handlers of a float-rate
    ''' change; the constructor sets both, and read-only properties expose them.
    ''' </summary>
    Public Class FloatRateChangedEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' Either value may be Nothing, and both are kept exactly as passed.
        ''' </summary>
        Public Sub New(referenceprice As System.Nullable(Of Price), floatrate As System.Nullable(Of Double))
            mdblFloatRate = floatrate
            moReferencePrice = referenceprice
        End Sub

#Region " Public Properties "

        Public ReadOnly Property FloatRate As System.Nullable(Of Double)
            Get
                Return mdblFloatRate
            End Get
        End Property
        ''' <summary>
        ''' Written only in the constructor, so every handler reads the same value.
        ''' </summary>
        Private mdblFloatRate As System.Nullable(Of Double)

        Public ReadOnly Property ReferencePrice As System.Nullable(Of Price)
            Get
                Return moReferencePrice
            End Get
        End Property
        ''' <summary>
        ''' Price must be a structure, since Nullable wraps only value types.
        ''' </summary>
        Private moReferencePrice As System.Nullable(Of Price)

#End Region

    End Class

End Namespace
