using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart.Util
{
    /// <summary>
    /// Sum, average and (population) standard deviation of the last Periods values added.
    /// </summary>
    internal class RunningCalc
    {
        private readonly int mPeriods;
        private readonly Queue<double> mValues = new Queue<double>();
        private double mSum;
        private double mSumSq;

        public RunningCalc(int periods)
        {
            mPeriods = Math.Max(1, periods);
        }

        public void Add(double value)
        {
            mValues.Enqueue(value);
            mSum += value;
            mSumSq += value * value;
            if (mValues.Count > mPeriods)
            {
                double old = mValues.Dequeue();
                mSum -= old;
                mSumSq -= old * old;
            }
            CurrentValue = value;
        }

        public int Count { get { return mValues.Count; } }

        public double CurrentValue { get; private set; }

        public double Sum { get { return mSum; } }

        public double Avg { get { return mValues.Count == 0 ? 0 : mSum / mValues.Count; } }

        public double StdDev
        {
            get
            {
                int n = mValues.Count;
                if (n == 0) return 0;
                double mean = mSum / n;
                return Math.Sqrt(Math.Max(0, mSumSq / n - mean * mean));
            }
        }
    }
}
