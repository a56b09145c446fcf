''' <summary>
''' Legs are the individual pairs that make up a strategy. If your strategy has multiple legs then you will
''' want a MarketLeg object for each.
''' </summary>
''' <remarks>
''' Note that a Legged Market may not always contain leg definitions for every leg - particularly for
''' strategies with more than one leg. This is due to latency and data feed issues meaning that when we
''' first become aware of a legged market we may only have some of the details. As we continue to receive
''' data more leg definitions will be provided.
''' </remarks>
Public Class MarketLeg
    ''' <summary>
    ''' Values are stored exactly as received. Delta may be Nothing and Price may have no value when
    ''' the feed did not supply them.
    ''' </summary>
    Friend Sub New(ByVal poLegMarket As APIPlus.Market, ByVal piVolume As Integer, ByVal psDelta As String, ByVal poPrice As Price?, ByVal piGroup As Integer)
        moMarket = poLegMarket
        miVolume = piVolume
        msDelta = psDelta
        moPrice = poPrice
        miGroup = piGroup
    End Sub
    ''' <summary>
    ''' The market for this leg.
    ''' </summary>
    Public ReadOnly Property Market As APIPlus.Market
        Get
            Return moMarket
        End Get
    End Property

    Private moMarket As APIPlus.Market
    ''' <summary>
    ''' The traded volume for this leg. For example a time spread of one Bid and two Offers would be
    ''' -1 in one month and +2 in the other.
    ''' </summary>
    Public ReadOnly Property Volume As Integer
        Get
            ' The sign gives the side and the size gives the ratio. Descriptions write +1 and -1
            ' as a bare sign, and larger sizes as, for example, +2x.
            Return miVolume
        End Get
    End Property
    Private miVolume As Integer

    ''' <summary>
    ''' If supplied, the traded delta for the leg. For example in a 2:1 ratio.
    ''' </summary>
    Public ReadOnly Property Delta As String
        Get
            Return msDelta
        End Get
    End Property
    ''' <summary>
    ''' If supplied, the traded price for the leg. For example this can be used to distinguish different legs
    ''' within a covered spread.
    ''' </summary>
    Public ReadOnly Property Price As Price?
        Get
            Return moPrice
        End Get
    End Property
    ''' <summary>
    ''' The group that this leg belongs to.
    ''' </summary>
    Public ReadOnly Property Group As Integer
        Get
            Return miGroup
        End Get
    End Property
    ''' <summary>
    ''' These fields are set only in the constructor, so a leg does not change after it is created.
    ''' </summary>
    Private msDelta As String
    Private moPrice As Price?
    Private miGroup As Integer

End Class
