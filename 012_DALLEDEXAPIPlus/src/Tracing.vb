' Static tracing front end that writes messages to System.Diagnostics.Trace under a category
' string, filtered by level. A level is on when either the config-file TraceSwitch or the
' TraceLevel appSetting allows it, so either source alone can enable output. The appSetting is
' read once, in the shared constructor. Several writers also echo to the console when
' ErrorsToConsole is set, and ConsoleTrace always does. The TraceOnce variants share a dictionary
' of next-allowed times per key, which limits a repeated message to once per hour, once per day or
' once for the life of the process.
Imports System.Diagnostics

Class Tracing

    ''' <summary>
    ''' When True, the SMS, support and error writers and the formatted EmailTrace also print to the
    ''' console. The message-only EmailTrace does not.
    ''' </summary>
    Public Shared ErrorsToConsole As Boolean = False
    ''' <summary>
    ''' Defaults to Information, so without an appSetting TraceError, TraceWarning and TraceInfo are
    ''' already true whatever the switch says. Only TraceVerbose still depends on the switch.
    ''' </summary>
    Shared tracingLevel As TraceLevel = TraceLevel.Information

    Shared Sub New()

        ' Runs once per AppDomain, so changing the setting later does not alter tracingLevel.
        Dim tracingLevelStr = Configuration.ConfigurationManager.AppSettings("TraceLevel")

        If Not String.IsNullOrEmpty(tracingLevelStr) Then

            Dim tracingLevelValue As Integer

            ' Non-numeric text keeps the default. A numeric value is cast without a range check:
            ' "0" gives None, leaving every level to the switch alone, while "7" is stored as 7,
            ' which is at least Verbose (4) and turns every level on.
            If Integer.TryParse(tracingLevelStr, tracingLevelValue) Then
                tracingLevel = CType(tracingLevelValue, TraceLevel)
            End If
        End If

    End Sub

    Public Shared Sub SMSTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, Category.SMS)
        If ErrorsToConsole Then
            Console.WriteLine(message)
        End If
    End Sub

    ''' <summary>
    ''' format goes through String.Format, so literal braces must be doubled or a FormatException is
    ''' thrown. When echoing, the text is formatted a second time.
    ''' </summary>
    Public Shared Sub SMSTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.SMS)
        If ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If
    End Sub


    Public Shared Sub SupportTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, Category.Support)
        If ErrorsToConsole Then
            Console.WriteLine(message)
        End If
    End Sub

    Public Shared Sub SupportTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Support)
        If ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If
    End Sub

    ''' <summary>
    ''' This overload never echoes to the console, while the formatted overload below does.
    ''' </summary>
    Public Shared Sub EmailTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, Category.EMail)
    End Sub

    Public Shared Sub EmailTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.EMail)
        If ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If
    End Sub

    ''' <summary>
    ''' Rate-limited per key through TraceOnce. No level check and no console echo apply.
    ''' </summary>
    Public Shared Sub EmailTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, Category.EMail, format, args)
    End Sub

    Public Shared Sub ErrorTrace(ByVal message As String)
        If TraceError Then
            System.Diagnostics.Trace.WriteLine(message, Category.Error)
            If ErrorsToConsole Then
                Console.WriteLine(message)
            End If
        End If
    End Sub

    Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceError Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error)
            If ErrorsToConsole Then
                Console.WriteLine(String.Format(format, args))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Skips both the TraceError gate and the console echo that ErrorTrace applies.
    ''' </summary>
    Public Shared Sub ErrorTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, Category.Error, format, args)
    End Sub

    ''' <summary>
    ''' Never echoes to the console, whatever ErrorsToConsole is set to.
    ''' </summary>
    Public Shared Sub WarnTrace(ByVal message As String)
        If TraceWarning Then
            System.Diagnostics.Trace.WriteLine(message, Category.Warning)
        End If
    End Sub

    Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args() As Object)
        ' Note we check the switch level trace categories supress the level we need labeled.
        If TraceWarning Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning)
        End If
    End Sub

    Public Shared Sub WarnTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, Category.Warning, format, args)
    End Sub

    ''' <summary>
    ''' Not level-gated, and always prints to the console as well as tracing under the assembly-name
    ''' category.
    ''' </summary>
    Public Shared Sub ConsoleTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, Category.Component)
        Console.WriteLine(message)
    End Sub

    Public Shared Sub ConsoleTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        Console.WriteLine(String.Format(format, args))
    End Sub

    Public Shared Sub InfoTrace(ByVal message As String)
        If TraceInfo Then
            System.Diagnostics.Trace.WriteLine(message, Category.Component)
        End If
    End Sub

    Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args() As Object)
        ' Note we check the switch level trace categories supress the level we need labeled.
        If TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If
    End Sub

    ''' <summary>
    ''' Gated only by the separate ChartDataTrace switch, not by the appSetting level, yet written
    ''' under the same Component category as InfoTrace.
    ''' </summary>
    Public Shared Sub DataTrace(ByVal message As String)
        If DataSwitch.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(message, Category.Component)
        End If
    End Sub

    Public Shared Sub DataTrace(ByVal format As String, ByVal ParamArray args() As Object)
        ' Note we check the switch level trace categories supress the level we need labeled.
        If DataSwitch.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If
    End Sub

    ''' <summary>
    ''' Verbose output. Under the default Information appSetting, this is written only when Switch1
    ''' is set to Verbose.
    ''' </summary>
    Public Shared Sub Trace(ByVal message As String)
        If TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(message, Category.Component)
        End If
    End Sub

    Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args() As Object)
        ' Note we check the switch level trace categories supress the level we need labeled.
        If TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If
    End Sub

    ''' <summary>
    ''' Each level is the OR of the two sources, so neither source can turn off what the other has
    ''' turned on.
    ''' </summary>
    Public Shared ReadOnly Property TraceError As Boolean
        Get
            Return Switch1.TraceError OrElse tracingLevel >= TraceLevel.Error
        End Get
    End Property

    Public Shared ReadOnly Property TraceWarning As Boolean
        Get
            Return Switch1.TraceWarning OrElse tracingLevel >= TraceLevel.Warning
        End Get
    End Property

    Public Shared ReadOnly Property TraceInfo As Boolean
        Get
            Return Switch1.TraceInfo OrElse tracingLevel >= TraceLevel.Information
        End Get
    End Property

    Public Shared ReadOnly Property TraceVerbose As Boolean
        Get
            Return Switch1.TraceVerbose OrElse tracingLevel >= TraceLevel.Verbose
        End Get
    End Property

    ''' <summary>
    ''' Uses its own BooleanSwitch, which defaults to enabled through the "1" default value unless
    ''' configuration overrides it. It is also forced on whenever a debugger is attached.
    ''' </summary>
    Public Shared ReadOnly Property TracePerformance As Boolean
        Get
            Return Switch_Performance.Enabled OrElse Debugger.IsAttached
        End Get
    End Property

    ''' <summary>
    ''' These switch names are the ones the application configuration must use to set the switch
    ''' levels.
    ''' </summary>
    Private Shared ReadOnly Switch1 As New TraceSwitch("TraceLevelSwitch", "Trace Data")
    Private Shared ReadOnly Switch_Performance As New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
    Private Shared ReadOnly DataSwitch As New TraceSwitch("ChartDataTrace", "Trace Data")

    ''' <summary>
    ''' Maps each TraceOnce key to the time before which that key stays silent.
    ''' </summary>
    Private Shared ReadOnly TraceOnceEvents As _
     New System.Collections.Concurrent.ConcurrentDictionary(Of String, DateTime)

    ''' <summary>
    ''' Drops a key that is still inside its window; otherwise it stores the next-allowed time and
    ''' writes the message. Example: Per.Hour at 10:00 stores 11:00, so calls until 11:00 are
    ''' skipped. Per.Ever stores MaxValue, so that key is never traced again in this process.
    ''' </summary>
    Private Shared Sub TraceOnce(ByVal per As Per, ByVal key As String, ByVal category As String, ByVal format As String, ByVal ParamArray args() As Object)
        Dim d As DateTime = DateTime.Now
        ' The lock makes check-then-set one step, so two threads using the same key cannot both
        ' pass. The write itself happens after the lock is released.
        SyncLock TraceOnceEvents
        If TraceOnceEvents.TryGetValue(key, d) Then
            If d > DateTime.Now Then
                Exit Sub
            End If
        End If
        Select Case per
            Case Per.Hour
                d = DateTime.Now.AddHours(1)
                Exit Select
            Case Per.Day
                d = DateTime.Now.AddDays(1)
                Exit Select
            Case Else
                d = DateTime.MaxValue
                Exit Select
        End Select
        ' The update function ignores the old value, so an expired entry is simply replaced by the
        ' new deadline.
        Tracing.TraceOnceEvents.AddOrUpdate(key, d, Function(k, v) d)
        End SyncLock
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), category)
    End Sub

    ''' <summary>
    ''' The private constructor leaves the class usable only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Class Category

        Public Shared ReadOnly [Error] As String = "Error"

        Public Shared ReadOnly Warning As String = "Warning"

        ''' <summary>
        ''' Taken once from the executing assembly, so Component traces carry this library's
        ''' assembly name.
        ''' </summary>
        Public Shared ReadOnly Component As String = Global.System.Reflection.Assembly.GetExecutingAssembly().GetName().Name

        Public Shared ReadOnly Timing As String = "Timing"

        Public Shared ReadOnly Client As String = "Client"

        Public Shared ReadOnly System As String = "System"

        Public Shared ReadOnly EMail As String = "EMail"

        ''' <summary>
        ''' The category text differs from the field name, so trace filters must match "TxtMsg".
        ''' </summary>
        Public Shared ReadOnly SMS As String = "TxtMsg"

        Public Shared ReadOnly Support As String = "Support"

        Public Shared ReadOnly Validation As String = "Validation"

        Public Sub New()
        End Sub

    End Class

End Class

''' <summary>
''' The &gt;= tests in the level properties depend on this ordering, and the appSetting integer is
''' cast straight to it.
''' </summary>
Public Enum TraceLevel
    None = 0
    [Error] = 1
    Warning = 2
    Information = 3
    Verbose = 4
End Enum

''' <summary>
''' TraceOnce windows. Ever, or any other value, means only the first call per key is written.
''' </summary>
Public Enum Per
    Hour
    Day
    Ever
End Enum
