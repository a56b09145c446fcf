''' <summary>
''' Records, for one market, the lowest and highest values seen of three profit measures: UPL
''' against bid or offer, UPLT against the last trade, and UPLS against settlement. Each extreme
''' also keeps the moment it was reached, plus the prices, average open price and net in force at
''' that moment. Instances have no public setters. CreateUPLExtremes copies the current record into
''' a new one and applies one sample to all three measures, so the caller replaces its reference
''' with the returned object. GetSummary turns whichever extremes exist into readable text.
''' </summary>
Public Class PositionExtremes


    ''' <summary>
    ''' Used only to render prices in GetSummary. The parameterless constructor leaves it Nothing.
    ''' </summary>
    Private moMarket As Market

    ''' <summary>
    ''' Each extreme group stays Nothing until its first qualifying sample arrives. The Net fields
    ''' are plain Integers and read 0 until then.
    ''' </summary>
    Private mdtMinUPLTime As DateTime?
    Private mdtMaxUPLTime As DateTime?
    Private mMinUPL As Decimal?
    Private mMaxUPL As Decimal?
    Private mMaxUPLBid As Price?
    Private mMinUPLBid As Price?
    Private mMaxUPLOffer As Price?
    Private mMinUPLOffer As Price?
    Private mMinUPLAOP As Price?
    Private mMaxUPLAOP As Price?
    ''' <summary>
    ''' The net at the moment of the extreme decides whether GetSummary prints the bid or the offer.
    ''' </summary>
    Private mMaxUPLNet As Integer
    Private mMinUPLNet As Integer
    Private mdtMinUPLSTime As DateTime?
    Private mdtMaxUPLSTime As DateTime?
    Private mMinUPLS As Decimal?
    Private mMaxUPLS As Decimal?
    Private mMinUPLSettlement As Price?
    Private mMinUPLSAOP As Price?
    Private mMaxUPLSSettlement As Price?
    Private mMaxUPLSAOP As Price?
    Private mMaxUPLSNet As Integer
    Private mMinUPLSNet As Integer
    Private mdtMinUPLTTime As DateTime?
    Private mdtMaxUPLTTime As DateTime?
    Private mMinUPLT As Decimal?
    Private mMaxUPLT As Decimal?
    Private mMinUPLTLastTrade As Price?
    Private mMinUPLTAOP As Price?
    Private mMaxUPLTLastTrade As Price?
    Private mMaxUPLTAOP As Price?
    Private mMaxUPLTNet As Integer
    Private mMinUPLTNet As Integer

    ''' <summary>
    ''' Creates an empty record with no market. Every extreme is Nothing, so GetSummary returns an
    ''' empty string.
    ''' </summary>
    Public Sub New
    End Sub

    ''' <summary>
    ''' Throws when market is missing. When current is given, every field is copied so the new
    ''' record continues from its extremes; when current is Nothing, the record starts empty. The
    ''' market always comes from the argument, never from current.
    ''' </summary>
    Public Sub New(market As Market,  current As PositionExtremes)
        If market Is Nothing Then
            Throw New Exception("PositionExtremes::New Error: Market Required.")
        End If
        moMarket = market
        If current IsNot Nothing Then
            mdtMinUPLTime = current.MinUPLTime
            mdtMaxUPLTime = current.MaxUPLTime
            mMinUPL = current.MinUPL
            mMaxUPL = current.MaxUPL
            mMaxUPLBid = current.MaxUPLBid
            mMinUPLBid = current.MinUPLBid
            mMaxUPLOffer = current.MaxUPLOfFer
            mMinUPLOffer = current.MinUPLOffer
            mMinUPLAOP = current.MinUPLAOP
            mMaxUPLAOP = current.MaxUPLAOP
            mMaxUPLNet = current.MaxUPLNet
            mMinUPLNet = current.MinUPLNet

            mdtMinUPLSTime = current.MinUPLSTime
            mdtMaxUPLSTime = current.MaxUPLSTime
            mMinUPLS = current.MinUPLS
            mMaxUPLS = current.MaxUPLS
            mMinUPLSettlement = current.MinUPLSettlement
            mMinUPLSAOP = current.MinUPLSAOP
            mMaxUPLSSettlement = current.MaxUPLSSettlement
            mMaxUPLSAOP = current.MaxUPLSAOP
            mMaxUPLSNet = current.MaxUPLSNet
            mMinUPLSNet = current.MinUPLSNet

            mdtMinUPLTTime = current.MinUPLTTime
            mdtMaxUPLTTime = current.MaxUPLTTime
            mMinUPLT = current.MinUPLT
            mMaxUPLT = current.MaxUPLT
            mMinUPLTLastTrade = current.MinUPLTLastTrade
            mMinUPLTAOP = current.MinUPLTAOP
            mMaxUPLTLastTrade = current.MaxUPLTLastTrade
            mMaxUPLTAOP = current.MaxUPLTAOP
            mMaxUPLTNet = current.MaxUPLTNet
            mMinUPLTNet = current.MinUPLTNet
        End If
    End Sub

    ''' <summary>
    ''' Builds up to six sections in a fixed order: UPL min, UPL max, UPLT min, UPLT max, UPLS min
    ''' and UPLS max. Each section is skipped when its extreme is Nothing. szLF starts empty and
    ''' becomes a blank-line separator after the first section written, so the text never starts
    ''' with a gap.
    ''' </summary>
    Public Function GetSummary As String
        Dim szText As String = ""
        Dim szLF As String = ""
        If mMinUPL IsNot Nothing Then

            ' A long net shows the bid; anything else shows the offer. A missing price prints as
            ' the default Price value. Amounts use "#.00", so -12.5 prints as -12.50, and times
            ' use MMdd HH:mm:ss.
            If mMinUPLNet > 0 Then
                szText &= szLF & String.Format("UPL - Min: {0:#.00} Net: {1} Bid: {2} AOP: {3} ({4:MMdd HH:mm:ss})", mMinUPL, mMinUPLNet, mMinUPLBid.GetValueOrDefault.ToDisplay(moMarket), mMinUPLAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMinUPLTime)
                szLF = vbCr + vbLf + vbCr + vbLf
            Else
                szText &= szLF & String.Format("UPL - Min: {0:#.00} Net: {1} Offer: {2} AOP: {3} ({4:MMdd HH:mm:ss})", mMinUPL, mMinUPLNet, mMinUPLOffer.GetValueOrDefault.ToDisplay(moMarket), mMinUPLAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMinUPLTime)
                szLF = vbCr + vbLf + vbCr + vbLf
            End If

        End If
        If mMaxUPL IsNot Nothing Then
            ' Unlike the minimum, a maximum recorded with net 0 prints nothing here.
            If mMaxUPLNet > 0 Then
                szText &= szLF & String.Format("UPL - Max: {0:#.00} Net: {1} Bid: {2} AOP: {3} ({4:MMdd HH:mm:ss})", mMaxUPL, mMaxUPLNet, mMaxUPLBid.GetValueOrDefault.ToDisplay(moMarket), mMaxUPLAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMaxUPLTime)
                szLF = vbCr + vbLf + vbCr + vbLf
            ElseIf mMaxUPLNet < 0 Then
                szText &= szLF & String.Format("UPL - Max: {0:#.00} Net: {1} Offer: {2} AOP: {3} ({4:MMdd HH:mm:ss})", mMaxUPL, mMaxUPLNet, mMaxUPLOffer.GetValueOrDefault.ToDisplay(moMarket), mMaxUPLAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMaxUPLTime)
                szLF = vbCr + vbLf + vbCr + vbLf
            End If
        End If
        If mMinUPLT IsNot Nothing Then
            szText &= szLF & String.Format("UPLT - Min: {0:#.00} LT: {1} AOP: {2} ({3:MMdd HH:mm:ss})", mMinUPLT, mMinUPLTLastTrade.GetValueOrDefault.ToDisplay(moMarket), mMinUPLTAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMinUPLTTime)
            szLF = vbCr + vbLf + vbCr + vbLf
        End If
        If mMaxUPLT IsNot Nothing Then
            szText &= szLF & String.Format("UPLT - Max: {0:#.00} LT: {1} AOP: {2} ({3:MMdd HH:mm:ss})", mMaxUPLT, mMaxUPLTLastTrade.GetValueOrDefault.ToDisplay(moMarket), mMaxUPLTAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMaxUPLTTime)
            szLF = vbCr + vbLf + vbCr + vbLf
        End If
        If mMinUPLS IsNot Nothing Then
            szText &= szLF & String.Format("UPLS - Min: {0:#.00} S: {1} AOP: {2} ({3:MMdd HH:mm:ss})", mMinUPLS, mMinUPLSettlement.GetValueOrDefault.ToDisplay(moMarket), mMinUPLSAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMinUPLSTime)
            szLF = vbCr + vbLf + vbCr + vbLf
        End If
        If mMaxUPLS IsNot Nothing Then
            ' This is the last section, so the separator is not advanced.
            szText &= szLF & String.Format("UPLS - Max: {0:#.00} S: {1} AOP: {2} ({3:MMdd HH:mm:ss})", mMaxUPLS, mMaxUPLSSettlement.GetValueOrDefault.ToDisplay(moMarket), mMaxUPLSAOP.GetValueOrDefault.ToDisplay(moMarket), mdtMaxUPLSTime)
        End If
        Return szText
    End Function

    ''' <summary>
    ''' Samples with zero net are ignored, so a flat position never sets a UPL extreme. The first
    ''' sample sets both the maximum and the minimum. Comparisons are strict, so a tie keeps the
    ''' earlier time and prices. Times come from local Now.
    ''' </summary>
    Private Sub Update(inet As Integer, upl As Decimal, bid As Price?, offer As Price?, averageopenprice As Price?)
        If inet<>0 Then
            Dim dtTime As DateTime = Now
            If mMaxUPL Is Nothing OrElse mMaxUPL.Value < upl Then
                mMaxUPL = upl
                mdtMaxUPLTime = dtTime
                mMaxUPLBid = bid
                mMaxUPLOffer = offer
                mMaxUPLAOP = averageopenprice
                mMaxUPLNet = inet
            End If
            If mMinUPL Is Nothing OrElse mMinUPL.Value > upl Then
                mMinUPL = upl
                mdtMinUPLTime = dtTime
                mMinUPLBid = bid
                mMinUPLOffer = offer
                mMinUPLAOP = averageopenprice
                mMinUPLNet = inet
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records only when both the last trade and the average open price exist. Unlike Update, a
    ''' zero net is still accepted. The strict comparisons mean ties keep the first record.
    ''' </summary>
    Private Sub UpdateLastTrade(inet As Integer, uplt As Decimal, lasttrade As Price?, averageopenprice As Price?)
        If lasttrade IsNot Nothing AndAlso averageopenprice IsNot Nothing Then
            Dim dtTime As DateTime = Now
            If mMaxUPLT Is Nothing OrElse mMaxUPLT.Value < uplt Then
                mMaxUPLT = uplt
                mdtMaxUPLTTime = dtTime
                mMaxUPLTAOP = averageopenprice
                mMaxUPLTLastTrade = lasttrade
                mMaxUPLTNet = inet
            End If
            If mMinUPLT Is Nothing OrElse mMinUPLT.Value > uplt Then
                mMinUPLT = uplt
                mdtMinUPLTTime = dtTime
                mMinUPLTAOP = averageopenprice
                mMinUPLTLastTrade = lasttrade
                mMinUPLTNet = inet
            End If
        End If
    End Sub

    ''' <summary>
    ''' Settlement counterpart of UpdateLastTrade. It needs both a settlement price and an average
    ''' open price, and it accepts any net.
    ''' </summary>
    Private Sub UpdateSettlement(inet As Integer, upls As Decimal, settlement As Price?, averageopenprice As Price?)
        If settlement IsNot Nothing AndAlso averageopenprice IsNot Nothing Then
            Dim dtTime As DateTime = Now
            If mMaxUPLS Is Nothing OrElse mMaxUPLS.Value < upls Then
                mMaxUPLS = upls
                mdtMaxUPLSTime = dtTime
                mMaxUPLSAOP = averageopenprice
                mMaxUPLSSettlement = settlement
                mMaxUPLSNet = inet
            End If
            If mMinUPLS Is Nothing OrElse mMinUPLS.Value > upls Then
                mMinUPLS = upls
                mdtMinUPLSTime = dtTime
                mMinUPLSAOP = averageopenprice
                mMinUPLSettlement = settlement
                mMinUPLSNet = inet
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh record from current (Nothing starts an empty one) and feeds one sample to the
    ''' three updates. Each update applies its own gate, so one call may change some groups and
    ''' leave others alone. Example: with MaxUPL 50, a sample of upl 40, net 2 and no last trade
    ''' keeps MaxUPL at 50. MinUPL becomes 40 if it was unset or higher, and the UPLT group stays
    ''' untouched.
    ''' </summary>
    Public Shared Function CreateUPLExtremes(market As Market, inet As Integer, upl As Decimal, uplt As Decimal, upls As Decimal, bid As Price?, offer As Price?, lasttrade As Price?, settlement As Price?, averageopenprice As Price?, current As PositionExtremes) As PositionExtremes
        Dim pos As New PositionExtremes(market, current)
        pos.Update(inet, upl, bid, offer, averageopenprice)
        pos.UpdateLastTrade(inet, uplt, lasttrade, averageopenprice)
        pos.UpdateSettlement(inet, upls, settlement, averageopenprice)
        Return pos
    End Function

    ''' <summary>
    ''' The getters below expose each stored field unchanged. The copy constructor reads them to
    ''' carry a previous record forward.
    ''' </summary>
    Public ReadOnly Property MinUPL As Decimal?
        Get
            Return mMinUPL
        End Get
    End Property

    Public ReadOnly Property MaxUPL As Decimal?
        Get
            Return mMaxUPL
        End Get
    End Property

    Public ReadOnly Property MinUPLTime As DateTime?
        Get
            Return mdtMinUPLTime
        End Get
    End Property

    Public ReadOnly Property MaxUPLTime As DateTime?
        Get
            Return mdtMaxUPLTime
        End Get
    End Property

    Public ReadOnly Property MaxUPLBid() As Price?
        Get
            Return mMaxUPLBid
        End Get
    End Property

    Public ReadOnly Property MinUPLBid() As Price?
        Get
            Return mMinUPLBid
        End Get
    End Property

    ''' <summary>
    ''' The name is spelled MaxUPLOfFer, and the copy constructor uses that exact spelling.
    ''' </summary>
    Public ReadOnly Property MaxUPLOfFer() As Price?
        Get
            Return mMaxUPLOffer
        End Get
    End Property

    Public ReadOnly Property MinUPLOffer() As Price?
        Get
            Return mMinUPLOffer
        End Get
    End Property

    Public ReadOnly Property MaxUPLAOP() As Price?
        Get
            Return mMaxUPLAOP
        End Get
    End Property

    Public ReadOnly Property MinUPLAOP() As Price?
        Get
            Return mMinUPLAOP
        End Get
    End Property

    Public ReadOnly Property MaxUPLNet As Integer
        Get
            Return mMaxUPLNet
        End Get
    End Property

    Public ReadOnly Property MinUPLNet As Integer
        Get
            Return mMinUPLNet
        End Get
    End Property

    ''' <summary>
    ''' UPLT group: extremes measured against the last trade, filled only by UpdateLastTrade.
    ''' </summary>
    Public ReadOnly Property MinUPLT As Decimal?
        Get
            Return mMinUPLT
        End Get
    End Property

    Public ReadOnly Property MaxUPLT As Decimal?
        Get
            Return mMaxUPLT
        End Get
    End Property

    Public ReadOnly Property MinUPLTTime As DateTime?
        Get
            Return mdtMinUPLTTime
        End Get
    End Property

    Public ReadOnly Property MaxUPLTTime As DateTime?
        Get
            Return mdtMaxUPLTTime
        End Get
    End Property

    Public ReadOnly Property MinUPLTLastTrade() As Price?
        Get
            Return mMinUPLTLastTrade
        End Get
    End Property

    Public ReadOnly Property MinUPLTAOP() As Price?
        Get
            Return mMinUPLTAOP
        End Get
    End Property

    Public ReadOnly Property MaxUPLTLastTrade() As Price?
        Get
            Return mMaxUPLTLastTrade
        End Get
    End Property

    Public ReadOnly Property MaxUPLTAOP() As Price?
        Get
            Return mMaxUPLTAOP
        End Get
    End Property

    Public ReadOnly Property MaxUPLTNet As Integer
        Get
            Return mMaxUPLTNet
        End Get
    End Property

    Public ReadOnly Property MinUPLTNet As Integer
        Get
            Return mMinUPLTNet
        End Get
    End Property

    ''' <summary>
    ''' UPLS group: extremes measured against settlement, filled only by UpdateSettlement.
    ''' </summary>
    Public ReadOnly Property MinUPLS As Decimal?
        Get
            Return mMinUPLS
        End Get
    End Property

    Public ReadOnly Property MaxUPLS As Decimal?
        Get
            Return mMaxUPLS
        End Get
    End Property

    Public ReadOnly Property MinUPLSTime As DateTime?
        Get
            Return mdtMinUPLSTime
        End Get
    End Property

    Public ReadOnly Property MaxUPLSTime As DateTime?
        Get
            Return mdtMaxUPLSTime
        End Get
    End Property

    Public ReadOnly Property MinUPLSettlement() As Price?
        Get
            Return mMinUPLSettlement
        End Get
    End Property

    Public ReadOnly Property MinUPLSAOP() As Price?
        Get
            Return mMinUPLSAOP
        End Get
    End Property

    Public ReadOnly Property MaxUPLSSettlement() As Price?
        Get
            Return mMaxUPLSSettlement
        End Get
    End Property

    Public ReadOnly Property MaxUPLSAOP() As Price?
        Get
            Return mMaxUPLSAOP
        End Get
    End Property

    Public ReadOnly Property MaxUPLSNet As Integer
        Get
            Return mMaxUPLSNet
        End Get
    End Property

    Public ReadOnly Property MinUPLSNet As Integer
        Get
            Return mMinUPLSNet
        End Get
    End Property

End Class
