Imports System.Runtime.InteropServices

Public Module OSUtil

	''' <summary>
	''' Check if the current OS is Windows or not
	''' </summary>
	Function IsWindows() As Boolean
		Return RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
	End Function

	''' <summary>
	''' Check if given path is a windows path
	''' </summary>
	Function IsWindowsPath(psPath As String) As Boolean
		' Any backslash or colon marks the path as Windows; a Nothing path throws.
		Return psPath.Contains("\"c) OrElse psPath.Contains(":"c)
	End Function

	''' <summary>
	''' Convert a windows path to a linux path. The method also supports UNC format
	''' </summary>
	Function ToLinuxPath(psPath As String) As String
		If IsWindowsPath(psPath) Then
			' A leading slash is added before conversion, so "C:\logs" becomes "/C:/logs" with the
			' drive colon kept.
			psPath = "/" & psPath
		End If
		' Handle UNC format
		psPath = psPath.Replace("\\", "/")
		' Example: "\\srv\share" gets "/" prepended, the double backslash collapses to
		' "//srv\share", and this line gives "//srv/share".
		Return psPath.Replace("\"c, "/"c)
	End Function

	''' <summary>
	''' Convert a linux path to a windows path
	''' </summary>
	Function ToWindowsPath(psPath As String) As String
		Return psPath.Replace("/"c, "\"c)
	End Function

End Module
