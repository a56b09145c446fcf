' Writes diagnostic messages to the console, gated by a level read once from the TraceLevel app
' setting, by configured trace switches and by the shared ErrorsToConsole flag. The shared
' tracingLevel is set in the static constructor and read by the TraceError, TraceWarning,
' TraceInfo and TraceVerbose properties, which the level-specific methods test before doing
' anything. The "Once" variants pass through to TraceOnce, which keeps a thread-shared dictionary
' mapping each key to the time its suppression ends. The class holds only shared members and
' cannot be instantiated.
Imports System.Reflection
Imports System.Collections.Concurrent
Imports System.Configuration

''' <summary>
''' Values rise from 0 to 4, so a "&gt;=" test against the configured level means "at least this
''' detailed".
''' </summary>
Public Enum TraceLevel
    None = 0
    [Error]
    Warning
    Information
    Verbose
End Enum

''' <summary>
''' Length of the suppression window TraceOnce stores for a key; Ever stores Date.MaxValue, so that
''' key never expires.
''' </summary>
Public Enum Per
    Hour
    Day
    Ever
End Enum

Class Tracing

    Private Shared tracingLevel As TraceLevel = TraceLevel.Information

    Private Shared ReadOnly TraceOnceEvents As New ConcurrentDictionary(Of String, Date)

    ''' <summary>
    ''' Runs once before first use. A missing, empty or non-integer setting leaves the default
    ''' Information; otherwise the integer is cast directly, so "4" yields Verbose and "1" yields
    ''' Error.
    ''' </summary>
    Shared Sub New()
        Dim cs As String = System.Configuration.ConfigurationManager.AppSettings("TraceLevel")
        If Not String.IsNullOrEmpty(cs) Then
            Dim i As Int32
            If (Int32.TryParse(cs, i)) Then tracingLevel = CType(i, DALLEDEX.TraceLevel)
        End If
    End Sub

    Public Shared Sub SMSTrace(ByVal message As String)
        If ErrorsToConsole Then
            Console.WriteLine(message)
        End If
    End Sub

    ''' <summary>
    ''' String.Format throws FormatException if format references more arguments than args supplies.
    ''' </summary>
    Public Shared Sub SMSTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If
    End Sub

    Public Class Category
        Public Shared ReadOnly [Error] As String = "Error"
        Public Shared ReadOnly Warning As String = "Warning"
        ''' <summary>
        ''' Resolved once, to the simple name of the assembly containing this class.
        ''' </summary>
        Public Shared ReadOnly Component As String = Assembly.GetExecutingAssembly().GetName().Name
        Public Shared ReadOnly Timing As String = "Timing"
        Public Shared ReadOnly Client As String = "Client"
        Public Shared ReadOnly System As String = "System"
        Public Shared ReadOnly EMail As String = "EMail"
        Public Shared ReadOnly SMS As String = "TxtMsg"
        Public Shared ReadOnly Support As String = "Support"
        Public Shared ReadOnly Validation As String = "Validation"
    End Class


    ''' <summary>
    ''' Switch1 is combined by OR with tracingLevel in the four level properties, so either one can
    ''' enable a level; DataSwitch alone gates DataTrace.
    ''' </summary>
    Private Shared ReadOnly Switch1 As New TraceSwitch("TraceLevelSwitch", "Trace Data")
    ''' <summary>
    ''' The default value "1" leaves this switch enabled unless configuration turns it off.
    ''' </summary>
    Private Shared ReadOnly Switch_Performance As New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
    Private Shared ReadOnly DataSwitch As New TraceSwitch("ChartDataTrace", "Trace Data")


    ''' <summary>
    ''' Starts False, so every method that tests it writes nothing until a caller sets it.
    ''' </summary>
    Public Shared ErrorsToConsole As Boolean = False
    Public Shared Sub SupportTrace(ByVal message As String)
        If ErrorsToConsole Then
            Console.WriteLine(message)
        End If
    End Sub
    Public Shared Sub SupportTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If
    End Sub

    Public Shared Sub EmailTrace(ByVal message As String)
    End Sub
    Public Shared Sub EmailTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If ErrorsToConsole Then
            Console.WriteLine(String.Format(format, args))
        End If
    End Sub

    Public Shared Sub EmailTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, Category.EMail, format, args)
    End Sub

    ''' <summary>
    ''' Output needs both the error level enabled and ErrorsToConsole set.
    ''' </summary>
    Public Shared Sub ErrorTrace(ByVal message As String)
        If TraceError Then
            If ErrorsToConsole Then
                Console.WriteLine(message)
            End If
        End If
    End Sub
    Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceError Then
            If ErrorsToConsole Then
                Console.WriteLine(String.Format(format, args))
            End If
        End If
    End Sub
    ' Saves the expiration date for trace by key 
    Public Shared Sub ErrorTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, Category.Error, format, args)
    End Sub

    Public Shared Sub WarnTrace(ByVal message As String)
        If TraceWarning Then
        End If
    End Sub

    Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceWarning Then
        End If
    End Sub

    Public Shared Sub WarnTraceOnce(ByVal per As Per, ByVal key As String, ByVal format As String, ByVal ParamArray args() As Object)
        TraceOnce(per, key, Category.Warning, format, args)
    End Sub

    ''' <summary>
    ''' Writes regardless of the trace level and of ErrorsToConsole.
    ''' </summary>
    Public Shared Sub ConsoleTrace(ByVal message As String)
        Console.WriteLine(message)
    End Sub

    Public Shared Sub ConsoleTrace(ByVal format As String, ByVal ParamArray args() As Object)
        Console.WriteLine(String.Format(format, args))
    End Sub

    Public Shared Sub InfoTrace(ByVal message As String)
        If TraceInfo Then
        End If
    End Sub

    Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceInfo Then
        End If
    End Sub

    Public Shared Sub DataTrace(ByVal message As String)
        If DataSwitch.TraceInfo Then
        End If
    End Sub

    Public Shared Sub DataTrace(ByVal format As String, ByVal ParamArray args() As Object)
        If DataSwitch.TraceInfo Then
        End If
    End Sub

    Public Shared Sub Trace(ByVal message As String)
        If TraceVerbose Then
        End If
    End Sub

    Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceVerbose Then
        End If
    End Sub

    Public Shared ReadOnly Property TraceError() As Boolean
        Get
            ' With the default Information level (3), this test and the Warning and Information
            ' ones pass, while Verbose (4) needs the setting or Switch1.
            Return Switch1.TraceError OrElse tracingLevel >= TraceLevel.Error
        End Get
    End Property

    Public Shared ReadOnly Property TraceWarning() As Boolean
        Get
            Return Switch1.TraceWarning OrElse tracingLevel >= DALLEDEX.TraceLevel.Warning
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
            ' True when the switch is enabled or whenever a debugger is attached, whatever the
            ' configuration.
            Return Switch_Performance.Enabled OrElse Debugger.IsAttached
        End Get
    End Property


    ''' <summary>
    ''' Returns early while the stored expiry for key is still in the future; otherwise it records a
    ''' new expiry. Example with Per.Hour: a first call at 10:00 stores 11:00, a call at 10:30
    ''' returns early, and a call at 11:05 stores 12:05.
    ''' </summary>
    Private Shared Sub TraceOnce(ByVal period As Per, ByVal key As String, ByVal traceCategory As String, ByVal format As String, ByVal ParamArray args() As Object)
        Dim d As Date = Date.Now
        ' On success TryGetValue replaces d with the stored expiry, so the Date.Now assigned above
        ' only holds for an unseen key.
        If TraceOnceEvents.TryGetValue(key, d) Then
            If d > Date.Now Then Return
        End If
        Select Case period
            Case Per.Hour
                d = Date.Now.AddHours(1)
            Case Per.Day
                d = Date.Now.AddDays(1)
            Case Else
                d = Date.MaxValue
        End Select
        ' The update delegate ignores the old value, so a new key and an expired key both end up
        ' holding d.
        TraceOnceEvents.AddOrUpdate(key, d, Function(k, v) d)
    End Sub

    Private Sub New()
        ' This class cannot be instantiated.
    End Sub

End Class
