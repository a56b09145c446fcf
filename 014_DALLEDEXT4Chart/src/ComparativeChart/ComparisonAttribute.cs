/*
 * Metadata that marks a Comparison subclass with an ID, a sort position, a display name, a
 * description and whether it needs historical chart data. Comparison reads it by reflection to
 * list, look up and create comparisons. Only one may be applied per class, and because the
 * constructor is internal, only code in this assembly can attach it.
 */
using System;

namespace DALLEDEX.T4Chart.ComparativeChart {
    /// <summary>
    /// Attribute used to define the Comparison.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    class ComparisonAttribute : Attribute {
        private string mComparisonID;
        private int mSortIndex;
        private string mComparisonName;
        private string mComparisonDescription;
        private bool mRequiresHistoricalChartData;
        private bool mEnabled;

        /// <summary>
        /// Enabled starts true; GetAvailableComparisons and the Definition property skip any type
        /// whose attribute has Enabled set to false.
        /// </summary>
        internal ComparisonAttribute(string id, int sortindex, string name, string description, bool histdata) {
            mComparisonID = id;
            mSortIndex = sortindex;
            mComparisonName = name;
            mComparisonDescription = description;
            mRequiresHistoricalChartData = histdata;
            mEnabled = true;
        }

        public string ComparisonID {
            get { return mComparisonID; }
        }

        /// <summary>
        /// Ascending sort key for the list from GetAvailableComparisons; MFIComparison uses 50.
        /// </summary>
        public int SortIndex {
            get { return mSortIndex; }
        }

        public string Name {
            get { return mComparisonName; }
        }

        public string Description {
            get { return mComparisonDescription; }
        }

        public bool RequiresHistoricalData {
            get { return mRequiresHistoricalChartData; }
        }

        public bool Enabled {
            get { return mEnabled; }
            set { mEnabled = value; }
        }
    }
}
