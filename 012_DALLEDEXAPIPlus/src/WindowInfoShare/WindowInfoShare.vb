' Holds one Market and one Account together as settable properties.
Namespace WindowInfoShare
    Public Class WindowInfoShare
    Public Property Market As Market
    Public Property Account As Account
     
    End Class
End Namespace
