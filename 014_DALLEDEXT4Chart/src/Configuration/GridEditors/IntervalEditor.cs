using System;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Chart.Configuration.GridEditors
{
    /// <summary>
    /// Edits a bar size in a configuration grid: a period and an interval kind side by side.
    /// The chart type of the value set is kept. Enter or a unit picked commits the edit, Escape
    /// cancels it.
    /// </summary>
    public class IntervalEditor : IGridEditor, IGridEditorEvents
    {
        private readonly EditorPanel mPanel = new EditorPanel { Height = 21 };
        private readonly NumericUpDown mPeriod = new NumericUpDown { Minimum = 1, Maximum = 100000, Width = 60, Dock = DockStyle.Left, BorderStyle = BorderStyle.None };
        private readonly ComboBoxEditor mInterval = new ComboBoxEditor { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill, FlatStyle = FlatStyle.Flat };
        private BarInterval mValue = new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d);

        public IntervalEditor()
        {
            foreach (ChartInterval interval in Enum.GetValues(typeof(ChartInterval)))
                mInterval.Items.Add(interval);
            mPanel.Controls.Add(mInterval);
            mPanel.Controls.Add(mPeriod);
            mPanel.Period = mPeriod;
            mPanel.Units = mInterval;
            mInterval.CommitEditor += (s, e) => CommitEditor?.Invoke(this, EventArgs.Empty);
            mInterval.CancelEditor += (s, e) => CancelEditor?.Invoke(this, EventArgs.Empty);
            mPeriod.KeyDown += OnKeyDown;
            SetEditorValue(mValue);
        }

        public event EventHandler EditorValueChanged;
        public event EventHandler CommitEditor;
        public event EventHandler CancelEditor;

        private void OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyData == Keys.Enter)
                CommitEditor?.Invoke(this, EventArgs.Empty);
            else if (e.KeyData == Keys.Escape)
                CancelEditor?.Invoke(this, EventArgs.Empty);
        }

        public Control Control { get { return mPanel; } }

        public object GetEditorValue()
        {
            // The period's typed text is parsed here: Mono's NumericUpDown parses its text into
            // Value only after a change it counts as the user's, and a parse that leaves the text
            // as it was makes it count the next change as its own, so the period typed after a
            // typed one would be lost. Out of range is clamped, as Mono does (a typed 0 gives 1).
            decimal typed;
            if (decimal.TryParse(mPeriod.Text, out typed))
                mPeriod.Value = Math.Max(mPeriod.Minimum, Math.Min(mPeriod.Maximum, typed));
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

        /// <summary>
        /// The editor's control: the period box takes the focus the grid gives it, so that moving
        /// between the period and the unit does not end the edit (the grid ends it when the
        /// control loses the focus), and the open unit list counts as inside the editor (a click
        /// outside it ends the edit too).
        /// </summary>
        private class EditorPanel : Panel, IComboStyleEditor
        {
            internal NumericUpDown Period;
            internal ComboBoxEditor Units;

            protected override void OnGotFocus(EventArgs e)
            {
                base.OnGotFocus(e);
                Period.Focus();
            }

            public Rectangle DropDownRect
            {
                get { return Units.DropDownRect; }
            }
        }
    }
}
