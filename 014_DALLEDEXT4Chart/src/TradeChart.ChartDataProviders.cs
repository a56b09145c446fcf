using System.Collections.Generic;
using DALLEDEX.T4Chart.ChartDataProvider;

namespace DALLEDEX.T4Chart
{
    public partial class TradeChart
    {
        /// <summary>
        /// The chart's data sources an alert can watch: every study and then every drawing tool
        /// (of every panel) that supplies data.
        /// </summary>
        public IEnumerable<IChartDataProvider> GetChartDataProviders()
        {
            var providers = new List<IChartDataProvider>();
            foreach (var study in mStudies)
                if (study is DataProvider.IDataProvider)
                    providers.Add(new StudyChartDataProvider(study));
            foreach (var panel in mPanels)
                foreach (var tool in panel.GetUserObjects())
                    if (tool is DataProvider.IDataProvider)
                        providers.Add(new ToolChartDataProvider(tool));
            return providers;
        }
    }
}
