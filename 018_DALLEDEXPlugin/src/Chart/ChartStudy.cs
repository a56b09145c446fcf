/*
 * Base for chart studies whose computed points are of type T. The untyped IChartStudy calls for
 * computing and summaries wrap their arguments in typed objects and forward them to overloads that
 * a subclass implements or overrides. Results are kept in Data, a time-indexed DataSeries. The
 * default summary builds a list of display fields from T's properties marked with
 * DataValueExportAttribute, then reads those fields from the point nearest the tracked time.
 * Subclasses raise StudyUpdated through the two On… methods, and they also get helpers for picking
 * a bar price and writing trace lines.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using DALLEDEX.Plugin.Chart.DataProvider;
using DALLEDEX.T4Grid.Types.Extensions;

namespace DALLEDEX.Plugin.Chart
{
    /// <summary>
    /// This interface lays out all the methods a chart study needs to implement.
    /// </summary>
    public abstract class ChartStudy<T> : IChartStudy where T : class, IDataPoint
    {
        public abstract string StudyName { get; }

        public DataSeries Data { get; protected set; } = new DataSeries();

        public virtual ValueScaleConfig ValueScaleConfig { get; } = Chart.ValueScaleConfig.Default;

        public event EventHandler<StudyUpdatedEventArgs> StudyUpdated;

        /// <summary>
        /// Built by the first GetSummaries call and reused after that. Later calls only refresh its
        /// Name.
        /// </summary>
        private DataProvider.DataDefinition DataDef = null;

        /// <summary>
        /// Wraps the untyped arguments in UpdateArgs&lt;T&gt; and hands them to the typed overload
        /// that each subclass implements.
        /// </summary>
        public void ComputeStudy(IUpdateArgs args)
        {
            this.ComputeStudy(new UpdateArgs<T>(args));
        }

        // template method
        public abstract void ComputeStudy(UpdateArgs<T> args);

        public abstract void RenderStudy(RenderArgs p);

        public IEnumerable<Summary> GetSummaries(ISummaryArgs args)
        {
            return this.GetSummaries(new SummaryArgs<T>(args));
        }

        public virtual int PreceedingIntervals
        {
            get
            {
                return -1; // we don't need any preceeding data intervals
            }
        }

        public virtual IEnumerable<Summary> GetSummaries(SummaryArgs<T> args)
        {
            if (this.DataDef == null)
            {
                // use reflection to create a set of data fields that can be 
                // displayed for this study.

                // use reflection to list the properties in the chart study class T
                List<PropertyInfo> exportedProperties =
                   new List<PropertyInfo>(typeof(T).GetProperties());
                // GetProperties promises no order, so sorting by metadata token gives a repeatable
                // field order in the summary.
                exportedProperties.StableSortInPlace((a, b) =>
                {
                    if (a != null && b != null)
                        return a.MetadataToken.CompareTo(b.MetadataToken);
                    return 0;
                });

                this.DataDef = new DataProvider.DataDefinition(
                    this.StudyName, 
                    typeof(T));

                foreach (PropertyInfo pi in exportedProperties)
                {
                    DataValueExportAttribute valueAttr = 
                        pi.GetCustomAttribute<DataValueExportAttribute>(false);
                    if (valueAttr != null)
                    {
                        // The getter closes over pi and reads the property from whatever point is
                        // passed. IsMarketPrice becomes the field's tick-price flag, which selects
                        // market price formatting below.
                        DataField field = new DataField<T, object>
                        (
                            valueAttr.Name,
                            (p) => pi.GetValue(p),
                            valueAttr.IsPrimary,
                            valueAttr.FormatString,
                            valueAttr.IsMarketPrice,
                            true
                        );
                        this.DataDef.AddDataField(field);
                    }
                }
            }
            else
            {
                // StudyName may change between calls, so the cached definition takes the current
                // name each time.
                this.DataDef.Name = this.StudyName;
            }

            List<string> subvalues = new List<string>();

            var item = 
                args.DataSnapshot.GetNearestItem(args.TrackTime);
            foreach (DataField fld in this.DataDef)
            {
                // A field with no value still appears in the list, shown as an empty string.
                string strfld = "";
                var objfld = fld.GetFieldValue(item);
                if (objfld != null)
                {
                    if (fld.IsTickPrice)
                    {
                        // A tick-price field is formatted only when its value is a double; any
                        // other type leaves the text empty.
                        if (objfld is double)
                        {
                            strfld = args.Market.FormatPriceToDisplay((double)objfld);
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty((fld.FormatString)))
                        {
                            // FormatString is used as a composite format, so it needs a
                            // placeholder such as "{0:F4}"; without one the value itself never
                            // appears.
                            strfld = string.Format(fld.FormatString, objfld);
                        }
                        else
                        {
                            // Defaults to two decimals with group separators in the current
                            // culture; 1234.5 gives "1,234.50".
                            strfld = string.Format("{0:N2}", objfld);
                        }
                    }
                }

                // Names are prefixed only when there are several fields. With fields Fast and Slow
                // the text reads "MA Fast: 1.23, Slow: 4.56"; with one field it is just "MA 1.23".
                if (this.DataDef.FieldCount > 1)
                {
                    subvalues.Add(fld.Name + ": " + strfld);
                }
                else
                {
                    subvalues.Add(strfld);
                }
 
            }

            List<Summary> summaries = new List<Summary>();
            summaries.Add(new Summary($"{this.DataDef.Name} {String.Join(", ", subvalues)}"));
            return summaries;
        }

        protected void OnRefreshNeeded()
        {
            this.StudyUpdated?.Invoke(this, new StudyUpdatedEventArgs(StudyUpdatedEventArgs.UpdateType.Refresh));
        }

        protected void OnRecomputeNeeded()
        {
            this.StudyUpdated?.Invoke(this, new StudyUpdatedEventArgs(StudyUpdatedEventArgs.UpdateType.Recompute));
        }

        /// <summary>
        /// This utility method returns a decimal value based on the averaging method,
        /// using a bar IDataPoint to supply inputs
        /// </summary>
        /// <param name="bar">A bar IDataPoint containing price data</param>
        /// <param name="prcType">See AvgPriceType</param>
        /// <returns>A decimal value</returns>
        protected decimal GetBarPrice(IBarDataPoint bar, AvgPriceType prcType)
        {
            // Close is the starting value, so an AvgPriceType not handled below yields the closing
            // price.
            decimal prc = bar.Close;
            switch (prcType)
            {
                case AvgPriceType.Opening:
                    prc = bar.Open; break;
                case AvgPriceType.High:
                    prc = bar.High; break;
                case AvgPriceType.Low:
                    prc = bar.Low;  break;
                case AvgPriceType.Closing:
                    prc = bar.Close; break;
                case AvgPriceType.Average:
                    // With High 12, Low 6 and Close 10: Average gives 9 and Typical gives 28/3 ≈
                    // 9.33. Weighted counts Close twice, for 38/4 = 9.5.
                    prc = (bar.High + bar.Low) / 2.0M; break;
                case AvgPriceType.Typical:
                    prc = (bar.High + bar.Low + bar.Close) / 3.0M; break;
                case AvgPriceType.Weighted:
                    prc = (bar.High + bar.Low + bar.Close + bar.Close) / 4.0M; break;
            }

            return prc;
        }


        /// <summary>
        /// GetCallingAssembly reads the caller's frame, and inlining this method would change which
        /// assembly it sees.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void Trace(string message, [CallerMemberName]string caller = "")
        {
            // Produces "ClassName.Member(), text", using the runtime type so a subclass reports
            // its own name. CallerMemberName fills Member at compile time, and the calling
            // assembly's name becomes the category.
            string callerClass = this.GetType().Name;
            Assembly calledFrom = Assembly.GetCallingAssembly();
            System.Diagnostics.Trace.WriteLine(callerClass + "." + caller + "(), " + message, calledFrom.GetName().Name);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void TraceError(string message, [CallerMemberName]string caller = "")
        {
            string callerClass = this.GetType().Name;
            System.Diagnostics.Trace.WriteLine(callerClass + "." + caller + "(), " + message, "Error");
        }
    }
}
