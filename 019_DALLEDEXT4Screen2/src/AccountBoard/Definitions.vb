' Holds the account board's view types. Shared is -1 and Undefined is 0.
Namespace AccountBoard
    Public Module Definitions
#Region " Enums "

        Public Enum AccountViewType
            [Shared] = -1
            'Defaults
            Undefined
            ''' <summary>
            ''' After Undefined the members count on from 1, so Search is 12 and WarningsEquity is
            ''' 20. Inserting a member shifts every later value.
            ''' </summary>
            All
            HasTraded
            NegPL
            NoPL
            PosPL
            Blocked
            Unrestricted
            Disabled
            OpenPosition
            NoPosition
            ActivePosition
            'All Custom
            Search
            WarningsAll
            WarningsThreshold
            WarningsMargin
            WarningsPL
            WarningsLL
            ByProfile
            AdvancedUPL
            WarningsEquity
        End Enum

#End Region
    End Module
End Namespace
