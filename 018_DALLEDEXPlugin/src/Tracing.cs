using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.Diagnostics;
using System.Reflection;

/// <summary>
/// Helpers for tracing
/// </summary>
internal class Tracing
{
    /// <summary>
    /// This is a list of categories used by the Trace subsystem to tag
    /// Trace entries. These may be referenced from external code when
    /// calling Trace.WriteLine() to permit filtering, and standardize on
    /// a common set of tags.
    /// </summary>
    /// <remarks>The attribute names should match to the PartnerComponentName attribute values that are defined
    /// in the partner components</remarks>
    public class Category
    {
        /// <summary>
        /// Error category, all exceptions and unexpected error conditions
        /// </summary>
        public static readonly string Error = "Error";

        /// <summary>
        /// Warning category, for reporting out-of-band conditions which need notification.
        /// </summary>
        public static readonly string Warning = "Warning";

        /// <summary>
        /// Component category, usually generic tracing output about the innards of a module or material
        /// code.
        /// </summary>
        public static readonly string Component = global::System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;

        /// <summary>
        /// Timing category, for entries which detail time performance
        /// </summary>
        public static readonly string Timing = "Timing";

        /// <summary>
        /// Client category, which usually means input and output from and to a 
        /// client app.
        /// </summary>
        public static readonly string Client = "Client";

        /// <summary>
        /// System category, which may be tracing to/from the system
        /// </summary>
        public static readonly string System = "System";

        /// <summary>
        /// Email category, which may be tracing an email notification to be 
        /// sent out.
        /// </summary>
        public static readonly string EMail = "EMail";

        /// <summary>
        /// SMS (Text Msg) category, which may be tracing an SMS text notification to be 
        /// sent out.
        /// </summary>
        public static readonly string SMS = "TxtMsg";

        /// <summary>
        /// Support category, for support staff needing to understand
        /// details of operations.
        /// </summary>
        public static readonly string Support = "Support";

        /// <summary>
        /// Validation category, for validation staff
        /// </summary>
        public static readonly string Validation = "Validation";
    }  

    /// <summary>
    /// Order matters: the level properties compare the numeric value, so each level enables every
    /// level before it. Inserting or reordering members changes which traces fire.
    /// </summary>
    private enum TraceLevel { None, Error, Warning, Information, Verbose };

    /// <summary>
    /// Defines the configured trace level.
    /// </summary>
    private static TraceLevel tracingLevel = TraceLevel.Information; // default must be enough for support and error, but not debug spam.

    /// <summary>
    /// Defines a trace level switch.
    /// </summary>
    private static readonly TraceSwitch Switch1 = new TraceSwitch("TraceLevelSwitch", "Trace Data");

    /// <summary>
    /// Defines a trace level switch for performance tracing. Also see TracePerformance.
    /// </summary>
    private static readonly BooleanSwitch Switch_Performance = new BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1");

    // Use a particular trace switch to enable special component tracing above and beyond the standard categories.
    private static readonly TraceSwitch DataSwitch = new TraceSwitch("ChartDataTrace", "Trace Data");

    private static readonly ConcurrentDictionary<string, DateTime> TraceOnceEvents = new ConcurrentDictionary<string, DateTime>();      
    
    // for use in driving tests. It can be set to false, by the driver if the
    // tests produce NullReferenceExceptions from replaying quotes.
    public static bool ErrorsToConsole = false;

    /// <summary>
    /// Reads the "TraceLevel" app setting once, at first use of the class. A value that is not an
    /// integer leaves the default in place. An integer outside 0 to 4 is still cast: values above 4
    /// enable everything, and negative values enable nothing from this setting.
    /// </summary>
    static Tracing()
    {
        string tracingLevelString;

        tracingLevelString = ConfigurationManager.AppSettings["TraceLevel"];

        if (!string.IsNullOrEmpty(tracingLevelString))
        {
            int tmp;
            // Only TryParse is used, so a level name such as "Warning" is ignored and the default
            // is kept.
            if (int.TryParse(tracingLevelString, out tmp))
                tracingLevel = (TraceLevel)tmp;
        }
    }

