using System;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Chart.Configuration.GridEditors
{
    /// <summary>
    /// Edits a bar size in a configuration grid: a period and an interval kind side by side.
    /// The chart type of the value set is kept.
    /// </summary>
    public class IntervalEditor : IGridEditor
    {
        private readonly Panel mPanel = new Panel { Height = 21 };
        private readonly NumericUpDown mPeriod = new NumericUpDown { Minimum = 1, Maximum = 100000, Width = 60, Dock = DockStyle.Left, BorderStyle = BorderStyle.None };
        private readonly ComboBox mInterval = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill, FlatStyle = FlatStyle.Flat };
        private BarInterval mValue = new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d);

        public IntervalEditor()
        {
            foreach (ChartInterval interval in Enum.GetValues(typeof(ChartInterval)))
                mInterval.Items.Add(interval);
            mPanel.Controls.Add(mInterval);
            mPanel.Controls.Add(mPeriod);
            SetEditorValue(mValue);
        }

        public Control Control { get { return mPanel; } }

        public object GetEditorValue()
        {
            var interval = mInterval.SelectedItem is ChartInterval ? (ChartInterval)mInterval.SelectedItem : mValue.Interval;
            return new BarInterval(mValue.ChartType, interval, (int)mPeriod.Value, mValue.BasePrice, mValue.ExConfg);
        }

        public void SetEditorValue(object val)
        {
            var interval = val as BarInterval;
            if (interval == null) return;
            mValue = interval;
            mPeriod.Value = Math.Max(mPeriod.Minimum, Math.Min(mPeriod.Maximum, interval.Period));
            mInterval.SelectedItem = interval.Interval;
        }
    }
}
