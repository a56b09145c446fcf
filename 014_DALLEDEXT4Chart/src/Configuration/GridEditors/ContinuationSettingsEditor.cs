/*
 * Shows the continuation type in a drop-down list. The rest of the settings ride along unchanged:
 * SetEditorValue keeps the whole settings object it is given, and GetEditorValue builds a new
 * object from the selected type plus the kept object's other fields.
 */
using System;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Chart.Configuration.GridEditors
{
    /// <summary>
    /// Edits how a continuation chart rolls from one contract to the next (by volume or at
    /// expiration); with allowUndefined the choice can be left blank. The rest of the settings
    /// of the value set are kept.
    /// </summary>
    public class ContinuationSettingsEditor : IGridEditor
    {
        private readonly ComboBox mType = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, FlatStyle = FlatStyle.Flat };
        /// <summary>
        /// The last value set, and the source of every field the list does not edit.
        /// </summary>
        private ContinuationChartProperties.ContinuationSettings mValue = new ContinuationChartProperties.ContinuationSettings();

        public ContinuationSettingsEditor(bool allowUndefined)
        {
            mType.Items.Add(ContinuationType.VolumeBased);
            mType.Items.Add(ContinuationType.ExpirationBased);
            if (allowUndefined)
                mType.Items.Add(ContinuationType.Undefined);
            // Items are shown by their description rather than the enum name.
            mType.Format += (s, e) => e.Value = ((ContinuationType)e.ListItem).GetEnumValueDescription();
            mType.FormattingEnabled = true;
        }

        public Control Control { get { return mType; } }

        public object GetEditorValue()
        {
            var result = new ContinuationChartProperties.ContinuationSettings
            {
                ContinuationType = mType.SelectedItem is ContinuationType ? (ContinuationType)mType.SelectedItem : mValue.ContinuationType,
                RolloverThreshold = mValue.RolloverThreshold,
                ForwardMonths = mValue.ForwardMonths,
                VolumeForwardMonths = mValue.VolumeForwardMonths,
                ContractMonths = mValue.ContractMonths
            };
            return result;
        }

        public void SetEditorValue(object val)
        {
            var settings = val as ContinuationChartProperties.ContinuationSettings;
            // A value that is not a settings object is ignored, so the previous value stays.
            if (settings == null) return;
            mValue = settings;
            // A type missing from the list (Undefined when not allowed) leaves the previous
            // selection, which GetEditorValue then returns.
            if (mType.Items.Contains(settings.ContinuationType))
                mType.SelectedItem = settings.ContinuationType;
        }
    }
}
