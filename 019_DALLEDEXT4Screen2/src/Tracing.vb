' Static tracing helpers write messages to System.Diagnostics.Trace under a category string, gated
' by severity. Error, warning, info and verbose output pass when either the TraceLevelSwitch
' switch or the TraceLevel app setting (default Information) allows that level. Data tracing
' follows only its own ChartDataTrace switch. SMS, support, email and console traces have no gate,
' and several echo to the console when ErrorsToConsole is set. The once-only methods throttle
' repeats by key, through a shared dictionary of expiry times guarded by a lock.
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.IO.Compression
Imports System.Reflection

Friend Class Tracing
    ''' <summary>
    ''' These category names go as the second argument to Trace.WriteLine, which puts them before
    ''' the message. Component is the running assembly's name and is used by the info, data, verbose
    ''' and console traces.
    ''' </summary>
    Public Class Category
        Public Shared ReadOnly [Error] As String = "Error"
        Public Shared ReadOnly Warning As String = "Warning"
        Public Shared ReadOnly Component As String = Assembly.GetExecutingAssembly().GetName().Name
        Public Shared ReadOnly Timing As String = "Timing"
        Public Shared ReadOnly Client As String = "Client"
        Public Shared ReadOnly System As String = "System"
        Public Shared ReadOnly EMail As String = "EMail"
        Public Shared ReadOnly SMS As String = "TxtMsg"
        Public Shared ReadOnly Support As String = "Support"
        Public Shared ReadOnly Validation As String = "Validation"
    End Class


#Region " Private Members "
    ''' <summary>
    ''' Because the default is Information, error, warning and info traces are on with no switch
    ''' configured. The shared constructor may replace this value.
    ''' </summary>
    Private Shared tracingLevel As TraceLevel = TraceLevel.Information
    ''' <summary>
    ''' This switch is ORed with tracingLevel in the TraceX properties, so it can only add levels
    ''' and never suppresses ones that tracingLevel allows.
    ''' </summary>
    Private Shared ReadOnly Switch1 As TraceSwitch = New TraceSwitch("TraceLevelSwitch", "Trace Data")
    ''' <summary>
    ''' The default "1" enables it unless configuration turns it off; only TracePerformance reads
    ''' it.
    ''' </summary>
    Private Shared ReadOnly Switch_Performance As BooleanSwitch = New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
    ''' <summary>
    ''' Gates DataTrace alone, independent of tracingLevel and Switch1.
    ''' </summary>
    Private Shared ReadOnly DataSwitch As TraceSwitch = New TraceSwitch("ChartDataTrace", "Trace Data")

#End Region

