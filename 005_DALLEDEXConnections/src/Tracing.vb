' Copy of 004_DALLEDEXTraceListener/src/Tracing.vb (Friend there, so each part holds its own).
Option Strict On
Option Explicit On
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Diagnostics

''' <summary>
''' Shared-only tracing front end: each method picks a category and hands the text to
''' System.Diagnostics.Trace, gated by the level properties below, and some also echo it to the
''' console.
''' </summary>
Friend Class Tracing

  ''' <summary>
  ''' Ordered so that a larger value means more detail, from None = 0 to Verbose = 4; the level
  ''' properties rely on this order.
  ''' </summary>
  Private Enum TraceLevel
    None
    [Error]
    Warning
    Information
    Verbose
  End Enum

  Public Class Category
    Public Shared ReadOnly [Error] As String = "Error"
    Public Shared ReadOnly Warning As String = "Warning"
    ''' <summary>
    ''' The name of the assembly this code is compiled into, so general messages carry the
    ''' component's own name as their category.
    ''' </summary>
    Public Shared ReadOnly Component As String = Global.System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
    Public Shared ReadOnly Timing As String = "Timing"
    Public Shared ReadOnly Client As String = "Client"
    Public Shared ReadOnly System As String = "System"
    Public Shared ReadOnly EMail As String = "EMail"
    Public Shared ReadOnly SMS As String = "TxtMsg"
    Public Shared ReadOnly Support As String = "Support"
    Public Shared ReadOnly Validation As String = "Validation"
  End Class

  ''' <summary>
  ''' Runs after the field initializers, so a parseable appSettings "TraceLevel" replaces the
  ''' Information default; a missing or non-numeric value keeps it.
  ''' </summary>
  Shared Sub New()
    Dim configTraceLevels = ConfigurationManager.AppSettings("TraceLevel")
    Dim level As Integer
    ' The integer is cast without a range check: 2 gives Warning, so error and warning messages
    ' pass; 9 lies above Verbose and turns every level on; 0 or a negative value leaves Switch1
    ' alone to decide.
    If Not (String.IsNullOrEmpty(configTraceLevels)) AndAlso Int32.TryParse(configTraceLevels, level) Then
      tracingLevel = CType(level, TraceLevel)
    End If
  End Sub

#Region "Public Members"
  ''' <summary>
  ''' SMS and Support messages are written at any level; ErrorsToConsole only adds a console copy.
  ''' </summary>
  Public Shared Sub SMSTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.SMS)
    If ErrorsToConsole Then Console.WriteLine(message)
  End Sub

  Public Shared Sub SMSTrace(format As String, ByVal ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.SMS)
    If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
  End Sub

  Public Shared Sub SupportTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.Support)
    If ErrorsToConsole Then Console.WriteLine(message)
  End Sub

  Public Shared Sub SupportTrace(format As String, ByVal ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Support)
    If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
  End Sub

  ''' <summary>
  ''' Written at any level and only to the trace listeners.
  ''' </summary>
  Public Shared Sub EmailTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.EMail)
  End Sub

  Public Shared Sub EmailTrace(format As String, ByVal ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.EMail)
    If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
  End Sub

  ''' <summary>
  ''' The once-only variants bypass the level properties; whether they write depends only on the key
  ''' and its period.
  ''' </summary>
  Public Shared Sub EmailTraceOnce(per As Per, key As String, format As String, ByVal ParamArray args() As Object)
    TraceOnce(per, key, Category.EMail, format, args)
  End Sub

  Public Shared Sub ErrorTrace(message As String)
    If TraceError Then
      System.Diagnostics.Trace.WriteLine(message, Category.Error)
      If ErrorsToConsole Then Console.WriteLine(message)
    End If
  End Sub

  Public Shared Sub ErrorTrace(format As String, ByVal ParamArray args() As Object)
    If TraceError Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error)
      If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End If
  End Sub

  Public Shared Sub ErrorTraceOnce(per As Per, key As String, format As String, ByVal ParamArray args() As Object)
    TraceOnce(per, key, Category.[Error], format, args)
  End Sub

  Public Shared Sub WarnTrace(message As String)
    If TraceWarning Then
      System.Diagnostics.Trace.WriteLine(message, Category.Warning)
    End If
  End Sub

  Public Shared Sub WarnTrace(format As String, ByVal ParamArray args() As Object)
    If TraceWarning Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning)
    End If
  End Sub

  Public Shared Sub WarnTraceOnce(per As Per, key As String, format As String, ByVal ParamArray args() As Object)
    TraceOnce(per, key, Category.Warning, format, args)
  End Sub

  ''' <summary>
  ''' Writes to the console whatever the level or ErrorsToConsole.
  ''' </summary>
  Public Shared Sub ConsoleTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.Component)
    Console.WriteLine(message)
  End Sub

  Public Shared Sub ConsoleTrace(format As String, ByVal ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    Console.WriteLine(String.Format(format, args))
  End Sub

  Public Shared Sub InfoTrace(message As String)
    If TraceInfo Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  Public Shared Sub InfoTraceOnce(per As Per, key As String, format As String, ByVal ParamArray args() As Object)
    TraceOnce(per, key, Category.Component, format, args)
  End Sub

  Public Shared Sub InfoTrace(format As String, ByVal ParamArray args() As Object)
    If TraceInfo Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub

  ''' <summary>
  ''' Gated by its own ChartDataTrace switch at Info or above; the appSettings level has no effect
  ''' here.
  ''' </summary>
  Public Shared Sub DataTrace(message As String)
    If DataSwitch.TraceInfo Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  Public Shared Sub DataTrace(format As String, ByVal ParamArray args() As Object)
    If DataSwitch.TraceInfo Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub

  ''' <summary>
  ''' Verbose output passes only when Switch1 is at Verbose or the appSettings level is 4 or more.
  ''' </summary>
  Public Shared Sub Trace(message As String)
    If TraceVerbose Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  Public Shared Sub Trace(format As String, ByVal ParamArray args() As Object)
    If TraceVerbose Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Used when appSettings gives no usable "TraceLevel".
  ''' </summary>
  Private Shared tracingLevel As TraceLevel = TraceLevel.Information
  ''' <summary>
  ''' Configured as "TraceLevelSwitch". A level property is true if either this switch or
  ''' tracingLevel allows it, so the more detailed of the two wins.
  ''' </summary>
  Private Shared ReadOnly [Switch1] As New TraceSwitch("TraceLevelSwitch", "Trace Data")
  ''' <summary>
  ''' The default value "1" leaves it enabled unless configuration turns it off.
  ''' </summary>
  Private Shared ReadOnly [Switch_Performance] As New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
  Private Shared ReadOnly DataSwitch As New TraceSwitch("ChartDataTrace", "Trace Data")
  ''' <summary>
  ''' Maps a key to the earliest time its message may be written again. All categories share it, so
  ''' one key used for both a warning and an error suppresses both.
  ''' </summary>
  Private Shared ReadOnly TraceOnceEvents As New ConcurrentDictionary(Of String, DateTime)()
  ''' <summary>
  ''' Public and writable at run time; it is read on every call that can echo to the console.
  ''' </summary>
  Public Shared ErrorsToConsole As Boolean = False

  ''' <summary>
  ''' Example: with Switch1 off and tracingLevel at Warning (2), 2 is not below Error (1), so this
  ''' is true.
  ''' </summary>
  Public Shared ReadOnly Property TraceError() As Boolean
    Get
      Return [Switch1].TraceError OrElse Not (tracingLevel < TraceLevel.[Error])
    End Get
  End Property

  Public Shared ReadOnly Property TraceWarning() As Boolean
    Get
      Return [Switch1].TraceWarning OrElse Not (tracingLevel < TraceLevel.Warning)
    End Get
  End Property

  Public Shared ReadOnly Property TraceInfo() As Boolean
    Get
      Return [Switch1].TraceInfo OrElse Not (tracingLevel < TraceLevel.Information)
    End Get
  End Property

  Public Shared ReadOnly Property TraceVerbose() As Boolean
    Get
      Return [Switch1].TraceVerbose OrElse Not (tracingLevel < TraceLevel.Verbose)
    End Get
  End Property

  ''' <summary>
  ''' True when the performance switch is enabled or a debugger is attached.
  ''' </summary>
  Public Shared ReadOnly Property TracePerformance() As Boolean
    Get
      Return [Switch_Performance].Enabled OrElse Debugger.IsAttached
    End Get
  End Property

  ''' <summary>
  ''' Traces a message once for the given period (Once per time), identified by the key.
  ''' </summary>
  ''' <param name="period">The time period for this trace. (Hour, day, ever)</param>
  ''' <param name="key">Unique key for the trace. Preferred format 'Method.MeaningfulKey'.</param>
  ''' <param name="traceCategory">The trace category.</param>
  ''' <param name="format">Text containing zero or more format items.</param>
  ''' <param name="args">An Object array containing zero or more objects to format.</param>
  Private Shared Sub TraceOnce(period As Per, key As String, traceCategory As String, format As String, ByVal ParamArray args() As Object)
    Dim logAt As DateTime = DateTime.Now
    ' The lock makes checking and updating a key one step, so two threads racing on a new key
    ' write the message once.
    SyncLock TraceOnceEvents
    ' When the key is absent, TryGetValue sets logAt to its default, which lies in the past, so
    ' the message goes through.
    If TraceOnceEvents.TryGetValue(key, logAt) Then
      ' A stored time still ahead means the period has not run out, so the message is skipped.
      If logAt > DateTime.Now Then
        Return
      End If
    End If

    ' Example: Per.Hour at 10:00 stores 11:00; a call at 10:30 is skipped, and one at 11:05 writes
    ' and stores 12:05.
    Select Case period
      Case Per.Hour
        logAt = DateTime.Now.AddHours(1)
        Exit Select
      Case Per.Day
        logAt = DateTime.Now.AddDays(1)
        Exit Select
      ' Ever, and any other value, stores DateTime.MaxValue, so the key never writes again while
      ' the process runs.
      Case Else
        logAt = DateTime.MaxValue
        Exit Select
    End Select

    TraceOnceEvents.AddOrUpdate(key, logAt, Function(k, v) logAt)
    End SyncLock

    ' Written after the lock is released, so a slow listener does not block other callers of
    ' TraceOnce; the format is applied only when the message is actually written.
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), traceCategory)
  End Sub

  ''' <summary>
  ''' The class has only shared members, and no instances can be created.
  ''' </summary>
  Private Sub New()
  End Sub

End Class

''' <summary>
''' The period for the once-only traces; any value other than Hour or Day is treated as Ever.
''' </summary>
Friend Enum Per
  Hour
  Day
  Ever
End Enum
