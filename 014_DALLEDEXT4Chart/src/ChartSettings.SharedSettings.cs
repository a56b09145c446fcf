using System;
using DALLEDEX.T4Chart.Scripting;

namespace DALLEDEX.T4Chart
{
    public static partial class ChartSettings
    {
        /// <summary>
        /// Raised when a setting every chart shares changes: a study script is added, changed or
        /// deleted, so the program can save the scripts.
        /// </summary>
        public static event Action SharedSettingsChanged;

        static ChartSettings()
        {
            ScriptRegistry.Instance.ScriptAdded += (s, e) => OnSharedSettingsChanged();
            ScriptRegistry.Instance.ScriptUpdated += (s, e) => OnSharedSettingsChanged();
            ScriptRegistry.Instance.ScriptDeleted += (s, e) => OnSharedSettingsChanged();
            // a Bar Interval (of the bars or of a study) is edited with the chart's interval editor
            mConfigContext.RegisterEditor(typeof(BarInterval), () => new Configuration.GridEditors.IntervalEditor(),
                                          v => v is BarInterval ? ((BarInterval)v).ToString(false) : v.ToString());
        }

        private static void OnSharedSettingsChanged()
        {
            SharedSettingsChanged?.Invoke();
        }
    }
}
