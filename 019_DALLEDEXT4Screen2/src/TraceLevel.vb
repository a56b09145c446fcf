''' <summary>
''' Verbosity levels 0 to 4 compared by Tracing; each level enables itself and every lower one.
''' </summary>
Public Enum TraceLevel
    None
    [Error]
    Warning
    Information
    Verbose
End Enum
