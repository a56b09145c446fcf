' Carries an at-the-money cash value, which may be absent, and an unrounded display price string,
' both fixed at construction and exposed read-only.
Namespace OptionSheet.EventArgs
    Public Class AtTheMoneyChangedEventArgs
        Inherits System.EventArgs

        Private mdblATMCash As Double?
        ''' <summary>
        ''' The constructor always overwrites this default.
        ''' </summary>
        Private mstrUnroundedDisplayPrice As String = ""

        Sub New(ByVal atmcash As Double?, ByVal unroundeddisplayprice As String)
            mdblATMCash = atmcash
            mstrUnroundedDisplayPrice = unroundeddisplayprice
        End Sub

        Public ReadOnly Property ATMCash As Double?
            Get
                Return mdblATMCash
            End Get
        End Property

        Public ReadOnly Property UnroundedDisplayPrice As String
            Get
                Return mstrUnroundedDisplayPrice
            End Get
        End Property


    End Class
End Namespace
