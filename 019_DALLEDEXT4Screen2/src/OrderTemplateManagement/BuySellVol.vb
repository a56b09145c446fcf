' Holds a buy/sell side with an optional volume and level, all left unset by the parameterless
' constructor.
Namespace OrderTemplateManagement
    Public Class BuySellVol
        Public BuySell As BuySell = 0
        Public Volume As Integer? = Nothing
        Public Level As Integer? = Nothing

        Public Sub New()

        End Sub

        Public Sub New(buysell As BuySell, volume As Integer, level As Integer)
            Me.BuySell = buysell
            Me.Volume = volume
            Me.Level = level
        End Sub
    End Class

End Namespace
