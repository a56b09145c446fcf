' Provides shared tracing helpers that write to System.Diagnostics.Trace listeners under a
' category string. Level-gated helpers check a property that is true when either the
' TraceLevelSwitch from configuration or the TraceLevel app setting, read once in the shared
' constructor, reaches that level. SMS, Support, Email and Console helpers write without any level
' check, and some also echo to the console when ErrorsToConsole is set. The TraceOnce helpers
' throttle repeated messages by key through a shared dictionary of expiry times.
Imports System
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports Microsoft.VisualBasic
Imports System.Configuration


''' <summary>
''' Values rise with verbosity, so the properties below enable a level with a "&gt;=" comparison.
''' </summary>
Public Enum TraceLevel

    None = 0
    [Error] = 1
    Warning = 2
    Information = 3
    Verbose = 4
End Enum

''' <summary>
''' Sets how long a TraceOnce key stays silent after it is logged: one hour, one day, or for the
''' rest of the process.
''' </summary>
Public Enum Per
    Hour = 0
    Day = 1
    Ever = 2
End Enum

Friend Class Tracing

#Region "Members"

    ''' <summary>
    ''' Category strings are passed as the category argument to Trace.WriteLine. Component is the
    ''' name of the executing assembly and is used for info, data, verbose and console output.
    ''' </summary>
    Public Class Category

        Public Shared ReadOnly [Error] As String = "Error"
        Public Shared ReadOnly Warning As String = "Warning"
        Public Shared ReadOnly Component As String = Global.System.Reflection.Assembly.GetExecutingAssembly().GetName.Name

        Public Shared ReadOnly Timing As String = "Timing"
        Public Shared ReadOnly Client As String = "Client"
        Public Shared ReadOnly System As String = "System"

        Public Shared ReadOnly EMail As String = "EMail"
        Public Shared ReadOnly SMS As String = "TxtMsg"
        Public Shared ReadOnly Support As String = "Support"
        Public Shared ReadOnly Validation As String = "Validation"

    End Class

    ''' <summary>
    ''' Defaults to Information, so error, warning and info output is on unless the TraceLevel app
    ''' setting lowers it.
    ''' </summary>
    Private Shared tracingLevel As TraceLevel = TraceLevel.Information

    ''' <summary>
    ''' Switch1 is read from the application's configuration under TraceLevelSwitch. DataSwitch
    ''' alone gates DataTrace and ignores tracingLevel. The performance switch defaults to "1", so
    ''' it is enabled unless configuration says otherwise.
    ''' </summary>
    Private Shared ReadOnly Switch1 As New System.Diagnostics.TraceSwitch("TraceLevelSwitch", "Trace Data")
    Private Shared ReadOnly Switch_Performance As New System.Diagnostics.BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
    Private Shared ReadOnly DataSwitch As New System.Diagnostics.TraceSwitch("ChartDataTrace", "Trace Data")

    ''' <summary>
    ''' Maps each TraceOnce key to the time before which that key stays silent.
    ''' </summary>
    Private Shared ReadOnly TraceOnceEvents As New ConcurrentDictionary(Of String, DateTime)

    Public Shared ErrorsToConsole As Boolean = False

#End Region

#Region "Ctor"

    ''' <summary>
    ''' A missing or non-numeric TraceLevel keeps the default. Any integer is cast without a range
    ''' check, so 9 acts like Verbose and 0 turns off only the app-setting path.
    ''' </summary>
    Shared Sub New()

        Dim lsLevel As String = ConfigurationManager.AppSettings("TraceLevel")

        Dim lnLevel As Integer
        If Not String.IsNullOrEmpty(lsLevel) AndAlso Integer.TryParse(lsLevel, lnLevel) Then
            tracingLevel = CType(lnLevel, TraceLevel)
        End If

    End Sub

#End Region

#Region "Class Methods"

#Region "METHOD: [SMS]Trace"

    Public Shared Sub SMSTrace(ByVal message As String)

        'always to output
        System.Diagnostics.Trace.WriteLine(message, Category.SMS)

        If Tracing.ErrorsToConsole Then
            Console.WriteLine(message)
        End If

    End Sub

    Public Shared Sub SMSTrace(ByVal format As String, ByVal ParamArray args As Object())

        'always to output
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.SMS)

        If Tracing.ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If

    End Sub

#End Region

#Region "METHOD: Support[Trace(Once)]"

    Public Shared Sub SupportTrace(ByVal message As String)

        'always to output
        System.Diagnostics.Trace.WriteLine(message, Category.Support)

        If Tracing.ErrorsToConsole Then
            Console.WriteLine(message)
        End If

    End Sub

    Public Shared Sub SupportTrace(ByVal format As String, ByVal ParamArray args As Object())

        'always to output
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Support)

        If Tracing.ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If

    End Sub

#End Region

#Region "METHOD: [Email]Trace"

    Public Shared Sub EmailTrace(ByVal message As String)

        'always to output
        System.Diagnostics.Trace.WriteLine(message, Category.EMail)

    End Sub

    Public Shared Sub EmailTrace(ByVal format As String, ByVal ParamArray args As Object())

        'always to output
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.EMail)

        If Tracing.ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If

    End Sub

    ''' <summary>
    ''' Unlike EmailTrace, this goes through TraceOnce, so repeats of the same key are suppressed
    ''' until the period expires.
    ''' </summary>
    Public Shared Sub EmailTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args As Object())

        TraceOnce(per, key, Category.EMail, format, args)

    End Sub

#End Region

#Region "METHOD: [Error]Trace"

    ''' <summary>
    ''' Writes only when TraceError is true, and echoes to the console only when ErrorsToConsole is
    ''' also set.
    ''' </summary>
    Public Shared Sub ErrorTrace(ByVal message As String)

        If TraceError Then
            System.Diagnostics.Trace.WriteLine(message, Category.Error)

            If Tracing.ErrorsToConsole Then
                Console.WriteLine(message)
            End If

        End If

    End Sub

    Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args As Object())

        If TraceError Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error)

            If Tracing.ErrorsToConsole Then
                Console.WriteLine(String.Format(format, args))
            End If

        End If

    End Sub

    ''' <summary>
    ''' TraceOnce does not check TraceError, so this writes even when error tracing is off.
    ''' </summary>
    Public Shared Sub ErrorTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args As Object())

        TraceOnce(per, key, Category.Error, format, args)

    End Sub

