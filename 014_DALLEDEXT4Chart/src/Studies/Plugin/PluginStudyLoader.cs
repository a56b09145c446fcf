/*
 * Builds a MEF composition container from each subfolder of the "Plugins" folder under the
 * configured data path. It then uses that container to list plugin chart studies, to find an
 * export by its metadata UniqueID, and to wrap that export in a generic overlay or indicator
 * Study. Initialize must run first: every other member checks mContainer and logs and returns
 * null, nothing, or does nothing while it is unset. Lookups call GetExports again instead of
 * caching. CreateStudy(id) resolves a definition, then CreateStudy(def) fetches the matching Lazy
 * export through CreatePluginInstance and builds the study by reflection. Errors are mostly logged
 * through Tracing rather than rethrown.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using System.Linq;
using DALLEDEX.Plugin;
using DALLEDEX.Plugin.Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Studies.Definitions;
using IMarket = DALLEDEX.T4Chart.MarketData.IMarket;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    public static class PluginStudyLoader
    {
        /// <summary>
        /// Assigned only by Initialize, and only after every catalog has been added. While it is
        /// null, the other members treat plugins as unavailable.
        /// </summary>
        private static CompositionContainer mContainer;

        static PluginStudyLoader()
        {
            mContainer = null;
        }

        /// <summary>
        /// Only the immediate subfolders of Plugins become catalogs, each as its own
        /// DirectoryCatalog. Assemblies placed directly in Plugins are therefore not scanned. If
        /// the folder is missing and cannot be created, the method returns before any container
        /// exists.
        /// </summary>
        public static void Initialize()
        {
            try
            {
                // GetAppDataPath returns an empty string when DataPath is not configured.
                // Path.Combine("", "Plugins") is then "Plugins", which GetFullPath resolves under
                // the current directory.
                string appDataPath = GetAppDataPath();
                AggregateCatalog aggregateCatalog = new AggregateCatalog();
                // Made absolute here: Directory.Exists reads a relative path against the current
                // directory, but DirectoryCatalog reads it against the application's base folder.
                string pluginPath = Path.GetFullPath(Path.Combine(appDataPath, "Plugins"));
                if (!Directory.Exists(pluginPath))
                {
                    try
                    {
                        Tracing.InfoTrace("PluginStudyLoader.Initialize(), Plugin root directory does not exist. Creating directory: {0}", pluginPath);
                        Directory.CreateDirectory(pluginPath);
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("PluginStudyLoader.Initialize(), Failed to create the plugin root directory. {0}", e);
                        return;
                    }
                }

                // Each plugin is expected to sit in its own folder, for example
                // Plugins\MyIndicator\*.dll, so that one folder's assemblies form one catalog.
                foreach (string indicatorFolder in Directory.EnumerateDirectories(pluginPath))
                {
                    aggregateCatalog.Catalogs.Add(new DirectoryCatalog(indicatorFolder));
                }

                 // If anything above throws, this line is skipped and mContainer keeps its
                 // previous value, which is null on a first call.
                 mContainer = new CompositionContainer(aggregateCatalog);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("PluginStudyLoader.Initialize(), Error initializing composition container. {0}", e);
                return;
            }

            // This block only writes the list of available studies to the log. A failure here is
            // logged and does not undo the container built above.
            try
            {
                List<string> availableStudies = new List<string>();
                // Reading Metadata on a MEF Lazy export does not create the plugin object, so
                // listing studies does not instantiate plugins.
                foreach (Lazy<IChartStudy, IChartStudyMetadata> study in mContainer.GetExports<IChartStudy, IChartStudyMetadata>())
                {
                    availableStudies.Add(string.Format("   {0}", new PluginStudyDefinition(study.Metadata)));
                }

                Tracing.InfoTrace("PluginStudyLoader.Initialize(), The following plugin studies are available:\r\n{0}",
                    string.Join("\r\n", availableStudies));
            }
            catch (CompositionException e)
            {
                Tracing.ErrorTrace("PluginStudyLoader.Initialize(), Error retrieving exports: {0}", e);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("PluginStudyLoader.Initialize(), Error retrieving exports: {0}", e);
            }
        }

        /// <summary>
        /// The method is an iterator, so its body, including the null check, runs only when the
        /// caller enumerates it, and it queries the container again on each enumeration.
        /// </summary>
        internal static IEnumerable<PluginStudyDefinition> PluginStudies
        {
            get
            {
                if (mContainer == null)
                {
                    Tracing.ErrorTrace("PluginStudyLoader.PluginStudies_Get(), Composition container not initialized.");
                    yield break;
                }

                // Exports are copied into a list inside the try block because C# does not allow
                // yield return inside a try that has a catch clause. A CompositionException
                // therefore ends the sequence empty.
                List<Lazy<IChartStudy, IChartStudyMetadata>> studies = new List<Lazy<IChartStudy, IChartStudyMetadata>>();
                try
                {
                    // Burn the lazy instantiation here so we can gather information about the study
                    studies.AddRange(mContainer.GetExports<IChartStudy, IChartStudyMetadata>());
                }
                catch (CompositionException e)
                {
                    Tracing.ErrorTrace("PluginStudyLoader.PluginStudies_Get(), Error retrieving exports: {0}",e);
                    yield break;
                }

                foreach (Lazy<IChartStudy, IChartStudyMetadata> study in studies)
                {
                    yield return new PluginStudyDefinition(study.Metadata);
                }
            }
        }

        /// <summary>
        /// Returns the first export whose metadata UniqueID equals metaData.UniqueID. It returns
        /// null when the container is unset, when nothing matches, or when GetExports fails,
        /// because the list is then left empty. The plugin object is created only when the caller
        /// reads Value. metaData must not be null.
        /// </summary>
        internal static Lazy<IChartStudy, IChartStudyMetadata> CreatePluginInstance(IChartStudyMetadata metaData)
        {
            if (mContainer == null)
            {
                Tracing.ErrorTrace("PluginStudyLoader.CreatePluginInstance(), Composition container not initialized.");
                return null;
            }

            List<Lazy<IChartStudy, IChartStudyMetadata>> studies = new List<Lazy<IChartStudy, IChartStudyMetadata>>();
            try
            {
                // Burn the lazy instantiation here so we can gather information about the study
                studies.AddRange(mContainer.GetExports<IChartStudy, IChartStudyMetadata>());
            }
            catch (CompositionException e)
            {
                Tracing.ErrorTrace("PluginStudyLoader.CreatePluginInstance(), Error retrieving exports: {0}", e);
            }

            // The comparison uses string equality, so IDs must match exactly, including case.
            return studies.FirstOrDefault(x => x.Metadata.UniqueID == metaData.UniqueID);
        }

        /// <summary>
        /// Hands an export back to the container so the container can release what it created for
        /// it. The call does nothing before Initialize has run.
        /// </summary>
        internal static void ReleasePluginInstance(Lazy<IChartStudy, IChartStudyMetadata> pluginInstance)
        {
            if (mContainer != null)
            {
                mContainer.ReleaseExport(pluginInstance);
            }
        }
       
        /// <summary>
        /// Finds the first export whose UniqueID equals id and builds a PluginStudyDefinition from
        /// its metadata, then delegates to the definition overload. A missing ID and a failed
        /// export query both end in the "Unable to locate" log entry and a null result.
        /// </summary>
        internal static Study CreateStudy(string id, ChartPanel panel, BarInterval barInterval, IMarket market)
        {
            if (mContainer == null)
            {
                Tracing.ErrorTrace("PluginStudyLoader.CreateStudy(), Composition container not initialized.");
                return null;
            }

            PluginStudyDefinition def = null;
            try
            {
                // The loop stops at the first match, so if two plugins share a UniqueID only the
                // first one returned by the container is used.
                foreach (Lazy<IChartStudy, IChartStudyMetadata> study in mContainer.GetExports<IChartStudy, IChartStudyMetadata>())
                {
                    if (study.Metadata.UniqueID == id)
                    {
                        def = new PluginStudyDefinition(study.Metadata);
                        break;
                    }
                }
            }
            catch (CompositionException e)
            {
                Tracing.ErrorTrace("PluginStudyLoader.CreateStudy(), Error retrieving exports: {0}", e);
            }
            if(def != null)
                return CreateStudy(def, panel, barInterval, market);

            Tracing.ErrorTrace("PluginStudyLoader.CreateStudy(), Unable to locate a plugin study with id: {0}", id);
            return null;
        }

        /// <summary>
        /// Creates the plugin through CreatePluginInstance, which queries the exports again, then
        /// constructs a generic Study around it. Overlay definitions become
        /// PluginOverlayStudy&lt;T&gt; and all other study types become
        /// PluginIndicatorStudy&lt;T&gt;. Any exception, including one thrown by a plugin
        /// constructor or a study constructor, is logged, and null is returned.
        /// </summary>
        internal static Study CreateStudy(PluginStudyDefinition def, ChartPanel panel, BarInterval barInterval, IMarket market)
        {
            if (mContainer == null)
            {
                Tracing.ErrorTrace("PluginStudyLoader.CreateStudy(), Composition container not initialized.");
                return null;
            }

            Study study = null;

            try
            {
                // Null here means no export with this definition's UniqueID was found.
                Lazy<IChartStudy, IChartStudyMetadata> pluginInstance = CreatePluginInstance(def.Metadata);
                if (pluginInstance != null)
                {
                    if (def.StudyType == StudyType.Overlay)
                    {
                        // T comes from the first generic argument of the plugin class's direct
                        // base type. For a plugin declared as MyStudy : SomeBase<Bar>, dataType is
                        // Bar and the study becomes PluginOverlayStudy<Bar>. A non-generic base
                        // type makes the index throw, and the catch below then returns null.
                        // Reading Value here creates the plugin object.
                        Type dataType = pluginInstance.Value.GetType().BaseType.GenericTypeArguments[0];

                        Type studyType = typeof(PluginOverlayStudy<>).MakeGenericType(dataType);
                        // Activator picks the constructor that fits these six arguments at run
                        // time. The fourth argument, the study ID, is passed as an empty string,
                        // and the Lazy export itself is passed last.
                        object[] args = new object[6] { panel, barInterval, market, string.Empty, def.Metadata.Mnemonic, pluginInstance };
                        study = Activator.CreateInstance(studyType, args) as Study;
                    }
                    else
                    {
                        Type dataType = pluginInstance.Value.GetType().BaseType.GenericTypeArguments[0];

                        Type studyType = typeof(PluginIndicatorStudy<>).MakeGenericType(dataType);
                        object[] args = new object[6] { panel, barInterval, market, string.Empty, def.Metadata.Mnemonic, pluginInstance };
                        study = Activator.CreateInstance(studyType, args) as Study;
                    }
                }
                else
                {
                    Tracing.ErrorTrace("PluginStudyLoader.CreateStudy(), Unable to instantiate plugin: {0} {1}", def.StudyID, def.StudyName);
                }
            }
            catch (Exception e)
            {
                // A null result from here leaves the caller to decide how to handle a study that
                // could not be created.
                Tracing.ErrorTrace("TradeChart.LoadChartSettings(), Error creating plugin study from definition: {0}, Error: {1} ",def,e);
            }
            return study;
        }

        /// <summary>
        /// Expands tokens in the DataPath app setting. For example,
        /// "%CommonApplicationData%\Chart\%ServerType%" with ServerType "Live" becomes
        /// "C:\ProgramData\Chart\Live" on a typical Windows install.
        /// </summary>
        internal static string GetAppDataPath()
        {
            string dataPath = System.Configuration.ConfigurationManager.AppSettings["DataPath"];
            if (dataPath != null) {
                // The trailing backslash is trimmed from each special folder because the setting
                // is expected to add its own separator after the token, which avoids a doubled
                // backslash.
                dataPath = dataPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd('\\'));
                dataPath = dataPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd('\\'));
                dataPath = dataPath.Replace("%ServerType%", System.Configuration.ConfigurationManager.AppSettings["ServerType"].Trim());
            }
            else
            {
                // An empty string is returned so that callers can still combine paths; Initialize
                // then falls back to a Plugins folder relative to the current directory.
                Tracing.ErrorTrace("PluginStudyLoader.GetAppDataPath(), Error, no 'DataPath' set in the App.config file.");
                dataPath = "";
            }
            return dataPath;
        }
    }
}
