/*
 * Global static trace helpers that write through System.Diagnostics.Trace under separate
 * categories. The static constructor sets a base level of Information, which a numeric TraceLevel
 * app setting can replace. Each gated method passes when either the TraceLevelSwitch switch or
 * that level allows it. SMS, support, email and console helpers write with no check, and
 * ErrorsToConsole copies some of them to standard output. The *Once methods go through TraceOnce,
 * which keeps a per-key expiry so a repeated key writes at most once per hour, once per day or
 * once for the process.
 */
using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.Diagnostics;
using System.Reflection;

internal class Tracing
{
	/// <summary>
	/// Ordered so that a higher number includes every lower level; the Trace* properties compare
	/// these as integers.
	/// </summary>
	private enum TraceLevel
	{
		None = 0,
		Error = 1,
		Warning = 2,
		Information = 3,
		Verbose = 4
	}

	public class Category
	{
		public static readonly string Error = "Error";

		public static readonly string Warning = "Warning";

		/// <summary>
		/// Name of the assembly that contains this class, read once when the class is initialized.
		/// </summary>
		public static readonly string Component = Assembly.GetExecutingAssembly().GetName().Name;

		public static readonly string Timing = "Timing";

		public static readonly string Client = "Client";

		public static readonly string System = "System";

		public static readonly string EMail = "EMail";

		public static readonly string SMS = "TxtMsg";

		public static readonly string Support = "Support";

		public static readonly string Validation = "Validation";
	}

	/// <summary>
	/// Starts at Information: TraceError, TraceWarning and TraceInfo are all true by default (3
	/// &gt;= 1, 2, 3), while TraceVerbose is false (3 &lt; 4).
	/// </summary>
	private static TraceLevel tracingLevel;

	private static readonly TraceSwitch Switch1;

	private static readonly BooleanSwitch Switch_Performance;

	private static readonly TraceSwitch DataSwitch;

	/// <summary>
	/// Maps a TraceOnce key to the time before which that key stays silent.
	/// </summary>
	private static readonly ConcurrentDictionary<string, DateTime> TraceOnceEvents;

	/// <summary>
	/// When true, errors, SMS and support messages, and formatted email messages also go to
	/// standard output.
	/// </summary>
	public static bool ErrorsToConsole;

	static Tracing()
	{
		tracingLevel = TraceLevel.Information;
		Switch1 = new TraceSwitch("TraceLevelSwitch", "Trace Data");
		// The "1" default enables performance tracing unless the config sets this switch.
		Switch_Performance = new BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1");
		DataSwitch = new TraceSwitch("ChartDataTrace", "Trace Data");
		TraceOnceEvents = new ConcurrentDictionary<string, DateTime>();
		ErrorsToConsole = false;
		// A missing, empty or non-numeric value keeps Information. "4" enables verbose, and "0"
		// leaves only the switch. The number is cast with no range check, so 9 turns every level
		// on.
		string tracingLevelString = ConfigurationManager.AppSettings["TraceLevel"];
		if (string.IsNullOrEmpty(tracingLevelString))
		{
			return;
		}
		int result;
		// The break makes this run at most once, so it acts as an if on a successful parse.
		while (int.TryParse(tracingLevelString, out result))
		{
			tracingLevel = (TraceLevel)result;
			break;
		}
	}

	private Tracing()
	{
	}

	/// <summary>
	/// Writes whatever the level or switch settings are.
	/// </summary>
	public static void SMSTrace(string message)
	{
		System.Diagnostics.Trace.WriteLine(message, Category.SMS);
		if (ErrorsToConsole)
		{
			Console.WriteLine(message);
		}
	}

