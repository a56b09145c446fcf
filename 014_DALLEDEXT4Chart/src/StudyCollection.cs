/*
 * Presents a chart's ChartStudies list as a read-only collection of MarketStudy objects. Each
 * stored Study is wrapped in a new MarketStudy bound to the chart whenever the indexers or the
 * enumerator read it. Nothing is cached, so Count and the contents follow the list at the moment
 * of each call, and two reads of the same position give different wrapper objects.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DALLEDEX.T4Chart.Studies;

namespace DALLEDEX.T4Chart
{
	/// <summary>
	/// Custom collection class for storing studies on a chart.
	/// </summary>
	public class StudyCollection : ICollection
    {
        public class StudyEnumerator : IEnumerator
        {
            private TradeChart mChart;
            private IEnumerator mEnum;


            internal StudyEnumerator(TradeChart chart, IEnumerator enumerator) 
            {
                mChart = chart;
                mEnum = enumerator;
            }

            #region IEnumerator Members

            public void Reset()
            {
                mEnum.Reset();
            }

            public object Current
            {
                get
                {
                    // A fresh wrapper is built on every read of Current, and an element that is
                    // not a Study is passed on as null.
                    return new MarketStudy(mChart, mEnum.Current as Studies.Study);
                }
            }

            public bool MoveNext()
            {
                return mEnum.MoveNext();
            }

            #endregion
        }

        public object SyncRoot { get { return mChart.ChartStudies; } }

        public bool IsSynchronized { get { return false; } }

        public int Count { get { return mChart.ChartStudies.Count; } }

        public void CopyTo(Array array, int index)
        {
            // This copies the stored Study objects themselves rather than the MarketStudy wrappers
            // the indexers and enumerator return.
            mChart.ChartStudies.ToArray().CopyTo(array, index);
        }

        public IEnumerator GetEnumerator()
        {
            return new StudyEnumerator(mChart, mChart.ChartStudies.GetEnumerator());
        }

        TradeChart mChart;

		internal StudyCollection(TradeChart chart) 
		{
            mChart = chart;
        }

        public void Clear()
        {
        }

		public MarketStudy this[int index] => new MarketStudy(mChart, (object)mChart.ChartStudies[index] as Studies.Study);

        public MarketStudy this[string studyid]
        {
            get
            {
                // The search is linear by Id: the first match wins, and null is returned when no
                // study has that Id.
                foreach (Studies.Study s in mChart.ChartStudies)
                {
                    if (s.Id == studyid)
                    {
                        return new MarketStudy(mChart, s);
                    }
                }

                return null;
            }
        }
	}
}
