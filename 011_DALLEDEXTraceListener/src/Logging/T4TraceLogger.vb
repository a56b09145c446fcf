' Two ILogger implementations that write every message to System.Diagnostics.Trace and differ only
' in their default category. The generic form uses the name of the assembly defining T, and the
' plain form uses the string it is given. Both report every level as enabled and ignore scopes.
' Warning, Error and Critical replace the category with a level name, and any exception's
' formatted trace is appended to the message.
Imports Microsoft.Extensions.Logging
Imports System
Imports System.Diagnostics

Namespace Logging
Public Class T4TraceLogger(Of T) : Implements ILogger(Of T)

    Private ReadOnly loggerCategory As String = ""

    Public Sub New()
        ' If any step yields Nothing, lsCat stays Nothing and "?" is used instead.
        Dim lsCat = GetType(T)?.Assembly?.GetName()?.Name

        If (lsCat Is Nothing) Then
            lsCat = "?"
        End If

        loggerCategory = lsCat
    End Sub

    ''' <inheritdoc />
    Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope
        ' A Using block over this result still works, since Using skips Dispose on Nothing.
        Return Nothing
    End Function

    Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
        Return True
    End Function


    ''' <inheritdoc />
    Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements ILogger.Log
        Dim np As String = loggerCategory

		' Other levels keep the logger's category, and Critical is written under "Email".
		Select Case logLevel
			Case LogLevel.Warning
				np = "Warning"
				Exit Select
			Case LogLevel.Error
				np = "Error"
				Exit Select
			Case LogLevel.Critical
				np = "Email"
				Exit Select
		End Select
		Trace.WriteLine(formatter.Invoke(state, exception) + ExceptionHelper.FormatExceptionTrace(exception), np)
	End Sub


End Class


Public Class T4TraceLogger

	Implements ILogger

	Private ReadOnly loggerCategory As String = ""


	Public Sub New(category As String)
		loggerCategory = category
	End Sub

	Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope

		Return Nothing
	End Function


	Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
		Return True

	End Function
	''' <inheritdoc />
	Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements ILogger.Log
		Dim np As String = loggerCategory

		Select Case logLevel
			Case LogLevel.Warning
				np = "Warning"
				Exit Select
			Case LogLevel.Error
				np = "Error"
				Exit Select
			Case LogLevel.Critical
				np = "Email"
				Exit Select
		End Select
		Trace.WriteLine(formatter.Invoke(state, exception) + ExceptionHelper.FormatExceptionTrace(exception), np)

	End Sub


End Class

End Namespace
