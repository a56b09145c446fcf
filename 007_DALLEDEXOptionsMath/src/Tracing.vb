Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Diagnostics

''' <summary>
''' All members are Shared. SMS, Support, EMail, Console and once-traces ignore the level;
''' Error, Warning, Info and verbose traces check it.
''' </summary>
Friend Class Tracing

	Public Class Category

		Public Shared ReadOnly [Error] As [String] = "Error"
		Public Shared ReadOnly Warning As [String] = "Warning"
		''' <summary>
		''' Resolved once to this assembly's name and used as the category for Info, verbose and
		''' Data traces.
		''' </summary>
		Public Shared ReadOnly Component As [String] = Reflection.Assembly.GetExecutingAssembly().GetName().Name

		'Category for the timing
		Public Shared ReadOnly Timing As [String] = "Timing"

		' Category for client applications
		Public Shared ReadOnly Client As [String] = "Client"

		'Category for System messages
		Public Shared ReadOnly System As [String] = "System"

		'Category for EMail
		Public Shared ReadOnly EMail As [String] = "EMail"

		Public Shared ReadOnly SMS As [String] = "TxtMsg"

		'Category for Support Issues
		Public Shared ReadOnly Support As [String] = "Support"

		'Category for Validation
		Public Shared ReadOnly Validation As [String] = "Validation"

	End Class

	Private Enum TraceLevel
		None = 0
		[Error] = 1
		Warning = 2
		Information = 3
		Verbose = 4
	End Enum

	''' <summary>
	''' This default applies when the TraceLevel app setting is missing or not an integer, and
	''' it leaves Error, Warning and Info on.
	''' </summary>
	Private Shared tracingLevel As TraceLevel = TraceLevel.Information
	Private Shared ReadOnly Switch1 As New System.Diagnostics.TraceSwitch("TraceLevelSwitch", "Trace Data")

	''' <summary>
	''' The default value "1" enables this switch when configuration does not set it.
	''' </summary>
	Private Shared ReadOnly Switch_Performance As New System.Diagnostics.BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")

	'Field on which we will Trace 
	Private Shared ReadOnly DataSwitch As New System.Diagnostics.TraceSwitch("ChartDataTrace", "Trace Data")

	''' <summary>
	''' Maps each key to the time before which repeats are dropped. Keys are shared across
	''' categories, so an error and a warning with the same key suppress each other.
	''' </summary>
	Private Shared ReadOnly TraceOnceEvents As New ConcurrentDictionary(Of String, DateTime)()


	Shared Sub New()
		Dim strTraceLevel As String
		Dim intTraceLevel As Integer

		' Any integer is accepted: above 4 acts like Verbose, while 0 or below turns
		' level-based tracing off and leaves only the switch.
		strTraceLevel = ConfigurationManager.AppSettings("TraceLevel")
		If Not String.IsNullOrEmpty(strTraceLevel) AndAlso
		 Int32.TryParse(strTraceLevel, intTraceLevel) Then
			tracingLevel = CType(intTraceLevel, TraceLevel)
		End If
	End Sub

	Public Shared Sub SMSTrace(message As String)
		System.Diagnostics.Trace.WriteLine(message, Category.SMS)

		If ErrorsToConsole Then
			Console.WriteLine(message)
		End If
	End Sub

	Public Shared Sub SMSTrace(format As String, ParamArray args() As Object)
		System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.SMS)

		If ErrorsToConsole Then
			Console.WriteLine(String.Format(format, args))
		End If
	End Sub

	Public Shared Sub SupportTrace(message As String)
		System.Diagnostics.Trace.WriteLine(message, Category.Support)

		If ErrorsToConsole Then
			Console.WriteLine(message)
		End If
	End Sub

	Public Shared Sub SupportTrace(format As String, ParamArray args() As Object)
		System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Support)

		If ErrorsToConsole Then
			Console.WriteLine(String.Format(format, args))
		End If
	End Sub

	Public Shared Sub EmailTrace(message As String)
		System.Diagnostics.Trace.WriteLine(message, Category.EMail)
	End Sub

	Public Shared Sub EmailTrace(format As String, ParamArray args() As Object)
		System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.EMail)

		If ErrorsToConsole Then
			Console.WriteLine(String.Format(format, args))
		End If
	End Sub

	''' <summary>
	''' Off by default. When set, errors, SMS, Support and formatted EMail traces are also
	''' echoed to the console.
	''' </summary>
	Public Shared ErrorsToConsole As Boolean = False

	Public Shared Sub EmailTraceOnce(per As Per, key As String, format As String,
								ParamArray args() As Object)
		TraceOnce(per, key, Category.EMail, format, args)
	End Sub

	''' <summary>
	'''     Output an Error message.
	''' </summary>
	''' <param name="message">A message to send to the trace.</param>
	Public Shared Sub [ErrorTrace](message As [String])
		If TraceError Then
			System.Diagnostics.Trace.WriteLine(message, Category.[Error])

			If ErrorsToConsole Then
				Console.WriteLine(message)
			End If
		End If
	End Sub

	''' <summary>
	'''     Output an Error message with parameters.
	''' </summary>
	''' <param name="format">A composite format string.</param>
	''' <param name="args">An object array containing zero or more objects to format.</param>
	Public Shared Sub [ErrorTrace](format As [String], ParamArray args() As Object)
		If TraceError Then
			System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.[Error])

			If ErrorsToConsole Then
				Console.WriteLine(String.Format(format, args))
			End If
		End If
	End Sub

	Public Shared Sub ErrorTraceOnce(per As Per, key As String, format As String,
								ParamArray args() As Object)
		TraceOnce(per, key, Category.[Error], format, args)
	End Sub

	''' <summary>
	'''     Output a Warning message.
	''' </summary>
	''' <param name="message">A message to send to the trace.</param>
	Public Shared Sub [WarnTrace](message As [String])
		If TraceWarning Then
			System.Diagnostics.Trace.WriteLine(message, Category.Warning)
		End If
	End Sub

	''' <summary>
	''' Output a Warning message with parameters.
	''' </summary>
	''' <param name="format">A composite format string.</param>
	''' <param name="args">An object array containing zero or more objects to format.</param>
	Public Shared Sub [WarnTrace](format As [String], ParamArray args() As Object)
		If TraceWarning Then
			System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning)
		End If
	End Sub

	''' <summary>
	''' Output a Warning message with parameters.
	''' </summary>
	''' <param name="per">The frequency to trace</param>
	''' <param name="key">The key to identify the event</param>
	''' <param name="format">A composite format string.</param>
	''' <param name="args">An object array containing zero or more objects to format.</param>
	Public Shared Sub WarnTraceOnce(per As Per, key As String, format As String,
								ParamArray args() As Object)
		TraceOnce(per, key, Category.Warning, format, args)
	End Sub

	''' <summary>
	''' Output tracing to console
	''' </summary>
	''' <param name="message"></param>
	Public Shared Sub [ConsoleTrace](message As [String])
		System.Diagnostics.Trace.WriteLine(message, Category.Component)
		Console.WriteLine(message)
	End Sub

	''' <summary>
	''' Output tracing to console
	''' </summary>
	''' <param name="format"></param>
	''' <param name="args"></param>
	Public Shared Sub [ConsoleTrace](format As [String], ParamArray args() As Object)
		System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
		Console.WriteLine(String.Format(format, args))
	End Sub

	''' <summary>
	'''     Output an information message.
	''' </summary>
	''' <param name="message">A message to send to the trace.</param>
	Public Shared Sub [InfoTrace](message As [String])
		If TraceInfo Then
			System.Diagnostics.Trace.WriteLine(message, Category.Component)
		End If
	End Sub

	''' <summary>
	'''     Output an information message with parameters.
	''' </summary>
	''' <param name="per">The frequency to trace</param>
	''' <param name="key">The key to identify the event</param>
	''' <param name="format">A composite format string.</param>
	''' <param name="args">An object array containing zero or more objects to format.</param>
	Public Shared Sub InfoTraceOnce(per As Per, key As String, format As String,
								ParamArray args() As Object)
		TraceOnce(per, key, Category.Component, format, args)
	End Sub

	''' <summary>
	'''     Output an information message with parameters.
	''' </summary>
	''' <param name="format">A composite format string.</param>
	''' <param name="args">An object array containing zero or more objects to format.</param>
	Public Shared Sub [InfoTrace](format As [String], ParamArray args() As Object)
		If TraceInfo Then
			System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
		End If
	End Sub

	''' <summary>
	'''     Trace chart data
	''' </summary>
	''' <param name="message"></param>
	Public Shared Sub [DataTrace](message As [String])
		' Governed only by the ChartDataTrace switch; the TraceLevel app setting has no effect
		' here.
		If DataSwitch.TraceInfo Then
			System.Diagnostics.Trace.WriteLine(message, Category.Component)
		End If
	End Sub

	''' <summary>
	'''     Trace chart data
	''' </summary>
	''' <param name="format"></param>
	''' <param name="args"></param>
	Public Shared Sub [DataTrace](format As [String], ParamArray args() As Object)
		If DataSwitch.TraceInfo Then
			System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
		End If
	End Sub

	''' <summary>
	'''     Output a verbose message.
	''' </summary>
	''' <param name="message">A message to send to the trace.</param>
	Public Shared Sub [Trace](message As [String])
		If TraceVerbose Then
			System.Diagnostics.Trace.WriteLine(message, Category.Component)
		End If
	End Sub

	''' <summary>
	''' Writes under the caller's category instead of Component, still gated by TraceVerbose.
	''' </summary>
	Public Shared Sub [Trace](message As [String], catagory As [String])
		If TraceVerbose Then
			System.Diagnostics.Trace.WriteLine(message, catagory)
		End If
	End Sub

	''' <summary>
	'''     Output a verbose message with parameters.
	''' </summary>
	''' <param name="format">A composite format string.</param>
	''' <param name="args">An object array containing zero or more objects to format.</param>
	Public Shared Sub [Trace](format As [String], ParamArray args() As Object)
		If TraceVerbose Then
			System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
		End If
	End Sub

	Private Sub New()
	End Sub

	''' <summary>
	'''     Tests if error tracing is turned on.
	''' </summary>
	''' <value>true if error tracing is on, false otherwise.</value>
	Public Shared ReadOnly Property TraceError() As Boolean
		Get
			' Either source can turn a level on, and the app setting cannot turn off what the
			' switch enables. With the switch off and a setting of 2, only errors and warnings
			' are traced.
			Return Switch1.TraceError OrElse tracingLevel >= TraceLevel.Error
		End Get
	End Property

	''' <summary>
	'''     Tests if warning tracing is turned on.
	''' </summary>
	''' <value>true if warning tracing is on, false otherwise.</value>
	Public Shared ReadOnly Property TraceWarning() As Boolean
		Get
			Return Switch1.TraceWarning OrElse tracingLevel >= TraceLevel.Warning
		End Get
	End Property

	''' <summary>
	'''     Tests if information tracing is turned on.
	''' </summary>
	''' <value>true if information tracing is on, false otherwise.</value>
	Public Shared ReadOnly Property TraceInfo() As Boolean
		Get
			Return Switch1.TraceInfo OrElse tracingLevel >= TraceLevel.Information
		End Get
	End Property

	''' <summary>
	'''     Tests if verbose tracing is turned on.
	''' </summary>
	''' <value>true if verbose tracing is on, false otherwise.</value>
	Public Shared ReadOnly Property TraceVerbose() As Boolean
		Get
			Return Switch1.TraceVerbose OrElse tracingLevel >= TraceLevel.Verbose
		End Get
	End Property

	Public Shared ReadOnly Property TracePerformance() As Boolean
		Get
			' Also on whenever a debugger is attached, regardless of configuration.
			Return Switch_Performance.Enabled OrElse Debugger.IsAttached
		End Get
	End Property

	Private Shared Sub TraceOnce(period As Per, key As String, category As String,
							format As String, ParamArray args() As Object)
		' This value is overwritten, because TryGetValue sets flag to MinValue when the key is
		' missing.
		Dim flag As New DateTime()
		flag = DateTime.Now

		SyncLock TraceOnceEvents
		If TraceOnceEvents.TryGetValue(key, flag) Then
			' Skips the trace while the stored expiry is still ahead; an expired entry falls
			' through and is renewed.
			If DateTime.Compare(flag, DateTime.Now) > 0 Then
				Return
			End If
		End If

		' Hour and Day set the next allowed time. Ever and any other value use MaxValue, so
		' the key never traces again.
		Select Case period
			Case Per.Hour
				flag = DateTime.Now.AddHours(1)
			Case Per.Day
				flag = DateTime.Now.AddDays(1)
			Case Else
				flag = DateTime.MaxValue
		End Select
		' Stores the new expiry whether or not the key already existed.
		TraceOnceEvents.AddOrUpdate(key, flag, Function(k, v) flag)
		End SyncLock

		' Written without any TraceLevel check; only the period decides.
		System.Diagnostics.Trace.WriteLine(String.Format(format, args), category)
	End Sub


End Class
