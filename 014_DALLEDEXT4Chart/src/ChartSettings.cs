using System.Xml;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Settings shared by every chart of the program: the configuration context the chart
    /// objects are saved and configured in, the user's defaults for studies and drawing objects
    /// (saved with the program's global settings), the user's role and whether beta features
    /// show.
    /// </summary>
    public static partial class ChartSettings
    {
        private static readonly ConfigContext mConfigContext = ConfigContext.Default;

        public static ConfigContext ConfigContext
        {
            get { return mConfigContext; }
        }

        public static UserDefaultsManager DefaultsManager
        {
            get { return mConfigContext.DefaultsManager; }
        }

        /// <summary>
        /// What the user may use: studies, chart types and settings that require a higher role
        /// are left out.
        /// </summary>
        public static UserRole UserRole { get; set; } = UserRole.Standard;

        /// <summary>
        /// Whether studies and settings marked beta are offered.
        /// </summary>
        public static bool IsBeta { get; set; }

        /// <summary>
        /// Reads the user's chart defaults from the program's global settings node.
        /// </summary>
        public static void LoadGlobalSettings(XmlNode node)
        {
            DefaultsManager.LoadUserDefaultSettings(node, mConfigContext);
        }

        /// <summary>
        /// Writes the user's chart defaults into the program's global settings node.
        /// </summary>
        public static void SaveGlobalSettings(XmlNode node)
        {
            DefaultsManager.SaveUserDefaultSettings(node, mConfigContext);
        }
    }

    /// <summary>
    /// The chart window settings the program keeps with its own settings (one instance).
    /// </summary>
    [Configurable("Chart Window Settings")]
    public sealed class ChartWindowSettings
    {
        public static readonly ChartWindowSettings instance = new ChartWindowSettings();

        private ChartWindowSettings()
        {
        }

        public void LoadSettings(XmlNode node)
        {
            ConfigUtil.RestoreConfigSettings(this, node, false, ChartSettings.ConfigContext);
        }

        public void SaveSettings(XmlNode node)
        {
            ConfigUtil.SaveConfigSettings(this, node, false, false, ChartSettings.ConfigContext, true);
        }
    }
}
