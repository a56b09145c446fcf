/*
 * Static trace helpers that write through System.Diagnostics.Trace. Output is gated by a
 * configurable TraceSwitch and by a process-wide ForceTraceInfo flag. Errors and info are written
 * when the switch allows or the flag is set, verbose Trace calls follow only the switch, and
 * warnings are written with no check. Gated format overloads call string.Format only after their
 * check passes.
 */
using System.Diagnostics;

namespace DALLEDEX.Automation
{
	internal class Tracing
	{
		public class Category
		{
			private Category()
			{
			}

			public static readonly string Error = "Error";

			public static readonly string Warning = "Warning";

			public static readonly string Component = "T4AutomationClient";
		}

		/// <summary>
		/// Its level is read from the application config's switches section; with no entry it is
		/// Off, so only warnings and forced output appear.
		/// </summary>
		public static TraceSwitch Switch = new TraceSwitch("T4AutomationClient", "T4AutomationClient Tracing");

		/// <summary>
		/// Set through ForceTraceInfo and shared by every caller in the process.
		/// </summary>
		private static bool sTraceInfo = false;

		private Tracing()
		{
		}

		public static bool ForceTraceInfo
		{
			get
			{
				return sTraceInfo;
			}
			set
			{
				sTraceInfo = value;
			}
		}

		public static void ErrorTrace(string message)
		{
			// Setting ForceTraceInfo also turns errors on, because TraceInfo is true whenever the
			// flag is set.
			if (Switch.TraceError || TraceInfo)
			{
				System.Diagnostics.Trace.WriteLine(message, Category.Error);
			}
		}

		public static void ErrorTrace(string format, params object[] args)
		{
			if (Switch.TraceError || TraceInfo)
			{
				System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Error);
			}
		}

		public static void WarnTrace(string message)
		{
			System.Diagnostics.Trace.WriteLine(message, Category.Warning);
		}

		public static void WarnTrace(string format, params object[] args)
		{
			System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Warning);
		}

		public static void InfoTrace(string message)
		{
			if (TraceInfo)
			{
				System.Diagnostics.Trace.WriteLine(message, Category.Component);
			}
		}

		public static void InfoTrace(string format, params object[] args)
		{
			if (TraceInfo)
			{
				System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
			}
		}

		public static void Trace(string message)
		{
			if (Switch.TraceVerbose)
			{
				System.Diagnostics.Trace.WriteLine(message, Category.Component);
			}
		}

		public static void Trace(string format, params object[] args)
		{
			if (Switch.TraceVerbose)
			{
				System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
			}
		}

		public static bool TraceInfo => sTraceInfo || Switch.TraceInfo;

		public static bool TraceVerbose => Switch.TraceVerbose;
	}
}
