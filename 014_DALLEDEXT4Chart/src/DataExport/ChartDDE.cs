/*
 * Publishes a chart's latest study values as DDE items that spreadsheets can link to. On
 * construction, Init builds one DataExportValue per visible data field of the primary bars and of
 * the other data-providing studies, indexing each under two item ids, '<id>_@' and '<id>_<field>'.
 * Study updates are subscribed when the first DataUpdated handler is added and dropped when the
 * last one goes. Each update rewrites current names and values and raises DataUpdated with the
 * changed ids, which callers read back through GetData. A static registry keyed by FormId lets a
 * newer instance take over from an older one for the same form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Studies;

using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart.DataExport
{
    public class ChartDDE
    {
        public readonly string FormId;          // ScreenForm.Name, unique ID for DDE access

        // Hack to keep track of DDE sources, so we can re-direct old DDE
        // links to new chart connections.
        private static Dictionary<string, ChartDDE> mDDESources = new Dictionary<string, ChartDDE>();
        /// <summary>
        /// Returns null when nothing is registered under formId.
        /// </summary>
        public static ChartDDE GetChartDDE(string formId)
        {
            ChartDDE dde = null;
            mDDESources.TryGetValue(formId, out dde);
            return dde;
        }
        public static void RegisterChartDDE(ChartDDE dde)
        {
            // A new instance under a FormId already in use replaces the old entry and detaches the
            // old one from its chart's studies. Registering the same instance again only rewrites
            // the entry.
            ChartDDE existingDDE = GetChartDDE(dde.FormId);
            if (existingDDE != null && dde != existingDDE)
            {
                mDDESources.Remove(dde.FormId);
                existingDDE.UnSubscribeForChartDataUpdates();
            }
            mDDESources[dde.FormId] = dde;
        }

        #region API
        // Update listeners.
        public event EventHandler<DDEDataUpdatedArgs> DataUpdated
        {
            add
            {
                // Handler changes and the subscribed flag share the lock on this instance with
                // Dispose. The studies are subscribed once, on the first handler, and only while a
                // chart is still attached.
                lock (this)
                {
                    DataUpdatedHandler += value;
                    if (DataUpdatedHandler != null && !mSubscribed)
                    {
                        if (mChart != null)
                        {
                            SubscribeForChartDataUpdates();
                            mSubscribed = true;
                        }
                    }
                }
            }
            remove
            {
                lock (this)
                {
                    DataUpdatedHandler -= value;
                    // Removing the last handler unsubscribes, so a later add subscribes again and
                    // recomputes the initial values.
                    if (DataUpdatedHandler == null && mSubscribed)
                    {
                        UnSubscribeForChartDataUpdates();
                        mSubscribed = false;
                    }
                }
            }
        }
        #endregion

        #region Private vars
        private TradeChart mChart;
        private readonly bool mOpenOfficeEncoding;

        private ExportPriceType mExportPriceType = ExportPriceType.DisplayPrice;

        // Globals.
        private bool                    mSubscribed = false;
        private List<IDataProvider>     mDataProviders = new List<IDataProvider>(); 

        // All the exported data
        private List<DataExportValue> mOrderedExports = new List<DataExportValue>();    // values, ordered
        /// <summary>
        /// Each export appears here twice, under its '&lt;id&gt;_@' and '&lt;id&gt;_&lt;field&gt;'
        /// keys, while mOrderedExports holds it once in creation order.
        /// </summary>
        private Dictionary<string, DataExportValue> mExports = new Dictionary<string, DataExportValue>();  // <valueId, value>

        // Event chaining.
        private EventHandler<DDEDataUpdatedArgs> DataUpdatedHandler;
        #endregion

        // Chart name
        DataExportValue mChartExportVal = null;

        // CTor
        public ChartDDE(TradeChart chart, bool ooEnc, string formId)
        {
            FormId = formId;
            mOpenOfficeEncoding = ooEnc;
            mChart = chart;
            // Lets the instance tear itself down when the chart is disposed.
            mChart.Disposed += new EventHandler(mChart_Disposed);

            Init();
        }

        private void mChart_Disposed(object sender, EventArgs e)
        {
            mChart.Disposed -= new EventHandler(mChart_Disposed);
            Dispose();
        }

        public void Dispose()
        {
            // Checked before and again inside the lock so concurrent or repeated calls dispose
            // only once. Once mChart is null, later calls do nothing.
            if (mChart != null)
            {
                lock (this)
                {
                    if (mChart != null)
                    {
                        if (mSubscribed)
                        {
                            foreach (IDataProvider dp in mDataProviders)
                            {
                                dp.DataSourceUpdated -= Data_DataSourceUpdated;
                            }
                            mSubscribed = false;
                        }

                        mDataProviders.Clear();
                        // Blanks every value and raises one update listing each export's ValueId,
                        // so linked cells empty out rather than keep stale numbers.
                        foreach (DataExportValue v in mExports.Values)
                        {
                            v.CurrentValue = "";
                        }
                        OnUpdated(new List<string>(mOrderedExports.Select(exp => exp.ValueId)));
                        mChart = null;
                    }
                }
            }
        }

        // Accessors
        public TradeChart Chart
        {
            get { return mChart; }
        }
        public ExportPriceType PriceFormat
        {
            get { return mExportPriceType; }
            set
            {
                // Only a real change notifies; the null item list names no particular item.
                if (value != mExportPriceType)                
                {
                    mExportPriceType = value;
                    OnUpdated(null);
                }
            }
        }

        // Convert chart data for the export to clip-board
        public string GetDDEClipboardData()
        {
            StringBuilder sb = new StringBuilder();
            if (mChartExportVal != null)
            {
                sb.AppendLine(mChartExportVal.NameLink);
            }
            else
            {
                sb.AppendLine(mChart.Description2);
            }

            // After the header line, one tab-separated row per export in creation order: NameLink,
            // ValueName, ValueLink.
            foreach (DataExportValue v in mOrderedExports)
            {
                sb.AppendLine(string.Join("\t", new string[] { v.NameLink, v.ValueName, v.ValueLink }));   
            }
            return sb.ToString();
        }

		// Retrieve Data 
		public string GetData(string itemId)
        {
			// '@' returns the chart's name; without a chart export it falls through to the normal
			// lookup.
			if (itemId == "@")
            {
                if (mChartExportVal != null)
                {
                    return mChartExportVal.CurrentName;
                }
            }
            DataExportValue v;
            if (mExports.TryGetValue(itemId, out v))
            {
                // Both keys of an export resolve to the same object. Ids ending in '_@' return its
                // current name, and others return its current value. For study 'S1' with field
                // 'Close', 'S1_@' gives the name and 'S1_Close' the last Close value.
                if(itemId.EndsWith("_@"))
                    return v.CurrentName;
                else
                    return v.CurrentValue;
            }
            else
            {
                // Unknown ids return a placeholder text instead of throwing.
                Tracing.ErrorTrace("ChartDDE.Data_DataSourceUpdated() Unknown export: {0}", itemId);
                return "<Chart value not found>";
            }
		}

        private void Init()
        {
            if (mChart == null) return;

            // Chart name
            string dataLink;
            // Links are spreadsheet formulas in one of two syntaxes:
            // =T4Screen|'CHART_<form>'!'<item>', or with OpenOffice encoding
            // =DDE("T4Screen";"CHART_<form>";"<item>").
            if (!mOpenOfficeEncoding)
            {
                dataLink = String.Format("=T4Screen|'CHART_{0}'!'@'", FormId);
            }
            else
            {
                dataLink = String.Format("=DDE(\"T4Screen\";\"CHART_{0}\";\"@\")", FormId);
            }
            mChartExportVal = new DataExportValue("@", dataLink, "", "", "");

            // Add the price and time.
            int studyCount = 0;
            // Get the primary bar study
            BarStudy primaryBars = mChart.PrimaryBars;
            if (primaryBars != null)
            {
                foreach (DataField di in primaryBars.DataDefinition)
                {
                    if (di.IsVisible)
                    {
                        // Primary bar fields use the fixed prefix 'P' rather than the study id, so
                        // field Close gets 'P_Close'. Every field shares the value id 'P_@', so
                        // that key ends up mapped to the last visible field's export.
                        string valueId = "P_@";
                        string nameId = string.Format("P_{1}", studyCount, di.Name);
                        string valueLink;
                        string nameLink;
                        if (!mOpenOfficeEncoding)
                        {
                            valueLink = String.Format("=T4Screen|'CHART_{0}'!'{1}'", FormId, valueId);
                            nameLink = String.Format("=T4Screen|'CHART_{0}'!'{1}'", FormId, nameId);
                        }
                        else
                        {
                            valueLink = String.Format("=DDE(\"T4Screen\";\"CHART_{0}\";\"{1}\")", FormId, valueId);
                            nameLink = String.Format("=DDE(\"T4Screen\";\"CHART_{0}\";\"{1}\")", FormId, nameId);
                        }
                        // The value id and its link go into the constructor's NameId and NameLink
                        // parameters, and the name id and link into ValueId and ValueLink.
                        // GetDDEClipboardData and Dispose read them through those fields.
                        DataExportValue de = new DataExportValue(valueId, valueLink, nameId, nameLink, di.Name);
                        mOrderedExports.Add(de);
                        mExports[valueId] = de;
                        mExports[nameId] = de;

                        de.CurrentValue = "";
                    }
                }
            }

            // Get the data from any other studies
            foreach (MarketStudy ms in mChart.Studies)
            {
                IStudy study = ms.Study;
                // Primary bars were handled above under 'P'; secondary bars get no exports.
                if (study == mChart.PrimaryBars || study == mChart.SecondaryBars) continue;

                // Only studies that provide data fields can be exported.
                if (!(study is IDataProvider))
                {
                    continue;
                }
                IDataProvider dp = study as IDataProvider;

                string studyName = study.Id; 
                foreach (DataField di in dp.DataDefinition)
                {
                    if (di.IsVisible)
                    {
                        string valueId = string.Format("{0}_@", studyName);
                        string nameId = string.Format("{0}_{1}", studyName, di.Name);
                        string valueLink;
                        string nameLink;
                        if (!mOpenOfficeEncoding)
                        {
                            valueLink = String.Format("=T4Screen|'CHART_{0}'!'{1}'", FormId, valueId);
                            nameLink = String.Format("=T4Screen|'CHART_{0}'!'{1}'", FormId, nameId);
                        }
                        else
                        {
                            valueLink = String.Format("=DDE(\"T4Screen\";\"CHART_{0}\";\"{1}\")", FormId, valueId);
                            nameLink = String.Format("=DDE(\"T4Screen\";\"CHART_{0}\";\"{1}\")", FormId, nameId);
                        }
                        DataExportValue de = new DataExportValue(valueId, valueLink, nameId, nameLink, di.Name);
                        mOrderedExports.Add(de);
                        mExports[valueId] = de;
                        mExports[nameId] = de;

                        de.CurrentValue = "";
                    }
                }
            }

        }

        private void SubscribeForChartDataUpdates()
        {
			// Grab what we care about.
            foreach (MarketStudy ms in mChart.Studies)
            {
                IStudy study = ms.Study;

                // Unlike Init, bar studies are not skipped here. Each provider's current values
                // are filled in at once, but the ids from this initial pass are not raised as an
                // event.
                if (!(study is IDataProvider))
                    continue;

                IDataProvider dp = study as IDataProvider;

                // Subscribe...
                dp.DataSourceUpdated += Data_DataSourceUpdated;

                // Initial update...
                UpdateDataProviderValues(dp, study.Id);
            }
        }

        private void UnSubscribeForChartDataUpdates()
        {
            // Returns at once after Dispose has dropped the chart.
            if (mChart == null) return;
			// Grab what we care about.
            foreach (MarketStudy ms in mChart.Studies)
            {
                IStudy study = ms.Study;

                if (!(study is IDataProvider))
                    continue;

                IDataProvider dp = study as IDataProvider;
                dp.DataSourceUpdated -= Data_DataSourceUpdated;
            }
        }

        // Chart data has been updated
        private void Data_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
        {
            try
            {
                // A sender that is not a study fails on the Id read and is caught and traced
                // below. A study that is not a data provider is traced and ignored.
                IStudy study = sender as IStudy;
                string linkId = study.Id;
                IDataProvider dp = study as IDataProvider;
                if (dp == null)
                {
                    Tracing.ErrorTrace("ChartDDE.Data_DataSourceUpdated(), Study is not a valid data provider.");
                    return;
                }
                List<string> changes;
                // A Cleared update blanks the study's values; any other update type re-reads the
                // last item.
                if (e.UpdateType == DataSeriesUpdateType.Cleared)
                {
                    changes = ClearDataProviderValues(dp, linkId);
                }
                else
                {
                    changes = UpdateDataProviderValues(dp, linkId);
                }
                // Handlers are called only when at least one item id was touched.
                if (changes.Count > 0)
                {
                    OnUpdated(changes);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ChartDDE.Data_DataSourceUpdated(), Error: {0}", ex);
            }
        }

        // One of the chart a data provider's have been updated
        private List<string> UpdateDataProviderValues(IDataProvider dp, string sourceLinkId)
        {
            List<string> exportIdsUpdated = new List<string>();

            // The name served for '<id>_@' is the study name. For the primary bars it is the bar
            // interval text, and the link id becomes 'P' to match the ids built in Init. The
            // chart's own '@' name is refreshed along with it.
            string name = "";
            // IDataProvider must also be IStudy.
            IStudy study = dp as IStudy;
            if (study != null)
            {
                name = study.StudyName;
            }
            if (dp == mChart.PrimaryBars)
            {
                name = ((IStudy)dp).BarData.Args.BarInterval.ToString(true);
                sourceLinkId = "P";
                if (mChartExportVal != null)
                {
                    mChartExportVal.CurrentName = mChart.Description2; 
                    exportIdsUpdated.Add("@");
                }
            }

            // An empty name leaves each CurrentName untouched and keeps the '_@' id out of the
            // change list.
            if (!string.IsNullOrEmpty(name))
            {
                string valueId = string.Format("{0}_@", sourceLinkId);  // "P_@"
                exportIdsUpdated.Add(valueId);
            }

            foreach (DataField df in dp.DataDefinition)
            {
                if (df.IsVisible)
                {
                    string exportId = string.Format("{0}_{1}", sourceLinkId, df.Name);

                    DataExportValue v;
                    if (mExports.TryGetValue(exportId, out v))
                    {
                        if (!string.IsNullOrEmpty(name))
                        {
                            v.CurrentName = name;
                        }

                        // Only the last data item is exported.
                        object val = df.GetFieldValue(dp.Data.GetLastItem());
                        if (val != null)
                        {
                            // Tick prices are converted through the primary market unless Ticks is
                            // chosen. DisplayPrice gives the market's display string and Cash its
                            // cash value. Any other non-Ticks choice leaves the value as it was.
                            if (df.IsTickPrice && mExportPriceType != ExportPriceType.Ticks)
                            {
                                double price = Convert.ToDouble(val);
                                IMarket market = mChart.GetMarket(StudyMarket.Primary);
                                switch (mExportPriceType)
                                {
                                    case ExportPriceType.DisplayPrice:
                                        v.CurrentValue = market.PriceToDisplay(price);
                                        break;
                                    case ExportPriceType.Cash:
                                        v.CurrentValue = market.PriceToCash(price).ToString();
                                        break;
                                }
                            }
                            else
                            {
                                // Other fields, and tick prices in Ticks mode, use the field's
                                // format string when one is set, else ToString.
                                if (!string.IsNullOrEmpty(df.FormatString))
                                {
                                    v.CurrentValue = string.Format(df.FormatString, val);
                                }
                                else
                                {
                                    v.CurrentValue = val.ToString();
                                }
                            }
                        }
                        else
                        {
                            // A null field value shows as empty.
                            v.CurrentValue = "";
                        }
                        exportIdsUpdated.Add(exportId);
                    }
                    else
                    {
                        // Visible fields that Init gave no export are traced and skipped.
                        Tracing.ErrorTrace("ChartDDE.UpdateDataProviderValues() Unknown export: {0}", exportId);
                    }
                }
            }

            return exportIdsUpdated;
        }

        // Clear the data for the export
        private List<string> ClearDataProviderValues(IDataProvider dp, string sourceLinkId)
        {
            // Mirrors UpdateDataProviderValues, including the name refresh, but sets every known
            // field value to empty.
            List<string> exportIdsUpdated = new List<string>();

            string name = "";
            // IDataProvider must also be IStudy.
            IStudy study = dp as IStudy;
            if (study != null)
            {
                name = study.StudyName;
            }
            if (dp == mChart.PrimaryBars)
            {
                name = ((IStudy)dp).BarData.Args.BarInterval.ToString(true);
                sourceLinkId = "P";
                if (mChartExportVal != null)
                {
                    mChartExportVal.CurrentName = mChart.Description2;
                    exportIdsUpdated.Add("@");
                }
            }

            if (!string.IsNullOrEmpty(name))
            {
                string valueId = string.Format("{0}_@", sourceLinkId);  // "P_@"
                exportIdsUpdated.Add(valueId);
            }

            foreach (DataField df in dp.DataDefinition)
            {
                if (df.IsVisible)
                {
                    string exportId = string.Format("{0}_{1}", sourceLinkId, df.Name);

                    DataExportValue v;
                    if (mExports.TryGetValue(exportId, out v))
                    {
                        v.CurrentValue = "";
                        exportIdsUpdated.Add(exportId);
                    }
                    else
                    {
                        Tracing.ErrorTrace("ChartDDE.ClearDataProviderValues() Unknown export: {0}", exportId);
                    }
                }
            }

            return exportIdsUpdated;
        }

        private void OnUpdated(List<string> changes)
        {
            try
            {
                // Exceptions from handlers are caught and traced here rather than passed back to
                // the study that raised the update.
                if (DataUpdatedHandler != null)
                {
                    DataUpdatedHandler(this, new DDEDataUpdatedArgs(changes));
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ChartDEE.OnUpdated(), DataUpdatedHandler raised an unhandled exception.", ex);
            }
        }
    }
    /// <summary>
    /// One exported field: its item ids and link formulas, plus the current name and value served
    /// by GetData and replaced on each update.
    /// </summary>
    public class DataExportValue
    {
        public readonly string NameId;
        public readonly string NameLink;
        public readonly string ValueId;
        public readonly string ValueLink;
        public readonly string ValueName;
        
        public string CurrentValue = "";
        public string CurrentName = "";

        public DataExportValue(string nameId, string nameLink, 
                                string valueId, string valueLink, string valueName)
        {
            NameId = nameId;
            NameLink = nameLink;
            ValueId = valueId;
            ValueLink = valueLink;
            ValueName = valueName;
        }
    }

    // Event.
    public class DDEDataUpdatedArgs : EventArgs
    {
        /// <summary>
        /// Item ids that changed; null when PriceFormat changed without naming items.
        /// </summary>
        public List<string> UpdatedItems;
        public DDEDataUpdatedArgs(List<string> items)
        {
            UpdatedItems = items;
        }
    }
}
