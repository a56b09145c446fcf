' Lists row kinds for series export, numbered explicitly with gaps at 5–7, 11 and 14. The
' non-output rows are 1–4 and the Output rows are 8–19.
Namespace ModelManagement.ImportExport
    Public Enum SeriesExportRowType
        Expiry = 1
        FuturesPrice = 2
        Point = 3
        Volatility = 4
        OutputLabel = 8
        OutputStrike = 9
        OutputVolatility = 10
        OutputCallTheo = 12
        OutputPutTheo = 13
        OutputCallDelta = 15
        OutputPutDelta = 16
        OutputVega = 17
        OutputGamma = 18
        OutputTheta = 19
    End Enum
End Namespace
