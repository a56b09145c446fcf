Imports DALLEDEX.Messages.Miax.App.Market.Types

''' <summary>
''' Declares no members. Each message class parses its own body in ReadBytes.
''' </summary>
Friend Class MiaxAppMarketDecoder

End Class
