/*
 * Static helpers that write diagnostic messages through System.Diagnostics.Trace under the labels
 * Error, Warning or T4RTD. Output is gated by the TraceSwitch named T4RTDExcelDNATrace and by
 * ForceTraceInfo, which turns info-level output on from code. Errors pass when the switch allows
 * errors or info is on, formatted info needs info and Trace needs Verbose, while WarnTrace and
 * single-string InfoTrace write regardless of settings.
 */
using System.Diagnostics;

namespace T4RTDExcelDNA;

internal class Tracing
{
    public static string catagory = "";
    public static TraceSwitch Switch = new TraceSwitch("T4RTDExcelDNATrace", "T4RTDExcelDNA Tracing");

    static bool sTraceInfo = false;

    Tracing() { }

    public static bool ForceTraceInfo
    {
        set { sTraceInfo = value; }
        get { return sTraceInfo; }
    }

    public static void ErrorTrace(string message)
    {

        // TraceInfo includes ForceTraceInfo, so forcing info also lets errors through when the
        // switch is Off.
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
        System.Diagnostics.Trace.WriteLine(message, Category.Component);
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

    public static bool TraceInfo
    {
        // Either source enables info; the switch alone reports true at Info or Verbose.
        get { return sTraceInfo || Tracing.Switch.TraceInfo; }
    }

    public static bool TraceVerbose
    {
        get { return Tracing.Switch.TraceVerbose; }
    }



    /// <summary>
    /// Category strings passed as the second argument of Trace.WriteLine, which prefix each message
    /// in listener output.
    /// </summary>
    public class Category
    {
        Category() { }

        public static readonly string Error = "Error";
        public static readonly string Warning = "Warning";
        public static readonly string Component = "T4RTD";
    }
}