#Region " Constructors "
    ' Note: This open class should not be instantiated outside this class
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Reads the TraceLevel app setting once per process; a missing, empty or non-integer value
    ''' keeps the default.
    ''' </summary>
    Shared Sub New()
        Dim configuredSetting = ConfigurationManager.AppSettings.Item("TraceLevel")

        If Not String.IsNullOrEmpty(configuredSetting) Then
            Dim level As Integer
            ' Any integer is cast with no range check. 4 or more enables verbose, while 0 or below
            ' leaves only what Switch1 allows.
            If Integer.TryParse(configuredSetting, level) Then tracingLevel = CType(level, TraceLevel)
        End If
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' SMS, support and email traces write whatever the level; ErrorsToConsole decides only the
    ''' console echo.
    ''' </summary>
    Public Shared Sub SMSTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, [Category].SMS)
        If ErrorsToConsole Then Console.WriteLine(message)
    End Sub
    Public Shared Sub SMSTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].SMS)
        If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End Sub
    Public Shared Sub SupportTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, [Category].Support)
        If ErrorsToConsole Then Console.WriteLine(message)
    End Sub
    Public Shared Sub SupportTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Support)
        If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End Sub
    ''' <summary>
    ''' This single-message overload does not echo to the console, unlike the formatted one below.
    ''' </summary>
    Public Shared Sub EmailTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, [Category].EMail)
    End Sub
    Public Shared Sub EmailTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].EMail)
        If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End Sub
    Public Shared Sub EmailTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, [Category].EMail, format, args)
    End Sub

    Public Shared ErrorsToConsole As Boolean = False

    ''' <summary>
    ''' Writes only when TraceError is true; the console echo sits inside that check, so it is
    ''' skipped too.
    ''' </summary>
    Public Shared Sub ErrorTrace(ByVal message As String)
        If TraceError Then
            System.Diagnostics.Trace.WriteLine(message, [Category].Error)
            If ErrorsToConsole Then Console.WriteLine(message)
        End If
    End Sub
    ''' <summary>
    ''' The formatted overloads call String.Format, which throws FormatException when the format
    ''' refers to more arguments than were passed.
    ''' </summary>
    Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceError Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Error)
            If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
        End If
    End Sub
    ''' <summary>
    ''' Once-only variants skip the TraceError check and the console echo and write whenever the key
    ''' isn't throttled.
    ''' </summary>
    Public Shared Sub ErrorTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, [Category].Error, format, args)
    End Sub
    ''' <summary>
    ''' Warnings never echo to the console, whatever ErrorsToConsole holds.
    ''' </summary>
    Public Shared Sub WarnTrace(ByVal message As String)
        If TraceWarning Then
            System.Diagnostics.Trace.WriteLine(message, [Category].Warning)
        End If
    End Sub
    Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceWarning Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Warning)
        End If
    End Sub
    Public Shared Sub WarnTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, [Category].Warning, format, args)
    End Sub

    ''' <summary>
    ''' Always writes to both Trace and the console, with no level check.
    ''' </summary>
    Public Shared Sub ConsoleTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, [Category].Component)
        Console.WriteLine(message)
    End Sub
    Public Shared Sub ConsoleTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Component)
        Console.WriteLine(String.Format(format, args))
    End Sub
    Public Shared Sub InfoTrace(ByVal message As String)
        If TraceInfo Then
            System.Diagnostics.Trace.WriteLine(message, [Category].Component)
        End If
    End Sub
    Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Component)
        End If
    End Sub
    ''' <summary>
    ''' Uses only the ChartDataTrace switch's info level; tracingLevel has no effect here.
    ''' </summary>
    Public Shared Sub DataTrace(ByVal message As String)
        If DataSwitch.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(message, [Category].Component)
        End If
    End Sub
    Public Shared Sub DataTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If DataSwitch.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Component)
        End If
    End Sub
    ''' <summary>
    ''' Verbose output is off by default, unless Switch1 or the app setting reaches Verbose.
    ''' </summary>
    Public Shared Sub Trace(ByVal message As String)
        If TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(message, [Category].Component)
        End If
    End Sub
    Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), [Category].Component)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Writes at most once per window for a key. With Per.Hour, a first call at 10:00 writes and
    ''' stores 11:00. A call at 10:30 finds 11:00 still ahead and returns, and a call at 11:05
    ''' writes and stores 12:05. Per.Ever stores DateTime.MaxValue, so that key never writes again.
    ''' Keys are shared across categories, so one key used in ErrorTraceOnce and WarnTraceOnce
    ''' throttles both.
    ''' </summary>
    Private Shared Sub TraceOnce(ByVal per As Per, ByVal key As String, ByVal category As String, ByVal format As String, ByVal ParamArray args() As Object)
        Dim findit As DateTime
        findit = DateTime.Now
        ' The lock makes the check and the update one step, so two threads with the same key
        ' cannot both pass. The write itself happens after the lock is released.
        SyncLock TraceOnceEvents
        If TraceOnceEvents.TryGetValue(key, findit) Then
            If findit > DateTime.Now Then
                Exit Sub
            End If
        End If
        Select Case per
            Case Per.Hour : findit = DateTime.Now.AddHours(1)
            Case Per.Day : findit = DateTime.Now.AddDays(1)
            Case Else
                findit = DateTime.MaxValue
        End Select
        ' The update function returns the newly computed expiry, which replaces the stored one.
        TraceOnceEvents.AddOrUpdate(key, findit, Function(k, v) findit)
        End SyncLock
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), [category])
    End Sub

    ''' <summary>
    ''' Not tracingLevel &lt; X means tracingLevel &gt;= X. For example, a setting of 2 (Warning)
    ''' makes TraceError and TraceWarning true, while TraceInfo then depends on Switch1 alone.
    ''' </summary>
    Public Shared ReadOnly Property TraceError() As Boolean
        Get
            Return Switch1.TraceError OrElse Not tracingLevel < TraceLevel.Error
        End Get
    End Property

    Public Shared ReadOnly Property TraceWarning() As Boolean
        Get
            Return Switch1.TraceWarning OrElse Not tracingLevel < TraceLevel.Warning
        End Get
    End Property

    Public Shared ReadOnly Property TraceInfo() As Boolean
        Get
            Return Switch1.TraceInfo OrElse Not tracingLevel < TraceLevel.Information
        End Get
    End Property

    Public Shared ReadOnly Property TraceVerbose() As Boolean
        Get
            Return Switch1.TraceVerbose OrElse Not tracingLevel < TraceLevel.Verbose
        End Get
    End Property

    ''' <summary>
    ''' True when the performance switch is enabled, which is its default, or when a debugger is
    ''' attached.
    ''' </summary>
    Public Shared ReadOnly Property TracePerformance() As Boolean
        Get
            Return (Switch_Performance.Enabled OrElse Debugger.IsAttached)
        End Get
    End Property

    ''' <summary>
    ''' Maps each TraceOnce key to the time before which it stays suppressed; this class removes no
    ''' entries.
    ''' </summary>
    Private Shared ReadOnly TraceOnceEvents As ConcurrentDictionary(Of String, DateTime) = New ConcurrentDictionary(Of String, DateTime)
End Class
