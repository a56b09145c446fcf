''' <summary>
''' The Tracing calls some files make without the class name (ErrorTrace, WarnTrace, InfoTrace).
''' A project import of the Tracing class would make "Trace" ambiguous with
''' System.Diagnostics.Trace, so these forward to it instead.
''' </summary>
Friend Module TraceShortcuts

    Friend Sub ErrorTrace(ByVal message As String)
        Tracing.ErrorTrace(message)
    End Sub

    Friend Sub ErrorTrace(ByVal format As String, ByVal ParamArray args() As Object)
        Tracing.ErrorTrace(format, args)
    End Sub

    Friend Sub WarnTrace(ByVal message As String)
        Tracing.WarnTrace(message)
    End Sub

    Friend Sub WarnTrace(ByVal format As String, ByVal ParamArray args() As Object)
        Tracing.WarnTrace(format, args)
    End Sub

    Friend Sub InfoTrace(ByVal message As String)
        Tracing.InfoTrace(message)
    End Sub

    Friend Sub InfoTrace(ByVal format As String, ByVal ParamArray args() As Object)
        Tracing.InfoTrace(format, args)
    End Sub

End Module
