''' <summary>
''' Time activation view sizes: Undefined is 0, then Full and Small.
''' </summary>
Public Enum TimeActivationViewType
    Undefined
    Full
    Small
End Enum
