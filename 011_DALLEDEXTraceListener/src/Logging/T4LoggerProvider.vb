Imports System.Collections.Generic
Imports System.Diagnostics
Imports Microsoft.Extensions.Logging

Namespace Logging
''' <summary>
''' The class responsible for setting up Trace using T4TraceListener
''' </summary>
Public Class T4LoggerProvider : Implements ILoggerProvider

    Private ReadOnly _description As String
    Private _traceListener As T4TraceListener

    ''' <param name="description">Text to set on the listener's Name property</param>
    Public Sub New(description As String)
        Me._description = description
        ' Every construction adds another listener to the process-wide Trace.Listeners.
        InitializeT4TraceListener()
    End Sub

    Public Sub New()
        Me.New("")
    End Sub


    ''' <summary>
    ''' Assembly.GetEntryAssembly can be Nothing, for example under an unmanaged host, in which case
    ''' the process name is used.
    ''' </summary>
    Private Shared Function GetEntryAssemblyName() As String
        Dim loEntryAssembly = Reflection.Assembly.GetEntryAssembly
        Dim lsAsmName As String = If(loEntryAssembly IsNot Nothing, loEntryAssembly.GetName.Name, Nothing)
        If lsAsmName Is Nothing Then
            lsAsmName = Process.GetCurrentProcess().ProcessName
        End If

        Return lsAsmName
    End Function


    ''' <summary>
    ''' Setup and initialize Trace
    ''' </summary>
    Private Sub InitializeT4TraceListener()
        ' AutoFlush flushes after each write, so messages are not lost if the process ends
        ' abruptly.
        Trace.AutoFlush = True
        Trace.IndentSize = 2

        Dim oTraceListener As New T4TraceListener(Me._description)
        Trace.Listeners.Add(oTraceListener)
        Me._traceListener = oTraceListener
    End Sub


    ''' <summary>
    ''' Create a new logger.
    ''' </summary>
    ''' <remarks>
    ''' If the category name resolves to a type, a <see cref="T4TraceLogger(Of T)"/> for that
    ''' type is created; otherwise a new instance of the <see cref="T4TraceLogger"/>.
    ''' </remarks>
    ''' <returns>ILogger instance</returns>
    Public Function CreateLogger(categoryName As String) As ILogger Implements ILoggerProvider.CreateLogger

		' Type.GetType resolves an unqualified name only within the calling assembly and core
		' library; otherwise it returns Nothing and the plain category logger is used.
		Dim loType = Type.GetType(categoryName)

		Dim loILogger As ILogger = Nothing
		If (loType IsNot Nothing) Then
			' The generic logger takes its category from the type's assembly name, not from
			' categoryName.
			loILogger = TryCast(Activator.CreateInstance(GetType(T4TraceLogger(Of)).MakeGenericType(loType)), ILogger)
		End If

		Return If(loILogger, New T4TraceLogger(categoryName))
	End Function

	''' <inheritdoc />
	Public Sub Dispose() Implements IDisposable.Dispose
		' Only the listener this provider added is removed, so listeners added by other
		' providers stay registered.
		Dim loTraceListener As T4TraceListener = Me._traceListener
		Me._traceListener = Nothing
		If loTraceListener IsNot Nothing Then
			Trace.Listeners.Remove(loTraceListener)
			loTraceListener.Dispose()
		End If
	End Sub

End Class
End Namespace
