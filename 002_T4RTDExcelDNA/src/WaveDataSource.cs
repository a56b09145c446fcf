/*
 * Emits a sine wave every 100 milliseconds: each timer tick computes amplitude × sin(2π ×
 * frequency × t), with t the seconds since construction, and raises NewValue if anyone listens;
 * Dispose releases the timer.
 */
using System;

namespace T4RTDExcelDNA
{
    public class WaveDataSource : IDisposable
    {
        readonly double _amplitude;
        readonly double _frequency;
        readonly DateTime _start;
        readonly System.Timers.Timer _timer;

        public event Action<double>? NewValue;

        public WaveDataSource(double amplitude, double frequency)
        {
            _amplitude = amplitude;
            _frequency = frequency;
            _start = DateTime.UtcNow;

            _timer = new System.Timers.Timer(100);
            _timer.Elapsed += (s, e) =>
            {
                NewValue?.Invoke(CurrentValue());
            };
            _timer.Start();
        }

        private double CurrentValue()
        {
            double t = (DateTime.UtcNow - _start).TotalSeconds;
            // Example: amplitude 2, frequency 0.5 and t = 0.5 s give 2 × sin(0.5π) = 2.
            return _amplitude * Math.Sin(t * 2 * Math.PI * _frequency);
        }
        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
