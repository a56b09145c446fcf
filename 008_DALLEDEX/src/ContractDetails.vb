''' <summary>
''' The extra contract details the server sends as JSON (MsgContractDetails2.DetailsJSON).
''' </summary>
Public Class ContractDetails

    ''' <summary>How the strikes of an option contract relate to its underlying.</summary>
    Public Class StrikeDetails
        ''' <summary>Contract whose prices the strikes are quoted in (empty: the underlying itself).</summary>
        Public Property ReferenceExchangeID As String = ""
        Public Property ReferenceContractID As String = ""
        ''' <summary>Strike units to price units; 0 means 1.</summary>
        Public Property ReferenceRatio As Double = 0
        ''' <summary>The pricing model (an OptionsMath.ModelType value).</summary>
        Public Property ModelType As Integer = 0
    End Class

    Public Property Strike As New StrikeDetails

End Class

''' <summary>
''' The strike of an option market, as read from the market's details.
''' </summary>
Public Class MarketStrikeDetails

    ''' <summary>The strike in the contract's strike units; Nothing when the market has none.</summary>
    Public Property StrikePrice As Double?
    ''' <summary>The strike as the exchange writes it.</summary>
    Public Property StrikePriceDisplay As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal pdblStrikePrice As Double?, ByVal psStrikePriceDisplay As String)
        StrikePrice = pdblStrikePrice
        StrikePriceDisplay = If(psStrikePriceDisplay, "")
    End Sub

    Public Overrides Function ToString() As String
        Return StrikePriceDisplay
    End Function

End Class
