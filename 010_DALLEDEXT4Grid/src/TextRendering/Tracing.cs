/*
 * Static trace helpers gated by one TraceSwitch named MarkupUtilTrace. Each helper checks the
 * switch level for its severity and writes through System.Diagnostics.Trace with a category
 * string. Errors and warnings get their own categories, while info and verbose messages both use
 * the Component category. The format overloads build the message only after the level check
 * passes, so disabled tracing skips the formatting cost.
 */
using System.Diagnostics;

namespace DALLEDEX.T4Grid.TextRendering
{
    internal class Tracing
    {
        /// <summary>
        /// TraceSwitch takes its level from application configuration and defaults to Off, in which
        /// case every helper writes nothing.
        /// </summary>
        private static readonly TraceSwitch Switch1 = new TraceSwitch("MarkupUtilTrace", "Trace Data");

        /// <summary>
        /// The private constructor blocks instances; all members are static.
        /// </summary>
        private Tracing()
        {
        }

        public class Category
        {
            private Category()
            {
            }

            public static readonly string Error = "Error";

            public static readonly string Warning = "Warning";

            /// <summary>
            /// The category shared by InfoTrace and Trace output.
            /// </summary>
            public static readonly string Component = "T4Chart";
        }

        public static void ErrorTrace(string message)
        {
            if (Tracing.TraceError)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Error);
            }
        }

        /// <summary>
        /// string.Format runs only when error tracing is on, so a format string that does not match
        /// its arguments throws FormatException only then.
        /// </summary>
        public static void ErrorTrace(string format, params object[] args)
        {
            if (Tracing.TraceError)
            {
                System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Error);
            }
        }

        public static void WarnTrace(string message)
        {
            if (Tracing.TraceWarning)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Warning);
            }
        }

        public static void WarnTrace(string format, params object[] args)
        {
            if (Tracing.TraceWarning)
            {
                System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Warning);
            }
        }

        public static void InfoTrace(string message)
        {
            if (Tracing.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void InfoTrace(string format, params object[] args)
        {
            if (Tracing.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
            }
        }

        public static void Trace(string message)
        {
            if (Tracing.TraceVerbose)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void Trace(string format, params object[] args)
        {
            if (Tracing.TraceVerbose)
            {
                System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
            }
        }

        /// <summary>
        /// TraceSwitch levels are cumulative: a Verbose setting makes all four properties true, and
        /// Error makes only TraceError true.
        /// </summary>
        public static bool TraceError
        {
            get { return Switch1.TraceError; }
        }

        public static bool TraceWarning
        {
            get { return Switch1.TraceWarning; }
        }

        public static bool TraceInfo
        {
            get { return Switch1.TraceInfo; }
        }

        public static bool TraceVerbose
        {
            get { return Switch1.TraceVerbose; }
        }
    }
}
