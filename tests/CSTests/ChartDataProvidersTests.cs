using System;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData.Dummy;
using DALLEDEX.T4Chart.Scripting;
using Xunit;

/// <summary>
/// 014 for the front-end's chart alerts and chart windows: the chart's data sources an alert can
/// watch, and the notice that a shared study script changed (the front-end saves the scripts).
/// </summary>
public class ChartDataProvidersTests
{
    [Fact]
    public void ChartListsItsStudiesAsAlertDataSources()
    {
        var market = new DummyMarket("XCME_DUMMY7", "Dummy Mar27", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 500, ShowInTaskbar = false })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 15, 0d);
            chart.LoadChart(market);
            var ema = chart.AddStudy("EMA");
            var rsi = chart.AddStudy("RSI");

            var providers = chart.GetChartDataProviders().ToList();
            Assert.Contains(providers, p => p.Description == ema.Study.StudyName);
            Assert.Contains(providers, p => p.Description == rsi.Study.StudyName);
            // the bars are a source too, described by their contract and interval
            Assert.Contains(providers, p => p.Description.StartsWith(market.ContractDescription + " ("));
            Assert.All(providers, p => Assert.False(string.IsNullOrEmpty(p.DefaultAlias)));
            form.Close();
        }
    }

    [Fact]
    public void AddingChangingOrDeletingAScriptRaisesSharedSettingsChanged()
    {
        int raised = 0;
        Action handler = () => raised++;
        ChartSettings.SharedSettingsChanged += handler;
        try
        {
            var registry = ScriptRegistry.Instance;
            var script = registry.CreateScript(StudyType.Indicator, "SharedTest", "ST", "shared settings test", "", StudyCategory.CustomIndicator);
            Assert.Equal(1, raised);
            registry.RemoveScript(script);
            Assert.Equal(2, raised);
        }
        finally
        {
            ChartSettings.SharedSettingsChanged -= handler;
        }
    }
}
