Namespace AccountActivity
    Partial Public Class AccountActivityGrid
        ''' <summary>What the account activity window lists: everything, or one kind of activity.</summary>
        Public Enum ActivityViewType
            Undefined = 0
            All = 1
            Orders = 2
            Fills = 3
            Messages = 4
            Spreader = 5
        End Enum
    End Class
End Namespace
