' Holds the open, high and low prices of a market's session as a read-only view over a
' MsgMarketHighLowD. New instances are derived from an earlier one by copying its message and
' overwriting only the fields that a contract snapshot or a single trade item carries, so the
' earlier instance's message is not edited here. A message Time of zero ticks marks the data as
' absent, and the price properties then return no value.
Imports DALLEDEX
Imports DALLEDEX.Messages

Public Class MarketHighLow

    ' Variables
    Private ReadOnly moHost As Host

    Private ReadOnly moMarket As Market
    Private ReadOnly moHighLow As MsgMarketHighLowD

    ' Constructor
    Friend Sub New(ByVal poHost As Host, ByVal poMarket As Market, ByVal poHighLow As MsgMarketHighLowD)
        moHost = poHost
        moMarket = poMarket

        ' No need to copy since no changes are made
        moHighLow = poHighLow
    End Sub

    Friend Sub New(ByVal poHost As Host, ByVal poMarket As Market)
        moHost = poHost
        moMarket = poMarket
        ' No values are set on this message here; the price properties stay empty while its Time
        ' has zero ticks.
        moHighLow = New MsgMarketHighLowD
    End Sub

    Friend Sub New(ByVal poHighLow As MarketHighLow, ByVal poMessage As MsgContractSnapshotResponseD, ByVal poItem As MsgContractSnapshotResponseD.Market)
        moHost = poHighLow.moHost
        moMarket = poHighLow.moMarket
        moHighLow = New MsgMarketHighLowD(poHighLow.moHighLow)

        ' High-low fields change only when the snapshot's Include flags list HighLow; otherwise
        ' the copy matches the earlier instance.
        If poMessage.Include.HasFlag(SnapshotInclude.HighLow) Then
            moHighLow.Time = poItem.HighLowTime
            moHighLow.TradeDate = poItem.HighLowTradeDate
            moHighLow.OpenPrice = poItem.OpenPrice
            moHighLow.HighPrice = poItem.HighPrice
            moHighLow.LowPrice = poItem.LowPrice
        End If
    End Sub

    Friend Sub New(ByVal poHighLow As MarketHighLow, ByVal poItem As MsgContractTradeD2.Item)
        moHost = poHighLow.moHost
        moMarket = poHighLow.moMarket
        moHighLow = New MsgMarketHighLowD(poHighLow.moHighLow)

        ' Open, High and Low each update Time, TradeDate and their own price, leaving the other
        ' two prices as copied; any other item type leaves the copy unchanged.
        Select Case poItem.Type
            Case MsgContractTradeD2.ItemType.Open
                With CType(poItem, MsgContractTradeD2.Open)
                    moHighLow.Time = .Time
                    moHighLow.TradeDate = .TradeDate
                    moHighLow.OpenPrice = .Price
                End With
            Case MsgContractTradeD2.ItemType.High
                With CType(poItem, MsgContractTradeD2.High)
                    moHighLow.Time = .Time
                    moHighLow.TradeDate = .TradeDate
                    moHighLow.HighPrice = .Price
                End With
            Case MsgContractTradeD2.ItemType.Low
                With CType(poItem, MsgContractTradeD2.Low)
                    moHighLow.Time = .Time
                    moHighLow.TradeDate = .TradeDate
                    moHighLow.LowPrice = .Price
                End With
        End Select


    End Sub

    ' Properties
    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Friend ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    ' High, Low
    Public ReadOnly Property HighPrice() As Price?
        Get
            ' Zero ticks in Time marks the session data as absent, so a stored price stays hidden
            ' until a time has been recorded.
            If (moHighLow.Time.Ticks > 0) Then
                Return moHighLow.HighPrice
            Else
                Return New Price?
            End If
        End Get
    End Property

    Public ReadOnly Property LowPrice() As Price?
        Get
            If (moHighLow.Time.Ticks > 0) Then
                Return moHighLow.LowPrice
            Else
                Return New Price?
            End If
        End Get
    End Property

    Public ReadOnly Property OpenPrice() As Price?
        Get
            If (moHighLow.Time.Ticks > 0) Then
                Return moHighLow.OpenPrice
            Else
                Return New Price?
            End If
        End Get
    End Property

    Public ReadOnly Property Range() As Price
        Get
            ' Range needs a recorded time and both prices; otherwise Nothing is returned.
            If (moHighLow.Time.Ticks > 0) AndAlso moHighLow.HighPrice.HasValue AndAlso moHighLow.LowPrice.HasValue Then
                ' The absolute difference makes the order of the prices irrelevant. A missing
                ' high or low gives the default value. For example, High 105 and Low 98
                ' give 7.
                Return Price.Abs(moHighLow.HighPrice.GetValueOrDefault - moHighLow.LowPrice.GetValueOrDefault)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ' High, Low time
    Public ReadOnly Property Time() As DateTime
        Get
            Return moHighLow.Time
        End Get
    End Property

    Friend ReadOnly Property TradeDate() As DateTime
        Get
            Return moHighLow.TradeDate
        End Get
    End Property

    ' Display
    Public ReadOnly Property DisplayOpen() As String
        Get
            ' Each display string formats the matching property for the market, so the zero-ticks
            ' rule above applies to them as well.
            Return Price.ToDisplay(moMarket, Me.OpenPrice)
        End Get
    End Property

    Public ReadOnly Property DisplayHigh() As String
        Get
            Return Price.ToDisplay(moMarket, Me.HighPrice)
        End Get
    End Property

    Public ReadOnly Property DisplayLow() As String
        Get
            Return Price.ToDisplay(moMarket, Me.LowPrice)
        End Get
    End Property

    Public ReadOnly Property DisplayRange() As String
        Get
            Return Price.ToDisplay(moMarket, Me.Range)
        End Get
    End Property

End Class
