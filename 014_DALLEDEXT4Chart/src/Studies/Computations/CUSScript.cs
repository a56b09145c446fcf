/*
 * Runs a script interpreter over the source provider's bars and stores, for each bar index, the
 * value of every script function in a CUSValue point. The data definition is built per instance.
 * It has one field per interpreter function, read by position from each point, and then one field
 * per configurable parameter, looked up by name from the interpreter's local values instead of
 * from the points. Compute walks a span widened by the functions' aggregation ranges, so points
 * can be made before the first bar and past the last one, with times derived from the bar
 * interval. ReCompute resets the interpreter and rebuilds; Update advances it and resumes from the
 * last stored point.
 */
#pragma warning disable

using System;
using System.Data;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Scripting;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;

namespace DALLEDEX.T4Chart.Studies.Computations
{
    internal class CUSScript : IDataProvider
    {
        private IDataProvider mProvider = null;
        private DataSeries mData;
        private DataDefinition mDD = null;
        private ScriptInterpreter mInterp;
        /// <summary>
        /// Supplies the values of the parameter fields, which are read from the interpreter rather
        /// than from CUSValue points.
        /// </summary>
        private InterpreterLookupValueDataSource mInterpLookupSource;

        public CUSScript(IDataProvider provider, string script) : this(provider, script, new DataSeries())
        {
        }

