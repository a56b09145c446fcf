' Renders an exception and its chain of inner exceptions as nested, brace-delimited text blocks of
' message and stack trace, each inner block one tab deeper than its parent.
Imports System
Imports System.Linq
Imports System.Text

Namespace Logging
Public Module ExceptionHelper
	Public Function FormatExceptionTrace(exception As Exception, Optional level As Integer = 0) As String
		' A null exception yields an empty string, so callers can append the result without
		' checking.
		If exception Is Nothing Then Return ""
		Dim [error] = exception.Message
		Dim stackTrace = exception.StackTrace
		Dim innerException = exception.InnerException
		' Level 0 gives no indent; level 2 gives two tabs before each line of this block.
		Dim text = String.Concat(Enumerable.Repeat(vbTab, level))
		Dim output As New StringBuilder()
		Call output.AppendLine()
		Call output.AppendLine(String.Format("{0}Exception: {{", text))
		Call output.AppendLine(String.Format("{0}", text) + vbTab + String.Format("Message: {0}", [error]))
		Call output.AppendLine(String.Format("{0}", text) + vbTab + String.Format("StackTrace : {0}", stackTrace))

		If innerException IsNot Nothing Then
			' Recursion ends at the first exception with no inner exception.
			Call output.AppendLine(String.Format("{0}", text) + vbTab + String.Format("InnerException : {0}", FormatExceptionTrace(innerException, level + 1)))
		End If

		Call output.AppendLine(String.Format("{0}}}", text))
		Return output.ToString()
	End Function
End Module
End Namespace
