' Wraps one market depth snapshot so it can be raised through a standard .NET event. The depth is
' set in the constructor and can only be read after that.
Namespace OptionSheet.EventArgs

    Public Class MarketDepthUpdateEventArgs
        Inherits System.EventArgs

        Public Sub New(poDepth As DALLEDEX.APIPlus.MarketDepth)
            moDepth = poDepth
        End Sub

#Region " Public Properties "

        Public ReadOnly Property Depth As DALLEDEX.APIPlus.MarketDepth
            Get
                Return moDepth
            End Get
        End Property
        Private moDepth As DALLEDEX.APIPlus.MarketDepth

#End Region

    End Class

End Namespace