        public CUSScript(IDataProvider provider, string script, DataSeries storage)
        {
            mProvider = provider;
            // The source data goes through an as-cast, so a non-bar series reaches the interpreter
            // as null.
            mInterp = new ScriptInterpreter(mProvider.Data as BarDataSeries, script);
            mInterpLookupSource = new InterpreterLookupValueDataSource(mInterp);

            mDD = new DataDefinition("CUS", typeof(CUSValue));
            int functioncnt = mInterp.Functions.Count;
            for (int i = 0; i < functioncnt; i++)
                mDD.AddDataField(mInterp.Functions[i].ID, i, typeof(double), i == 0);

            var configparams = mInterp.GetConfigurableParameters();
            for (int i = 0; i < configparams.Length; i++)
                mDD.AddDataField(new DataField(configparams[i], configparams[i], mInterpLookupSource, typeof(double), functioncnt == 0 && i == 0));

            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public CUSScript(IDataProvider provider, string script, ConfigurationState state) : this(provider, script, new DataSeries(), state)
        {
        }

        public CUSScript(IDataProvider provider, string script, DataSeries storage, ConfigurationState state)
        {
            mProvider = provider;
            // Same as the other storage constructor, except that the interpreter is built with the
            // saved configuration state.
            mInterp = new ScriptInterpreter(mProvider.Data as BarDataSeries, script, state);
            mInterpLookupSource = new InterpreterLookupValueDataSource(mInterp);

            mDD = new DataDefinition("CUS", typeof(CUSValue));
            int functioncnt = mInterp.Functions.Count;
            for (int i = 0; i < mInterp.Functions.Count; i++)
                mDD.AddDataField(mInterp.Functions[i].ID, i, typeof(double), i == 0);

            var configparams = mInterp.GetConfigurableParameters();
            for (int i = 0; i < configparams.Length; i++)
                mDD.AddDataField(new DataField(configparams[i], configparams[i], mInterpLookupSource, typeof(double), functioncnt == 0 && i == 0));

            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // Raise the event to subscribers.
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("CUSScript.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        public ScriptInterpreter Interpreter { get { return mInterp; } }

        public void ReCompute()
        {
            mData.Clear();
            // The interpreter is reset along with the series, so the rebuild starts from clean
            // script state.
            mInterp.Reset();
            Compute(0);
        }

        public void Update()
        {
            // The interpreter is advanced before any points are read, so new bars have function
            // values.
            mInterp.Update();
            
            if (mData.Count == 0)
                Compute(0);
            else
            {
                var lastentry = mData.GetLastItem() as CUSValue;
                if (lastentry != null)
                {
                    // Projected points can carry a DataIndex past the last bar, so it is clamped.
                    // Example: with 100 bars and a last DataIndex of 102, the computation resumes
                    // at 99.
                    int idx = Math.Min(mProvider.Data.Count - 1, lastentry.DataIndex);
                    Compute(idx);
                }
                else
                    Compute(0);
            }
        }

        public void Reset()
        {
            mData.Clear();
        }

        private void Compute(int startidx)
        {
            // With no functions there are no values to store, so the series is left as it is.
            if (mInterp.Functions.Count == 0)
            {
                Tracing.Trace("CUSScript.Compute(), No functions defined. Script: {0}");
                return;
            }
            try
            {
                int functioncnt = mInterp.Functions.Count;
                // The span starts empty and is widened by each function's aggregation range to
                // cover every offset any function produces.
                Range<int> bars = Range<int>.Empty;
                foreach (var function in mInterp.Functions)
                    bars = bars.Expanded(function.GetAggregation());

                // A start above zero is lowered to 0, so the walk never begins later than
                // startidx.
                if (bars.Start > 0)
                    bars = new Range<int>(0, bars.End);

                // Example: with 100 bars, startidx 0 and a span of (-2, 3), i runs from -2 to 102.
                // That gives two points before the first bar and three after the last.
                for (int i = startidx + bars.Start; i < mProvider.Data.Count + Math.Max(0, bars.End); i++)
                {
                    DateTime tm = DateTime.MinValue;
                    if (i >= 0 && i < mProvider.Data.Count)
                    {
                        var bp = mProvider.Data[i] as IBarDataPoint;
                        tm = bp.Time;
                    }
                    else if (i >= mProvider.Data.Count)
                    {
                        var backptbar = mProvider.Data.GetLastItem() as IBarDataPoint;
                        if (backptbar == null)
                            break;

                        // When i equals Count the offset is 1, one interval after the last bar's
                        // time.
                        int backoffset = i - mProvider.Data.Count + 1;
                        DataLoadArgs args = ((BarDataSeries)mProvider.Data).Args;
                        tm = args.AddIntervals(backptbar.Time, backoffset);
                    }
                    else if (i < 0)
                    {
                        var backptbar = mProvider.Data.GetFirstItem() as IBarDataPoint;
                        if (backptbar == null)
                            break;

                        DataLoadArgs args = ((BarDataSeries)mProvider.Data).Args;
                        // i is negative here, so the time steps back |i| intervals from the first
                        // bar.
                        tm = args.AddIntervals(backptbar.Time, i);
                    }

                    int validvalcnt = 0;
                    string[] keys = new string[functioncnt];
                    Nullable<double>[] values = new double?[functioncnt];
                    for (int j = 0; j < functioncnt; j++)
                    {
                        var function = mInterp.Functions[j];
                        double? value = function.GetValue(i);
                        // Null and NaN results are both stored as null, keeping every function's
                        // key present in the point.
                        if (value != null && !double.IsNaN(value.Value))
                        {
                            keys[j] = function.ID;
                            values[j] = value;
                            validvalcnt++;
                        }
                        else
                        {
                            keys[j] = function.ID;
                            values[j] = null;
                        }
                    }
                    // Each point records i, so Update can find where to resume even for projected
                    // indices.
                    mData.AddDataPoint(new CUSValue(tm, i, keys, values));
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("CUSScript.Compute(), Error: {0}", e);
            }
        }

        public IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }

        #region Declarations

        public DataDefinition DataDefinition { get { return mDD; } }

        public IDataSource Data { get { return mData; } }

        public class CUSValue : IDataPointValue, IDataPoint, IIndexableDataSourceValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly int DataIndex;
            /// <summary>
            /// Maps function ID to value for name lookups; mValues keeps the same values in
            /// function order for positional lookups.
            /// </summary>
            private Dictionary<string, double?> mIndexedValues = new Dictionary<string, double?>();
            private List<double?> mValues = new List<double?>();

            public CUSValue(DateTime time, int index, string[] keys, Nullable<double>[] values)
            {
                mTime = time;
                DataIndex = index;

                // Pairs past the shorter array are ignored. A repeated key overwrites the
                // dictionary entry, while the list keeps both values.
                for (int i = 0; i < Math.Min(keys.Length, values.Length); i++)
                {
                    mIndexedValues[keys[i]] = values[i];
                    mValues.Add(values[i]);
                }
            }

            /// <summary>
            /// Copies another point's values under a new time and index.
            /// </summary>
            public CUSValue(DateTime time, int index, CUSValue copy)
            {
                mTime = time;
                DataIndex = index;

                foreach (var key in copy.mIndexedValues.Keys)
                    mIndexedValues[key] = copy.mIndexedValues[key];

                foreach (var val in copy.mValues)
                    mValues.Add(val);
            }

            public DateTime Time { get { return mTime; } }

            /// <summary>
            /// A null first value reads as 0.0.
            /// </summary>
            public double Value { get { return mValues[0] != null ? mValues[0].Value : 0.0d; } }
            public object this[int index] { get { return mValues[index]; } }
            /// <summary>
            /// Dictionary indexing throws KeyNotFoundException for a name that is not among the
            /// keys.
            /// </summary>
            public object this[string name] { get { return mIndexedValues[name]; } }
            object IDataSourceValue.Value { get { return this; } }
        }

        private class InterpreterLookupValueDataSource : IIndirectFieldDataSource
        {
            private ScriptInterpreter mInterp;

            public InterpreterLookupValueDataSource(ScriptInterpreter interp)
            {
                mInterp = interp;
            }

            public object GetFieldValue(int index)
            {
                // Positional lookup always yields null; parameter fields are read by name.
                return null;
            }

            public object GetFieldValue(string name)
            {
                // Reads the named local value at offset 0; a name the interpreter does not know
                // yields null.
                var valueref = mInterp.GetLocalValueRef(name);
                if (valueref != null)
                    return valueref.GetValue(0);

                return null;
            }
        }

        #endregion
    }
}