#End Region

#Region "METHOD: WarnTrace"

    Public Shared Sub WarnTrace(ByVal message As String)

        If TraceWarning Then
            System.Diagnostics.Trace.WriteLine(message, Category.Warning)
        End If

    End Sub

    Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args As Object())

        If TraceWarning Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning)
        End If

    End Sub

    Public Shared Sub WarnTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args As Object())

        TraceOnce(per, key, Category.Warning, format, args)

    End Sub

#End Region

#Region "METHOD: Console[Trace]"

    ''' <summary>
    ''' Always writes to both the Trace listeners and the console, whatever the trace level is.
    ''' </summary>
    Public Shared Sub ConsoleTrace(ByVal message As String)

        System.Diagnostics.Trace.WriteLine(message, Category.Component)
        Console.WriteLine(message)

    End Sub

    Public Shared Sub ConsoleTrace(ByVal format As String, ByVal ParamArray args As Object())

        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        Console.WriteLine(String.Format(format, args))

    End Sub

#End Region

#Region "METHOD: Info(Once)Trace"

    Public Shared Sub InfoTrace(ByVal message As String)

        If TraceInfo Then
            System.Diagnostics.Trace.WriteLine(message, Category.Component)
        End If

    End Sub

    Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args As Object())

        If TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If

    End Sub

#End Region

#Region "METHOD: DataTrace"

    ''' <summary>
    ''' Uses DataSwitch's own Info level, so chart-data output can be turned on without raising the
    ''' main trace level.
    ''' </summary>
    Public Shared Sub DataTrace(ByVal message As String)

        If DataSwitch.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(message, Category.Component)
        End If

    End Sub

    Public Shared Sub DataTrace(ByVal format As String, ByVal ParamArray args As Object())

        If DataSwitch.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If

    End Sub

#End Region

#Region "METHOD: Trace"

    'verbose trace
    Public Shared Sub Trace(ByVal message As String)

        If TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(message, Category.Component)
        End If

    End Sub

    'verbose trace

    Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args As Object())

        If TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If

    End Sub

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Either source can enable a level. For example, with TraceLevel=1 and the switch at Verbose,
    ''' all four properties are still true.
    ''' </summary>
    Public Shared ReadOnly Property TraceError() As Boolean
        Get
            Return Switch1.TraceError OrElse tracingLevel >= TraceLevel.Error
        End Get
    End Property

    Public Shared ReadOnly Property TraceWarning() As Boolean
        Get
            Return Switch1.TraceWarning OrElse tracingLevel >= TraceLevel.Warning
        End Get
    End Property

    Public Shared ReadOnly Property TraceInfo() As Boolean
        Get
            Return Switch1.TraceInfo OrElse tracingLevel >= TraceLevel.Information
        End Get
    End Property

    Public Shared ReadOnly Property TraceVerbose() As Boolean
        Get
            Return Switch1.TraceVerbose OrElse tracingLevel >= TraceLevel.Verbose
        End Get
    End Property

    Public Shared ReadOnly Property TracePerformance() As Boolean
        Get
            ' Performance tracing is also on whenever a debugger is attached.
            Return Switch_Performance.Enabled OrElse Debugger.IsAttached
        End Get
    End Property

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Throttles by key alone, so ErrorTraceOnce and WarnTraceOnce calls that share a key also
    ''' share one expiry. The lock makes the read-check-update step atomic across threads, which the
    ''' concurrent dictionary alone does not do.
    ''' </summary>
    Private Shared Sub TraceOnce(ByVal period As Per, ByVal key As String, ByVal traceCategory As String, ByVal format As String, ByVal ParamArray args As Object())

        Dim dateOfLastEvent As DateTime = DateTime.Now

        SyncLock TraceOnceEvents
        ' TryGetValue overwrites the initial Now value. An unexpired entry means the message is
        ' dropped, and a missing or expired entry falls through to log.
        If TraceOnceEvents.TryGetValue(key, dateOfLastEvent) AndAlso dateOfLastEvent > DateTime.Now Then
            ' Hasn't expired - don't log.
        Else

            ' For example, Per.Hour logged at 10:00 stores 11:00, and calls with the same key
            ' before then are silent. Ever stores MaxValue, so that key logs only once per
            ' process.
            Select Case period
                Case Per.Hour
                    dateOfLastEvent = DateTime.Now.AddHours(1)
                Case Per.Day
                    dateOfLastEvent = DateTime.Now.AddDays(1)
                Case Else
                    dateOfLastEvent = DateTime.MaxValue
            End Select

            'overwrites with new date
            TraceOnceEvents.AddOrUpdate(key, dateOfLastEvent, Function(k, v) dateOfLastEvent)

            System.Diagnostics.Trace.WriteLine(String.Format(format, args), traceCategory)

        End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The private constructor prevents instances, because every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

End Class
