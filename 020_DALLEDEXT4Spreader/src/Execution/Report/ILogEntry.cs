/*
 * Lets a log entry append its report text to a shared StringBuilder.
 */
using System.Text;

namespace DALLEDEX.T4Spreader.Execution.Report
{
    interface ILogEntry
    {
        void GetReport(StringBuilder sb);
    }
}
