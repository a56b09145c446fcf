''' <summary>
''' Spans for Tracing's once-only methods: an hour, a day, or forever.
''' </summary>
Public Enum Per
    Hour
    Day
    Ever
End Enum
