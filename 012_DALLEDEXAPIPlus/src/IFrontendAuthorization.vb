''' <summary>
''' Contract for a named frontend that reports whether the application is visible.
''' </summary>
Public Interface IFrontendAuthorization
    ReadOnly Property Name() As String
    Function IsApplicationVisible() As Boolean

End Interface
