' Lists the kinds of account activity entries: message, order, fill and spreader.
Namespace AccountActivity
    Public Enum AccountActivityType
        Message
        Order
        Fill
        Spreader
    End Enum
End Namespace
