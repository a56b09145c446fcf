/*
 * A borderless pop-up that lists every summary arrangement by its description. SetValue stores the
 * host's value and, if it is an arrangement, selects it. A click on a selected item stores that
 * item, marks the result Accepted, raises ValueUpdated and closes the form. Escape closes it with
 * the result still Cancel. GetValue returns the clicked item, or else whatever SetValue stored.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Chart.Configuration.GridEditors
{
    /// <summary>
    /// The pop-up of the summary arrangement editor: the arrangements as a list; a click picks
    /// one and closes the pop-up, Escape closes it unchanged.
    /// </summary>
    internal class SummaryArrangmentPopupForm : Form, IPopupEditorForm
    {
        private readonly ListBox mList = new ListBox { Dock = DockStyle.Fill, BorderStyle = BorderStyle.FixedSingle, IntegralHeight = true };
        private object mValue;

        public SummaryArrangmentPopupForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            // Lets the form's OnKeyDown see Escape even while the list has the focus.
            KeyPreview = true;
            foreach (SummaryArrangement a in Enum.GetValues(typeof(SummaryArrangement)))
                mList.Items.Add(a);
            mList.Format += (s, e) => e.Value = ((SummaryArrangement)e.ListItem).GetEnumValueDescription();
            mList.FormattingEnabled = true;
            mList.Click += (s, e) =>
            {
                // A click that leaves nothing selected neither accepts nor closes.
                if (mList.SelectedItem == null) return;
                mValue = mList.SelectedItem;
                PopupResult = PopupResult.Accepted;
                ValueUpdated?.Invoke(this, EventArgs.Empty);
                Close();
            };
            Controls.Add(mList);
            // The height fits every item plus 4 px; for example, ItemHeight 13 and 4 items give
            // 56.
            ClientSize = new Size(180, mList.ItemHeight * mList.Items.Count + 4);
        }

        /// <summary>
        /// Stays Cancel unless a click accepts; Escape does not change it.
        /// </summary>
        public PopupResult PopupResult { get; private set; } = PopupResult.Cancel;

        public event EventHandler ValueUpdated;

        public object GetValue()
        {
            return mValue;
        }

        public void SetValue(object val)
        {
            mValue = val;
            // Any other value is still stored and returned by GetValue, but nothing is selected.
            if (val is SummaryArrangement)
                mList.SelectedItem = val;
        }

        public bool ContainsExPoint(Point pt)
        {
            // Returns false for every point.
            return false;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Escape)
                Close();
        }
    }
}
