Imports DALLEDEX.Messages.Miax.App.Market.Types

''' <summary>
''' Decodes one market application message (header and body) from a packet payload.
''' </summary>
Friend Class MiaxAppMarketDecoder

    Friend Shared Function Decode(Reader As System.IO.BinaryReader) As MiaxAppBase
        Return New MarketDecoder().DecodeData(Reader)
    End Function

    Private Class MarketDecoder
        Inherits MsgMiaxMachMarketDecoder

        Public Function DecodeData(Reader As System.IO.BinaryReader) As MiaxAppBase
            Return DecodeApplicationData(Reader)
        End Function
    End Class

End Class
