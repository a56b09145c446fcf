/*
 * Routes trace messages to System.Diagnostics.Trace.WriteLine behind switch checks. Error, warning
 * and info messages pass when ForceTraceInfo is set or any of three general TraceSwitch instances
 * allows that level; verbose messages depend on those switches alone, and four data switches each
 * gate one data channel at Info level. Each message is written with a category string from
 * Category, and the format overloads build the text only after the gate passes. ComponentTrace
 * puts a per-instance level in front of the same static methods, so a message must pass both
 * filters.
 */
using System;
using System.Diagnostics;

namespace DALLEDEX.T4Spreader
{
    static class Tracing
    {
        /// <summary>
        /// The three general switches are combined with OR, so the most permissive one decides;
        /// each level comes from the switch name in the application configuration, as TraceSwitch
        /// reads it.
        /// </summary>
        private static readonly TraceSwitch Switch1 = new TraceSwitch("TraceLevelSwitch", "Default Trace");
        private static readonly TraceSwitch Switch2 = new TraceSwitch("FrontEnd_TraceLevelSwitch", "Frontend Trace");
        private static readonly TraceSwitch Switch3 = new TraceSwitch("SpreaderTrace", "Spreader Trace");

        private static readonly TraceSwitch DataSwitch = new TraceSwitch("SpreaderDataTrace", "Trace Spreader Data");
        /// <summary>
        /// DataSwitch1 to DataSwitch3 each gate one data channel, independently of DataSwitch and
        /// of one another.
        /// </summary>
        private static readonly TraceSwitch DataSwitch1 = new TraceSwitch("CustomStrategiesDataTrace", "Custom Strategies Data");
        private static readonly TraceSwitch DataSwitch2 = new TraceSwitch("CustomStrategyTradeDataTrace", "Custom Strategies Trade Data");
        private static readonly TraceSwitch DataSwitch3 = new TraceSwitch("CustomStrategyBalanceTrace", "Custom Strategies Balance Data");

        /// <summary>
        /// Forces error, warning and info output on, but not verbose output or any data channel.
        /// </summary>
        static bool sTraceInfo = false;

        /// <summary>
        /// Static, so setting it affects every caller in the process.
        /// </summary>
        public static bool ForceTraceInfo
        {
            get { return sTraceInfo; }
            set { sTraceInfo = value; }
        }

        /// <summary>
        /// Plain-message overloads write the message as given, with no formatting.
        /// </summary>
        public static void ErrorTrace(string message)
        {
            if (TraceError)
            {
                // With a category, Trace.WriteLine writes the category, a colon and the message,
                // so listeners see entries marked Error.
                System.Diagnostics.Trace.WriteLine(message, Category.Error);
            }
        }

        public static void ErrorTrace(string format, params object[] args)
        {
            if (TraceError)
            {
                // String.Format runs only when the gate passes; arguments that do not match the
                // placeholders throw FormatException only while errors are traced.
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error);
            }
        }

