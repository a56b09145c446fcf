Imports System.Runtime.CompilerServices

Namespace Automation
    ''' <summary>String helpers used by the alert windows.</summary>
    Friend Module StringFormatExtensions
        ''' <summary>Formats the string with the given arguments, as String.Format does: "{0} - {1}".Args(a, b).</summary>
        <Extension()>
        Public Function Args(ByVal format As String, ByVal ParamArray values() As Object) As String
            Return String.Format(format, values)
        End Function
    End Module
End Namespace
