Partial Public Class Activation
    ''' <summary>Extra activation values outside ActivationType: NoChange leaves an order's activation as it is.</summary>
    Public Enum Types
        NoChange = -1
    End Enum
End Class
