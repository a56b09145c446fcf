Namespace FirmBoard
    Partial Public Class FirmBoardGrid2

        ''' <summary>The firm board's stacked grid levels: firms on top, each firm's positions below.</summary>
        Private Enum GridLayoutIndex
            Firm = 0
            Positions = 1
        End Enum

    End Class
End Namespace
