Imports System.Runtime.CompilerServices

''' <summary>
''' Where a trace call stands in the source (the calling file's name and member), for the
''' file/method arguments of TraceException: Me.CodeFilename(), Me.CodeMethodname().
''' </summary>
Public Module CodeLocation

    <Extension()>
    Public Function CodeFilename(ByVal poCaller As Control, <CallerFilePath()> Optional ByVal psPath As String = "") As String
        Return System.IO.Path.GetFileName(psPath.Replace("\"c, "/"c))
    End Function

    <Extension()>
    Public Function CodeMethodname(ByVal poCaller As Control, <CallerMemberName()> Optional ByVal psMember As String = "") As String
        Return psMember
    End Function

End Module
