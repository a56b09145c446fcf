''' <summary>
''' Order ticket modes: new orders, revising orders, or new orders empty.
''' </summary>
Public Enum OrderTicketMode
    NewOrders
    ReviseOrders
    NewOrdersEmpty
End Enum
