/*
 * Exposes plugin study definitions through one static PluginLoader<IStudyDefinition> that is
 * created when the type initializes; PluginStudies returns that loader's PlugIns array on each
 * read.
 */
using System.ComponentModel.Composition;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Studies.Definitions;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    internal class PluginStudyLoader
    {
        private readonly static PluginLoader<IStudyDefinition> Loader = new PluginLoader<IStudyDefinition>();

        internal static IStudyDefinition[] PluginStudies
        {
            get
            {
                return Loader.PlugIns;
            }
        }
    }
}
