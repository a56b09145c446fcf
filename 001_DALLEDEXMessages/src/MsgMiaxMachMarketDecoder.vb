' Decodes MACH application payloads for the market feed. DecodeApplicationData reads a 9-byte
' message header (a 1-byte message type and an 8-byte timestamp) and picks the MiaxAppMarket class
' for that type. It lets that class's Reader constructor parse the rest, then stores the header
' timestamp on the result. Unknown types stop decoding with an exception.
Imports System.IO

Public Class MsgMiaxMachMarketDecoder
    Inherits MsgMiaxMachDecoder

    ''' <summary>
    ''' The same 1970 zero point as in MiaxAppBase, kept here for the private Header, which does not
    ''' derive from MiaxAppBase.
    ''' </summary>
    Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1)

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function DecodeApplicationData(Reader As BinaryReader) As MiaxAppBase
        ' After this the reader sits just past the 9 header bytes, which is where each message
        ' constructor starts reading.
        Dim messageHeader As Header = New Header(Reader)
        Dim appData As MiaxAppMarketBase

        ' Each case pairs one MarketMessageType with its class. Adding a message type needs both a
        ' case here and a class whose ReadBytes matches its layout.
        Select Case messageHeader.MessageType
            Case Miax.App.Market.Types.MarketMessageType.SimpleInstrumentDefinition
                appData = New MiaxAppMarketSimpleInstrumentDefinition(Reader)
            Case Miax.App.Market.Types.MarketMessageType.ComplexInstrumentDefinition
                appData = New MiaxAppMarketComplexInstrumentDefinition(Reader)
            Case Miax.App.Market.Types.MarketMessageType.SystemState
                appData = New MiaxAppMarketSystemState(Reader)
            Case Miax.App.Market.Types.MarketMessageType.InstrumentTradingStatusNotification
                appData = New MiaxAppMarketInstrumentTradingStatusNotification(Reader)
            Case Miax.App.Market.Types.MarketMessageType.AnticipatedOpeningPrice
                appData = New MiaxAppMarketAnticipatedOpeningPrice(Reader)
            Case Miax.App.Market.Types.MarketMessageType.SettlementPriceUpdate
                appData = New MiaxAppMarketSettlementPriceUpdate(Reader)
            Case Miax.App.Market.Types.MarketMessageType.OpenInterestUpdate
                appData = New MiaxAppMarketOpenInterestUpdate(Reader)
            Case Miax.App.Market.Types.MarketMessageType.TotalVolumeUpdate
                appData = New MiaxAppMarketTotalVolumeUpdate(Reader)
            Case Miax.App.Market.Types.MarketMessageType.InstrumentClearMessage
                appData = New MiaxAppMarketInstrumentClearMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.AddOrderMessage
                appData = New MiaxAppMarketAddOrderMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.ModifyOrderMessage
                appData = New MiaxAppMarketModifyOrderMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.DeleteOrderMessage
                appData = New MiaxAppMarketDeleteOrderMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.OrderExecutionMessage
                appData = New MiaxAppMarketOrderExecutionMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.TradeCancelMessage
                appData = New MiaxAppMarketTradeCancelMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.TopOfMarketMessage
                appData = New MiaxAppMarketTopOfMarketMessage(Reader)
            Case Miax.App.Market.Types.MarketMessageType.LastSaleMessage
                appData = New MiaxAppMarketLastSaleMessage(Reader)

            Case Else
                ' Nothing is returned for unknown types, so appData is always set by the time
                ' UpdateData runs.
                Throw New Exception("Unknown message type: " & messageHeader.MessageType)

        End Select

        ' Applied after construction, so the header timestamp replaces whatever the constructor
        ' left in Timestamp.
        Call messageHeader.UpdateData(appData)

        Return appData

    End Function

    Private Class Header

        Public MessageType As Miax.App.Market.Types.MarketMessageType
        Public Timestamp As DateTime

        Public Sub New(reader As BinaryReader)
            ' One byte widened to the enum.
            MessageType = reader.ReadByte
            Dim count As Long = reader.ReadInt64
            ' Counts are in units of 100 ticks (10 µs), as in MiaxAppBase.ReadTimestamp: a count
            ' of 5 gives 500 ticks, which is 50 µs after Epoch.
            Timestamp = Epoch.AddTicks(count * 100)
        End Sub

        Public Sub UpdateData(ByRef poData As MiaxAppMarketBase)
            ' Only the timestamp is copied onto the payload.
            poData.Timestamp = Timestamp
        End Sub

    End Class

End Class
