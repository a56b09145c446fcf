/*
 * Gates the library's trace output by level and writes it through System.Diagnostics.Trace. A
 * level is on when either the TraceLevelSwitch switch or the TraceLevel app setting allows it. The
 * setting is read once, in the static constructor, and stays at Information when it is absent or
 * not a number. Error and warning lines carry those words as their category, info and verbose
 * lines carry the assembly name, and data lines go through their own switch at its Info level.
 */
using System.Configuration;
using System.Diagnostics;

namespace DALLEDEX.T4Controls
{
    /// <summary>
    /// The controls library's trace helpers. Errors, warnings, info and plain traces follow the
    /// "TraceLevel" app setting (0-4) or the "TraceLevelSwitch" switch; data traces follow the
    /// "ChartDataTrace" switch.
    /// </summary>
    internal static class Tracing
    {
        private enum Level { None, Error, Warning, Information, Verbose }

        private static readonly Level mLevel = Level.Information;
        private static readonly TraceSwitch Switch1 = new TraceSwitch("TraceLevelSwitch", "Trace Data");
        private static readonly TraceSwitch DataSwitch = new TraceSwitch("ChartDataTrace", "Trace Data");
        private static readonly string Component = typeof(Tracing).Assembly.GetName().Name;

        /// <summary>
        /// Runs after the field initializers, so a parsed setting replaces the Information default.
        /// The number is cast without a range check, so 7 passes every level test below and -1
        /// passes none unless the switch allows it.
        /// </summary>
        static Tracing()
        {
            int level;
            if (int.TryParse(ConfigurationManager.AppSettings["TraceLevel"], out level))
                mLevel = (Level)level;
        }

        /// <summary>
        /// Either source can turn a level on; neither can turn it off while the other allows it.
        /// </summary>
        public static bool TraceError { get { return Switch1.TraceError || mLevel >= Level.Error; } }
        public static bool TraceWarning { get { return Switch1.TraceWarning || mLevel >= Level.Warning; } }
        public static bool TraceInfo { get { return Switch1.TraceInfo || mLevel >= Level.Information; } }
        public static bool TraceVerbose { get { return Switch1.TraceVerbose || mLevel >= Level.Verbose; } }

        private static string Format(string format, object[] args)
        {
            // With no arguments the text is written as is, so braces in it are not read as
            // placeholders.
            return args == null || args.Length == 0 ? format : string.Format(format, args);
        }

        public static void ErrorTrace(string format, params object[] args)
        {
            if (TraceError) System.Diagnostics.Trace.WriteLine(Format(format, args), "Error");
        }

        public static void WarnTrace(string format, params object[] args)
        {
            if (TraceWarning) System.Diagnostics.Trace.WriteLine(Format(format, args), "Warning");
        }

        public static void InfoTrace(string format, params object[] args)
        {
            if (TraceInfo) System.Diagnostics.Trace.WriteLine(Format(format, args), Component);
        }

        public static void Trace(string format, params object[] args)
        {
            if (TraceVerbose) System.Diagnostics.Trace.WriteLine(Format(format, args), Component);
        }

        public static void DataTrace(string format, params object[] args)
        {
            if (DataSwitch.TraceInfo) System.Diagnostics.Trace.WriteLine(Format(format, args), "ChartData");
        }
    }
}
