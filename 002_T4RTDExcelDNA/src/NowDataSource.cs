/*
 * Raises NewValue with the current local time every 100 milliseconds from a timer started in the
 * constructor, until Dispose releases it.
 */
using System;

namespace T4RTDExcelDNA
{
    public class NowDataSource : IDisposable
    {
        readonly System.Timers.Timer _timer;

        public event Action<DateTime>? NewValue;

        public NowDataSource()
        {
            _timer = new System.Timers.Timer(100);
            _timer.Elapsed += (s, e) => NewValue!(DateTime.Now);
            _timer.Start();
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
