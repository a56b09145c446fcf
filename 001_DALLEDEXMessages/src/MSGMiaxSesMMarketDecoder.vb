' Picks the concrete SesM market message from the first byte of the application data. That byte
' selects a refresh request, a refresh response or an end-of-refresh, and the reader, already past
' it, is handed to the matching class's constructor. Sequenced data always throws.
Imports System.IO
Imports DALLEDEX.Messages.Miax.SesM.Market.Types

Public Class MsgMiaxSesMMarketDecoder
    Inherits MsgMiaxSesMDecoder

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function DecodeApplicationData(reader As BinaryReader) As MsgMiaxSesMBase
        Dim message As MsgMiaxSesMBase

        ' Consumes exactly one byte and leaves the rest of the stream for the chosen constructor.
        Dim requestResponse As RequestResponseType = reader.ReadByte

        Select Case requestResponse

            Case RequestResponseType.RefreshRequest
                message = New MsgMiaxSesMMarketRefreshRequest(reader)

            Case RequestResponseType.RefreshResponse
                message = New MsgMiaxSesMMarketRefreshResponse(reader)

            Case RequestResponseType.EndOfRefresh
                message = New MsgMiaxSesMMarketEndOfRefresh(reader)

            Case Else
                ' Any other byte value stops decoding with a plain Exception, so no message is
                ' returned.
                Throw New Exception("Unknown RequestResponseType: " & requestResponse.ToString)

        End Select

        Return message

    End Function

    Protected Overrides Function DecodeApplicationDataSequenced(reader As BinaryReader) As MsgMiaxSesMBase
        Throw New Exception("Sequenced application data is not supported for market messages")
    End Function

End Class
