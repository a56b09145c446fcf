''' <summary>
''' Event arguments that gather whether any handler needs a market-by-order subscription;
''' SubscribeMBO ORs each answer in, so once True it stays True.
''' </summary>
Public Class MarketCheckSubscriptionMBOEventArgs
    Inherits EventArgs

    Public ReadOnly Property MBONeeded
        Get
            Return mbMBONeeded
        End Get
    End Property
    Private mbMBONeeded As Boolean = False

    Public Sub New(Optional pbSubscribe As Boolean = False)
        mbMBONeeded = pbSubscribe
    End Sub

    Public Sub SubscribeMBO(pbSubscribe As Boolean)
        mbMBONeeded = mbMBONeeded Or pbSubscribe
    End Sub

End Class
