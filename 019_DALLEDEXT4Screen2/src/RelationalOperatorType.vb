''' <summary>
''' Comparison and logical operators, with None at 0; And and Or are bracketed keywords.
''' </summary>
Public Enum RelationalOperatorType
    None
    Equal
    NotEqual
    GreaterThen
    LessThen
    GreaterOrEqual
    LessOrEqual
    IsLike
    [And]
    [Or]
End Enum