    /// <summary>
    /// Helper for writing SMS trace output. Will always trace
    /// </summary>
    /// <param name="message">The message.</param>
    public static void SMSTrace(string message)
    {
        // SMS, Support and Email traces do not check any level, so they are written even when
        // tracing is set to None.
        System.Diagnostics.Trace.WriteLine(message, Category.SMS);
        if (ErrorsToConsole)
        {
            System.Console.WriteLine(message);
        }
    }

    /// <summary>
    /// Helper for writing SMS Trace output. Will always trace
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void SMSTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.SMS);
        if (ErrorsToConsole)
        {
            System.Console.WriteLine(string.Format(format, args));
        }
    }

    /// <summary>
    /// Helper for writing Support trace output. Will always trace
    /// </summary>
    /// <param name="message">The message.</param>
    public static void SupportTrace(string message)
    {
        System.Diagnostics.Trace.WriteLine(message, Category.Support);
        if (ErrorsToConsole)
        {
            System.Console.WriteLine(message);
        }
    }

    /// <summary>
    /// Helper for writing a Support level trace. Will always trace
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void SupportTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Support);
        if (ErrorsToConsole)
        {
            System.Console.WriteLine(string.Format(format, args));
        }
    }

    /// <summary>
    /// Helper for writing Email trace output. Will always trace
    /// </summary>
    /// <param name="message">The message.</param>
    public static void EmailTrace(string message)
    {
        // Unlike the format overload, this one never echoes to the console.
        System.Diagnostics.Trace.WriteLine(message, Category.EMail);
    }

    /// <summary>
    /// Helper for writing a Email level trace. Will always trace
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void EmailTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.EMail);
        if (ErrorsToConsole)
        {
            System.Console.WriteLine(string.Format(format, args));
        }
    }

    /// <summary>
    /// Trace an event once per day or hour
    /// </summary>
    public static void EmailTraceOnce(Per per, string key, string format, params object[] args)
    {
        // The key alone decides suppression. The category is not part of it, so reusing a key
        // across the Email, Error and Warning variants suppresses the others too.
        TraceOnce(per, key, Category.EMail, format, args);
    }

    /// <summary>
    /// Helper for writing an error trace output
    /// </summary>
    /// <param name="message">The message.</param>
    public static void ErrorTrace(string message)
    {
        // Fires at any configured level above None, or whenever the "TraceLevelSwitch" switch
        // allows errors.
        if (TraceError)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Error);
            if (ErrorsToConsole)
            {
                System.Console.WriteLine(message);
            }
        }
    }

    /// <summary>
    /// Helper for writing an error trace output
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void ErrorTrace(string format, params object[] args)
    {
        if (TraceError)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Error);
            if (ErrorsToConsole)
            {
                System.Console.WriteLine(string.Format(format, args));
            }
        }
    }

    /// <summary>
    /// Trace an error once per day or hour or until restart
    /// </summary>
    public static void ErrorTraceOnce(Per per, string key, string format, params object[] args)
    {
        // TraceOnce does not check TraceError, so this writes even when error tracing is off.
        TraceOnce(per, key, Category.Error, format, args);
    }

    /// <summary>
    /// Helper for writing a Warning level trace
    /// </summary>
    /// <param name="message">The message.</param>
    public static void WarnTrace(string message)
    {
        // Warnings are never echoed to the console, even when ErrorsToConsole is set.
        if (TraceWarning)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Warning);
        }
    }

    /// <summary>
    /// Helper for writing a Warning level trace
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void WarnTrace(string format, params object[] args)
    {
        if (TraceWarning)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Warning);
        }
    }

    /// <summary>
    /// Trace a warning once per day or hour
    /// </summary>
    public static void WarnTraceOnce(Per per, string key, string format, params object[] args)
    {
        // Written regardless of TraceWarning.
        TraceOnce(per, key, Category.Warning, format, args);
    }

    /// <summary>
    /// Forces a trace to the standard console output with a newline.. Do not use this in a server.
    /// </summary>
    public static void ConsoleTrace(string message)
    {
        // Always written and always echoed, whatever the level settings.
        System.Diagnostics.Trace.WriteLine(message, Category.Component);
        Console.WriteLine(message);
    }

    /// <summary>
    /// Forces a trace to the standard console output. Do not use this in a server.
    /// </summary>
    public static void ConsoleTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
        Console.WriteLine(string.Format(format, args));
    }

    /// <summary>
    /// Helper for writing a Info level trace
    /// </summary>
    /// <param name="message">The message.</param>
    public static void InfoTrace(string message)
    {
        // On by default, because the default level is Information.
        if (TraceInfo)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Component);
        }
    }

    /// <summary>
    /// Helper for writing a Info level trace
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void InfoTrace(string format, params object[] args)
    {
        if (TraceInfo)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
        }
    }     
     
    /// <summary>
    /// Helper for writing a data trace associated with a trace switch "ChartDataTrace"
    /// </summary>
    /// <param name="message">The message.</param>
    public static void DataTrace(string message)
    {
        // Depends only on the "ChartDataTrace" switch, not on the TraceLevel app setting or the
        // main switch.
        if (DataSwitch.TraceInfo)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Component);
        }
    }

    /// <summary>
    /// Helper for writing a data trace associated with a trace switch "ChartDataTrace"
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void DataTrace(string format, params object[] args)
    {
        if (DataSwitch.TraceInfo)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
        }
    }

    /// <summary>
    /// Helper for writing a Verbose level trace
    /// </summary>
    /// <param name="message">The message.</param>
    public static void Trace(string message)
    {
        // Off by default. It needs Verbose in the app setting or the "TraceLevelSwitch" switch.
        if (TraceVerbose)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Component);
        }
    }

    /// <summary>
    /// Helper for writing a Verbose level trace
    /// </summary>
    /// <param name="format">The format to use</param>
    /// <param name="args">The arguments for the format</param>
    public static void Trace(string format, params object[] args)
    {
        if (TraceVerbose)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
        }
    }

    /// <summary>
    /// The config switch and the app setting are combined with OR, so either one can turn a level
    /// on, but neither can turn off what the other enables.
    /// </summary>
    public static bool TraceError { get { return Switch1.TraceError || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Error); } }
    public static bool TraceWarning { get { return Switch1.TraceWarning || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Warning); } }
    public static bool TraceInfo { get { return Switch1.TraceInfo || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Information); } }
    public static bool TraceVerbose { get { return Switch1.TraceVerbose || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Verbose); } }
    /// <summary>
    /// Indicates eithe the Traceswitch is enabled or a debugger is attached.
    /// </summary>
    public static bool TracePerformance { get { return Switch_Performance.Enabled || Debugger.IsAttached; } }

    /// <summary>
    /// Suppresses repeats of the same key until its expiry time passes. Per.Hour gives now plus 1
    /// hour, Per.Day gives now plus 1 day, and any other value never expires until the process
    /// restarts.
    /// </summary>
    private static void TraceOnce(Per per, string key, string category, string format, params object[] args)
    {
        DateTime expTime = DateTime.Now;
        lock (TraceOnceEvents)
        {
        if (TraceOnceEvents.TryGetValue(key, out expTime) && expTime > DateTime.Now)
            return;

        switch (per)
        {
            case Per.Hour: expTime = DateTime.Now.AddHours(1); break;
            case Per.Day: expTime = DateTime.Now.AddDays(1); break;
            default: expTime = DateTime.MaxValue; break;
        }

        // The expiry is overwritten each time the message is actually written, which starts a new
        // suppression window.
        TraceOnceEvents.AddOrUpdate(key, expTime, (k, v) => { return expTime; });
        }

        // This has no level gate, and ErrorsToConsole is not honoured here.
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), category);
    }

    private Tracing() { }
}