	public static void SMSTrace(string format, params object[] args)
	{
		System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.SMS);
		if (ErrorsToConsole)
		{
			Console.WriteLine(string.Format(format, args));
		}
	}

	public static void SupportTrace(string message)
	{
		System.Diagnostics.Trace.WriteLine(message, Category.Support);
		if (ErrorsToConsole)
		{
			Console.WriteLine(message);
		}
	}

	public static void SupportTrace(string format, params object[] args)
	{
		System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Support);
		if (ErrorsToConsole)
		{
			Console.WriteLine(string.Format(format, args));
		}
	}

	/// <summary>
	/// Unlike the format overload, this one never echoes to the console.
	/// </summary>
	public static void EmailTrace(string message)
	{
		System.Diagnostics.Trace.WriteLine(message, Category.EMail);
	}

	public static void EmailTrace(string format, params object[] args)
	{
		System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.EMail);
		if (ErrorsToConsole)
		{
			Console.WriteLine(string.Format(format, args));
		}
	}

	public static void EmailTraceOnce(Per per, string key, string format, params object[] args)
	{
		TraceOnce(per, key, Category.EMail, format, args);
	}

	/// <summary>
	/// Gated by TraceError, which is on at the default Information level.
	/// </summary>
	public static void ErrorTrace(string message)
	{
		if (TraceError)
		{
			System.Diagnostics.Trace.WriteLine(message, Category.Error);
			if (ErrorsToConsole)
			{
				Console.WriteLine(message);
			}
		}
	}

	public static void ErrorTrace(string format, params object[] args)
	{
		if (TraceError)
		{
			System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Error);
			if (ErrorsToConsole)
			{
				Console.WriteLine(string.Format(format, args));
			}
		}
	}

	public static void ErrorTraceOnce(Per per, string key, string format, params object[] args)
	{
		TraceOnce(per, key, Category.Error, format, args);
	}

	/// <summary>
	/// Warnings never echo to the console, even when ErrorsToConsole is set.
	/// </summary>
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
			System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Warning);
		}
	}

	public static void WarnTraceOnce(Per per, string key, string format, params object[] args)
	{
		TraceOnce(per, key, Category.Warning, format, args);
	}

	/// <summary>
	/// Always writes both to the trace listeners, under the assembly-name category, and to the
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

	/// <summary>
	/// Uses its own ChartDataTrace switch at Info level, independent of tracingLevel and
	/// TraceLevelSwitch.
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
			System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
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
			System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
		}
	}

	/// <summary>
	/// Either source can enable a level, e.g. a switch set to Warning enables error output even
	/// when tracingLevel is None.
	/// </summary>
	public static bool TraceError => Switch1.TraceError || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Error);

	public static bool TraceWarning => Switch1.TraceWarning || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Warning);

	public static bool TraceInfo => Switch1.TraceInfo || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Information);

	public static bool TraceVerbose => Switch1.TraceVerbose || Convert.ToInt32(tracingLevel) >= Convert.ToInt32(TraceLevel.Verbose);

	/// <summary>
	/// True when the performance switch is enabled, which is the default; otherwise true only when
	/// a debugger is attached.
	/// </summary>
	public static bool TracePerformance
	{
		get
		{
			if (!Switch_Performance.Enabled)
			{
				return Debugger.IsAttached;
			}
			return true;
		}
	}

	/// <summary>
	/// The lock makes the expiry check and the stored update one step, so two threads using the
	/// same key can't both pass. If the stored expiry is still ahead, the message is dropped.
	/// Otherwise the expiry moves one hour or one day ahead, or to DateTime.MaxValue for any other
	/// Per, which silences the key for the life of the process. E.g. Per.Hour with key "k" at 10:00
	/// writes and stores 11:00; a call at 10:30 is dropped, and one at 11:05 writes and stores
	/// 12:05. The write happens outside the lock and ignores every level and switch.
	/// </summary>
	private static void TraceOnce(Per per, string key, string category, string format, params object[] args)
	{
		DateTime time = DateTime.Now;
		lock (TraceOnceEvents)
		{
		if (TraceOnceEvents.TryGetValue(key, out time) && time > DateTime.Now)
		{
			return;
		}
		switch (per)
		{
		case Per.Hour:
			time = DateTime.Now.AddHours(1.0);
			break;
		case Per.Day:
			time = DateTime.Now.AddDays(1.0);
			break;
		default:
			time = DateTime.MaxValue;
			break;
		}
		// The update delegate returns the new expiry, so an expired entry is replaced rather than
		// kept.
		TraceOnceEvents.AddOrUpdate(key, time, (string k, DateTime v) => time);
		}
		System.Diagnostics.Trace.WriteLine(string.Format(format, args), category);
	}
}
