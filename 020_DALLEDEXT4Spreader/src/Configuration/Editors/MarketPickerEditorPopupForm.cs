/*
 * Borderless pop-up list for picking a leg's market. SetValue fills it with a no-market entry for
 * the value's exchange and contract, then adds one entry per market the host has for that
 * contract, and selects the current value. A click or Enter runs Accept, which stores the selected
 * entry, raises ValueUpdated and closes as Accepted. Escape closes as Cancel and leaves the value
 * alone. The editor reads PopupResult and GetValue once the form has closed.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Spreader.Configuration.Editors
{
    /// <summary>
    /// The pop-up of the MarketPickerEditor: the markets of the leg's contract, and "No Market"
    /// for a leg that is not fixed to one market. A click or Enter takes the market, Escape
    /// keeps the old value.
    /// </summary>
    internal class MarketPickerEditorPopupForm : Form, IPopupEditorForm
    {
        private readonly ListBox mList;
        private MarketPickerEditor.MarketPickerValue mValue = MarketPickerEditor.MarketPickerValue.Empty;
        /// <summary>
        /// Starts as Cancel, so a close by any path other than Accept reports Cancel.
        /// </summary>
        private PopupResult mResult = PopupResult.Cancel;

        public event EventHandler ValueUpdated;

        public MarketPickerEditorPopupForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            // KeyPreview lets the form's KeyDown see Escape and Enter before the list box handles
            // them.
            KeyPreview = true;
            Size = new Size(260, 200);
            mList = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false, BorderStyle = BorderStyle.FixedSingle };
            mList.Click += (s, e) => Accept();
            Controls.Add(mList);
            KeyDown += MarketPickerEditorPopupForm_KeyDown;
        }

        public PopupResult PopupResult { get { return mResult; } }

        public object GetValue()
        {
            return mValue;
        }

        public void SetValue(object val)
        {
            mValue = val as MarketPickerEditor.MarketPickerValue ?? MarketPickerEditor.MarketPickerValue.Empty;
            mList.BeginUpdate();
            try
            {
                mList.Items.Clear();
                // Added first, with an empty market id, as the No Market entry; null ids become
                // empty strings.
                mList.Items.Add(new MarketPickerEditor.MarketPickerValue(mValue.ExchangeID ?? "", mValue.ContractID ?? "", ""));
                // With no host or no contract found, the list holds only the no-market entry. The
                // cast to object compares references, so any overloaded == on Contract is not
                // used.
                APIPlus.Contract contract = Spreader.Host == null ? null : Spreader.Host.MarketData.GetContract(mValue.ExchangeID, mValue.ContractID);
                if ((object)contract != null)
                {
                    foreach (APIPlus.Market market in contract.Markets)
                        mList.Items.Add(new MarketPickerEditor.MarketPickerValue(mValue.ExchangeID, mValue.ContractID, market.MarketID));
                }
                // Selects the current value only if the list holds an entry equal to it.
                mList.SelectedItem = mValue;
            }
            finally
            {
                mList.EndUpdate();
            }
        }

        public bool ContainsExPoint(Point pt)
        {
            return false;
        }

        private void Accept()
        {
            MarketPickerEditor.MarketPickerValue selected = mList.SelectedItem as MarketPickerEditor.MarketPickerValue;
            // With nothing selected the value is kept, but the result is still Accepted.
            if (selected != null)
            {
                mValue = selected;
                if (ValueUpdated != null)
                    ValueUpdated(this, EventArgs.Empty);
            }
            mResult = PopupResult.Accepted;
            Close();
        }

        private void MarketPickerEditorPopupForm_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Escape)
            {
                mResult = PopupResult.Cancel;
                Close();
            }
            else if (e.KeyCode == Keys.Enter)
            {
                Accept();
            }
        }
    }
}