        public static void WarnTrace(string message)
        {
            if (TraceWarning)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Warning);
            }
        }

        public static void WarnTrace(string format, params object[] args)
        {
            if (TraceWarning)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning);
            }
        }

        public static void InfoTrace(string message)
        {
            if (TraceInfo)
            {
                // Info and verbose messages share the Component category, so the written text does
                // not show which gate passed them.
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void InfoTrace(string format, params object[] args)
        {
            if (TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
            }
        }

        public static void Trace(string message)
        {
            if (TraceVerbose)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void Trace(string format, params object[] args)
        {
            if (TraceVerbose)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
            }
        }

        /// <summary>
        /// Data channels check only their own switch at Info level; ForceTraceInfo and the general
        /// switches have no effect here.
        /// </summary>
        public static void DataTrace(string message)
        {
            if (DataSwitch.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void DataTrace(string format, params object[] args)
        {
            if (DataSwitch.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
            }
        }

        /// <summary>
        /// Gated by DataSwitch1 at Info level, in the same way as DataTrace.
        /// </summary>
        public static void VerboseDataTrace(string message)
        {
            if (DataSwitch1.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void VerboseDataTrace(string format, params object[] args)
        {
            if (DataSwitch1.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
            }
        }

        /// <summary>
        /// Gated by DataSwitch2 at Info level.
        /// </summary>
        public static void TradeDataTrace(string message)
        {
            if (DataSwitch2.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void TradeDataTrace(string format, params object[] args)
        {
            if (DataSwitch2.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
            }
        }

        /// <summary>
        /// Gated by DataSwitch3 at Info level.
        /// </summary>
        public static void StrategyBalanceDataTrace(string message)
        {
            if (DataSwitch3.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
            }
        }

        public static void StrategyBalanceDataTrace(string format, params object[] args)
        {
            if (DataSwitch3.TraceInfo)
            {
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
            }
        }
        
        public static bool TraceError
        {
            // Example: Switch1 Off and Switch3 at Warning make TraceError and TraceWarning true
            // and TraceInfo false, unless ForceTraceInfo is set.
            get { return sTraceInfo || Switch1.TraceError || Switch2.TraceError || Switch3.TraceError; }
        }

        public static bool TraceWarning
        {
            get { return sTraceInfo || Switch1.TraceWarning || Switch2.TraceWarning || Switch3.TraceWarning; }
        }

        public static bool TraceInfo
        {
            get { return sTraceInfo || Switch1.TraceInfo || Switch2.TraceInfo || Switch3.TraceInfo; }
        }

        public static bool TraceVerbose
        {
            // Omits sTraceInfo, so ForceTraceInfo never enables Trace().
            get { return Switch1.TraceVerbose || Switch2.TraceVerbose || Switch3.TraceVerbose; }
        }

        /// <summary>
        /// These read the same switch tests the data trace methods use, so a caller can test a
        /// channel on its own.
        /// </summary>
        public static bool TraceData
        {
            get { return DataSwitch.TraceInfo; }
        }

        public static bool TraceDataVerbose
        {
            get { return DataSwitch1.TraceInfo; }
        }

        public static bool TraceTradeData
        {
            get { return DataSwitch2.TraceInfo; }
        }

        public static bool TraceStrategyBalanceData
        {
            get { return DataSwitch3.TraceInfo; }
        }

        /// <summary>
        /// Wraps the static methods with a per-instance level; a message reaches output only if the
        /// level here allows it and the static gate passes too.
        /// </summary>
        internal class ComponentTrace
        {
            /// <summary>
            /// Members are ordered None &lt; Error &lt; Warning &lt; Information &lt; Verbose, as in
            /// System.Diagnostics.TraceLevel, and the filters test for a level at or above each one.
            /// None therefore passes no call, Error passes errors only and Verbose passes every call.
            /// Reordering the members changes every filter.
            /// </summary>
            public enum TraceLevel
            {
                None,
                Error,
                Warning,
                Information,
                Verbose
            }
            /// <summary>
            /// Because of the ordering above, this default lets no message through to the global
            /// gates.
            /// </summary>
            TraceLevel mTraceLevel = TraceLevel.None;

            public ComponentTrace(TraceLevel lvl)
            {
                mTraceLevel = lvl;
            }

            /// <summary>
            /// Can be changed at any time; the next call uses the new level.
            /// </summary>
            public TraceLevel TracingLevel
            {
                get { return mTraceLevel; }
                set { mTraceLevel = value; }
            }

            public void ErrorTrace(string message)
            {
                // Example: level Warning passes ErrorTrace and WarnTrace on to the static gates,
                // while InfoTrace and Trace return without output.
                if (mTraceLevel >= TraceLevel.Error)
                {
                    Tracing.ErrorTrace(message);
                }
            }

            public void ErrorTrace(string format, params object[] args)
            {
                if (mTraceLevel >= TraceLevel.Error)
                {
                    Tracing.ErrorTrace(format, args);
                }
            }

            public void WarnTrace(string message)
            {
                if (mTraceLevel >= TraceLevel.Warning)
                {
                    Tracing.WarnTrace(message);
                }
            }

            public void WarnTrace(string format, params object[] args)
            {
                if (mTraceLevel >= TraceLevel.Warning)
                {
                    Tracing.WarnTrace(format, args);
                }
            }

            public void InfoTrace(string message)
            {
                if (mTraceLevel >= TraceLevel.Information)
                {
                    Tracing.InfoTrace(message);
                }
            }

            public void InfoTrace(string format, params object[] args)
            {
                if (mTraceLevel >= TraceLevel.Information)
                {
                    Tracing.InfoTrace(format, args);
                }
            }

            public void Trace(string message)
            {
                if (mTraceLevel >= TraceLevel.Verbose)
                {
                    Tracing.Trace(message);
                }
            }

            public void Trace(string format, params object[] args)
            {
                if (mTraceLevel >= TraceLevel.Verbose)
                {
                    Tracing.Trace(format, args);
                }
            }
        }

        /// <summary>
        /// Category strings passed to Trace.WriteLine; the private constructor keeps the class from
        /// being instantiated.
        /// </summary>
        public class Category
        {
            private Category() { }

            public static readonly string Error = "Error";
            public static readonly string Warning = "Warning";
            /// <summary>
            /// Used for info, verbose and all four data channels.
            /// </summary>
            public static readonly string Component = "T4Spreader";
        }
    }
}
