''' <summary>
''' Holds FirmViewType, whose explicit values skip 6–8, so OpenPosition is 9 and Search 11.
''' </summary>
Public Module Definitions
#Region " Enums "

    Public Enum FirmViewType
        [Shared] = -1
        Undefined = 0
        All = 1
        HasTraded = 2
        NegPL = 3
        NoPL = 4
        PosPL = 5
        OpenPosition = 9
        NoPosition = 10
        Search = 11
    End Enum

#End Region
End Module
