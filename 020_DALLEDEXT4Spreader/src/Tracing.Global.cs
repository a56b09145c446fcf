/*
 * Static helpers that write messages to System.Diagnostics.Trace under a category label, filtered
 * by level. A level is enabled when either the TraceLevelSwitch switch or the integer TraceLevel
 * app setting allows it, so either one can turn output on but neither can turn it off against the
 * other. SMS, Support, Email and Console traces ignore levels, and ErrorsToConsole adds a console
 * copy to some of them. The Once methods rate-limit by key through a shared, locked dictionary of
 * expiry times.
 */
using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.Diagnostics;

class Tracing
{
    #region Properties

    /// <summary>
    /// With the default level of Information (3), this is true even when the switch is off.
    /// </summary>
    public static bool TraceError
    {
        get { return Switch1.TraceError || (Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Error)); }
    }

    public static bool TraceWarning
    {
        get { return Switch1.TraceWarning || (Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Warning)); }
    }

    public static bool TraceInfo
    {
        get { return Switch1.TraceInfo || (Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Information)); }
    }

    /// <summary>
    /// Verbose (4) is above the default Information (3), so Trace() output stays off unless the
    /// switch or a TraceLevel setting of 4 or more enables it.
    /// </summary>
    public static bool TraceVerbose
    {
        get { return Switch1.TraceVerbose || (Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Verbose)); }
    }

    public static bool TracePerformance
    {
        // A debugger being attached also forces performance tracing on.
        get { return Switch_Performance.Enabled || Debugger.IsAttached; }
    }

    #endregion

    /// <summary>
    /// Levels are compared by their underlying integers, so the members must stay in ascending
    /// order. This private enum is separate from System.Diagnostics.TraceLevel.
    /// </summary>
    private enum TraceLevel
    {
        None = 0,
        Error,
        Warning,
        Information,
        Verbose,
    }

    private static TraceLevel tracingLevel;
    private static readonly TraceSwitch Switch1;
    private static readonly BooleanSwitch Switch_Performance;
    private static readonly TraceSwitch DataSwitch;

    static Tracing()
    {
        tracingLevel = TraceLevel.Information;
        Switch1 = new TraceSwitch("TraceLevelSwitch", "Trace Data");

        // The default value "1" keeps this switch enabled when the config file does not set it.
        Switch_Performance = new BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1");
        DataSwitch = new TraceSwitch("ChartDataTrace", "Trace Data");
        TraceOnceEvents = new ConcurrentDictionary<string, DateTime>();
        ErrorsToConsole = false;

        // Only an integer setting is used, and text such as "Error" fails TryParse and leaves
        // Information. Out-of-range numbers are cast unchecked, e.g. 9 passes every >= test and -1
        // passes none.
        string configuredTraceLevel = ConfigurationManager.AppSettings["TraceLevel"];

        if (string.IsNullOrEmpty(configuredTraceLevel) == false)
        {
            int configuredValue;

            if (int.TryParse(configuredTraceLevel, out configuredValue))
                tracingLevel = (TraceLevel)configuredValue;
        }
    }

    private Tracing()
    {
    }

    public class Category
    {
        public static readonly string Error = "Error";
        public static readonly string Warning = "Warning";
        /// <summary>
        /// The executing assembly's name is the category for info, verbose, data and console
        /// traces.
        /// </summary>
        public static readonly string Component = global::System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;
        public static readonly string Timing = "Timing";
        public static readonly string Client = "Client";
        public static readonly string System = "System";
        public static readonly string EMail = "EMail";
        public static readonly string SMS = "TxtMsg";
        public static readonly string Support = "Support";
        public static readonly string Validation = "Validation";
    }

    public static void SMSTrace(string message)
    {
        System.Diagnostics.Trace.WriteLine(message, Category.SMS);

        if (ErrorsToConsole)
            Console.WriteLine(message);
    }

    public static void SMSTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.SMS);

        if (ErrorsToConsole)
            Console.WriteLine(string.Format(format, args));
    }

    public static void SupportTrace(string message)
    {
        System.Diagnostics.Trace.WriteLine(message, Category.Support);

        if (ErrorsToConsole)
            Console.WriteLine(message);
    }

    public static void SupportTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Support);

        if (ErrorsToConsole)
            Console.WriteLine(string.Format(format, args));
    }

    public static void EmailTrace(string message)
    {
        System.Diagnostics.Trace.WriteLine(message, Category.EMail);
    }

    public static void EmailTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.EMail);

        if (ErrorsToConsole)
            Console.WriteLine(string.Format(format, args));
    }

    public static void EmailTraceOnce(Per per, string key, string format, params object[] args)
    {
        TraceOnce(per, key, Category.EMail, format, args);
    }

    public static void ErrorTrace(string message)
    {
        if (TraceError)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Error);

            if (ErrorsToConsole)
                Console.WriteLine(message);
        }
    }

    public static void ErrorTrace(string format, params object[] args)
    {
        if (TraceError)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Error);

            if (ErrorsToConsole)
                Console.WriteLine(string.Format(format, args));
        }
    }

    public static void ErrorTraceOnce(Per per, string key, string format, params object[] args)
    {
        TraceOnce(per, key, Category.Error, format, args);
    }

    public static void WarnTrace(string message)
    {
        if (TraceWarning)
            System.Diagnostics.Trace.WriteLine(message, Category.Warning);
    }

    public static void WarnTrace(string format, params object[] args)
    {
        if (TraceWarning)
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Warning);
    }

    public static void WarnTraceOnce(Per per, string key, string format, params object[] args)
    {
        TraceOnce(per, key, Category.Warning, format, args);
    }

    /// <summary>
    /// Console traces skip both the level checks and ErrorsToConsole, and always write to trace and
    /// console.
    /// </summary>
    public static void ConsoleTrace(string message)
    {
        System.Diagnostics.Trace.WriteLine(message, Category.Component);
        Console.WriteLine(message);
    }

    public static void ConsoleTrace(string format, params object[] args)
    {
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
        Console.WriteLine(string.Format(format, args));
    }

    public static void InfoTrace(string message)
    {
        if (TraceInfo)
            System.Diagnostics.Trace.WriteLine(message, Category.Component);
    }

    public static void InfoTrace(string format, params object[] args)
    {
        if (TraceInfo)
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
    }

    /// <summary>
    /// Depends only on the ChartDataTrace switch being at Info or above, not on the TraceLevel
    /// setting.
    /// </summary>
    public static void DataTrace(string message)
    {
        if (DataSwitch.TraceInfo)
            System.Diagnostics.Trace.WriteLine(message, Category.Component);
    }

    public static void DataTrace(string format, params object[] args)
    {
        if (DataSwitch.TraceInfo)
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
    }

    public static void Trace(string message)
    {
        if (TraceVerbose)
            System.Diagnostics.Trace.WriteLine(message, Category.Component);
    }

    public static void Trace(string format, params object[] args)
    {
        if (TraceVerbose)
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
    }

    /// <summary>
    /// Maps each key to the time before which repeats are dropped. Keys are shared across
    /// categories, so one key used for both an error and a warning suppresses both.
    /// </summary>
    static readonly ConcurrentDictionary<string, DateTime> TraceOnceEvents;

    public static bool ErrorsToConsole;

    /// <summary>
    /// Does not check the level properties, so these messages are written even when, e.g.,
    /// TraceWarning is false. With Per.Hour, a first call at 10:00 writes and stores 11:00, a call
    /// at 10:30 returns silently, and a call at 11:05 writes and stores 12:05.
    /// </summary>
    private static void TraceOnce(Per per, string key, string category, string format, params object[] args)
    {
        DateTime expTime = DateTime.Now;

        // The lock makes check-then-set atomic, so two threads with the same key cannot both pass
        // the expiry test.
        lock (TraceOnceEvents)
        {
        if (TraceOnceEvents.TryGetValue(key, out expTime))
            if (expTime > DateTime.Now)
                return;

        // Any Per value other than Hour or Day stores DateTime.MaxValue, so that key is written
        // only once for the life of the process.
        switch (per)
        {
            case Per.Hour:
                expTime = DateTime.Now.AddHours(1);
                break;
            case Per.Day:
                expTime = DateTime.Now.AddDays(1);
                break;
            default:
                expTime = DateTime.MaxValue;
                break;
        }

        TraceOnceEvents.AddOrUpdate(key, expTime, (Func<string, DateTime, DateTime>)((k, v) =>
            {
                return expTime;
            }));
        }


        // The write happens after the lock is released, so listeners do not run while the
        // dictionary is held.
        System.Diagnostics.Trace.WriteLine(string.Format(format, args), category);
    }
}
