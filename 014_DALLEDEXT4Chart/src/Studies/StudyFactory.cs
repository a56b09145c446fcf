/*
 * Creates built-in studies by scanning the executing assembly for Study subclasses that carry
 * exactly one StudyAttribute. These are keyed by StudyID and filtered by comparing each type's
 * RequiresRoleAttribute with the caller's UserRole. Each CreateStudy variant rebuilds that map
 * through GetStudyTypes, instantiates the chosen type with Activator, and then applies configured
 * defaults through ChartSettings.DefaultsManager. GetAvailableStudies and GetStudyDefinition turn
 * the same attributes into StudyDefinition objects, and the available list is extended with
 * PluginStudyLoader.PluginStudies. Piggyback studies are built on a parent that implements
 * IDataProvider, and the IDs a study accepts come from its SupportsPiggybackAttribute.
 */
using System;
using System.Configuration;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Reflection;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Studies.Definitions;

namespace DALLEDEX.T4Chart.Studies
{
    internal class StudyFactory {
        // Creates a new instance of a study from the identifier.
        public static Study CreateStudy(string name, string studyid, ChartPanel panel, BarInterval interval, IMarket market, UserRole role) {
            Study study = null;

            // The map is rebuilt by reflection on every call and holds only the studies the role
            // permits. An unknown or role-restricted name leaves study null and returns null.
            Dictionary<string,Type> studies = StudyFactory.GetStudyTypes(role);

            Assembly me = Assembly.GetExecutingAssembly();

            // "Full STO" is an alias that creates the study registered under the ID "STO".
            if (name == "Full STO") {
                name = "STO";
            }

            if (studies.ContainsKey(name)) {
                Type study_type = studies[name];

                object [] args = new object[0];

                // The args array serves only as a marker of which constructor shape was found. A
                // public five-parameter constructor wins and ends the scan; otherwise a
                // four-parameter one sets length 5. For example, a type with both a 4- and a
                // 5-parameter constructor always gets the five-argument call, with an empty string
                // as the fifth argument.
                ConstructorInfo[] ctorinfo = study_type.GetConstructors(BindingFlags.Instance|BindingFlags.Public);
                for(int j=0;j<ctorinfo.Length;++j)
                {
                    if (ctorinfo[j].GetParameters().Length == 5) {
                        args = new object[6];
                        break;
                    }
                    else if (ctorinfo[j].GetParameters().Length == 4) {
                        args = new object[5];
                    }
                }
                // Activator matches the constructor by the runtime types of these arguments, not
                // by the parameter count checked above. If neither count was found, the study
                // stays null and only an error is logged.
                if (args.Length == 6) {
                    study = Activator.CreateInstance(study_type,new object[]{panel,interval,market,studyid, string.Empty}) as Study;
                }
                else if (args.Length == 5) {
                    study = Activator.CreateInstance(study_type,new object[]{panel,interval,market,studyid}) as Study;
                } else {
                    Tracing.ErrorTrace("StudyFactory.CreateStudy(), Name: {0}, StudyID: {1}, Unable to create study because an appropriate constructor was not found.",name,studyid);
                }
            }

            // Without a panel, only the bar-chart default filter is used. With a panel, defaults
            // are filtered by the chart's display theme and by the chart type of its bar interval.
            if (study != null) {
				// Now set defaults.
				MultiDefaultValueFilter mf = new MultiDefaultValueFilter(
					panel == null ?
					new DALLEDEX.T4Grid.Configuration.IDefaultValueFilter[] { new ChartTypeDefaultValueFilter(ChartType.BarChart) } :
					new DALLEDEX.T4Grid.Configuration.IDefaultValueFilter[] {
					                                                	new DALLEDEX.T4Grid.Configuration.DisplayThemeDefaultValueFilter(panel.Chart.ChartProperties.DisplayTheme),
					                                                	new ChartTypeDefaultValueFilter(panel == null ? ChartType.BarChart : panel.Chart.BarInterval.ChartType)
					                                                });
				
				ChartSettings.DefaultsManager.SetObjectDefaults(study,mf);
            }

            return study;
        }

        /// <summary>
        /// This overload builds a study directly on a bar data series through a one-argument
        /// constructor. The constructor is not checked in advance, so a type without a constructor
        /// accepting the series makes Activator throw to the caller.
        /// </summary>
        public static Study CreateStudy(string id, BarDataSeries series, UserRole role) {
            Study study = null;

            Dictionary<string,Type> studies = StudyFactory.GetStudyTypes(role);

            Assembly me = Assembly.GetExecutingAssembly();

            if (id == "Full STO") {
                id = "STO";
            }

            if (studies.ContainsKey(id)) {
                Type study_type = studies[id];
                // A null series still reaches Activator; the study's own constructor decides what
                // that means.
                study = Activator.CreateInstance(study_type,new object[]{series}) as Study;
            }

            if (study != null) {
                // Now set defaults.
                ChartSettings.DefaultsManager.SetObjectDefaults(study);
            }

            return study;
        }

        /// <summary>
        /// The checks run in order: null parent, then a parent that is not an IDataProvider, then a
        /// role other than Standard. Each failure logs and returns null before any reflection is
        /// done.
        /// </summary>
        public static Study CreatePiggybackStudy(string id, IStudy parentstudy, UserRole role) {

            if (parentstudy == null) {
                Tracing.ErrorTrace("Study.CreatePiggybackStudy(), Attempted to create piggyback study on top of a non-existent study.");
                return null;
            }

            if (!(parentstudy is IDataProvider)) {
                Tracing.ErrorTrace("Study.CreatePiggybackStudy(), Attempted to create piggyback study on a {0} study which is not an IDataProvider.", parentstudy.GetType().Name);
                return null;
            }

            // Piggyback studies are only available in the standard role.
            if (role != UserRole.Standard) {
                Tracing.ErrorTrace("Study.CreatePiggybackStudy(), Piggyback studies are not available in current user charting role.");
                return null;
            }

            Study study = null;

            Dictionary<string,Type> studies = StudyFactory.GetStudyTypes(role);

            Assembly me = Assembly.GetExecutingAssembly();

            if (studies.ContainsKey(id)) {
                Type study_type = studies[id];
                // The parent study is the only constructor argument, so piggyback types must
                // expose a constructor that accepts it.
                study = Activator.CreateInstance(study_type,new object[]{parentstudy}) as Study;
            }

            if (study != null) {
                // Now set defaults.
                ChartSettings.DefaultsManager.SetObjectDefaults(study);
            }

            return study;
        }

        /// <summary>
        /// Only types with exactly one StudyAttribute declared directly on the class count, because
        /// inherited attributes are not read. A type without RequiresRoleAttribute falls back to
        /// RequiresRoleAttribute.Default. When two types share a StudyID, the first in GetTypes
        /// order is kept and the later one is only logged.
        /// </summary>
        private static Dictionary<string,Type> GetStudyTypes(UserRole role) {

            Dictionary<string,Type> studies = new Dictionary<string,Type>();

            Assembly me = Assembly.GetExecutingAssembly();

            foreach (Type t in me.GetTypes()) {
                if (t.IsSubclassOf(typeof(Study))) {
                    object[] att = t.GetCustomAttributes(typeof(StudyAttribute),false);
                    if (att.Length == 1) {
                        StudyAttribute att2 = att[0] as StudyAttribute;

                        RequiresRoleAttribute requiredrole = RequiresRoleAttribute.Default;
                        object[] att3 = t.GetCustomAttributes(typeof(RequiresRoleAttribute), false);
                        if (att3.Length == 1) {
                            requiredrole = att3[0] as RequiresRoleAttribute;
                        }
                        // The comparison uses the enum's ordering, so a caller's role must be at
                        // least the required role for the type to be included.
                        if (role < requiredrole.UserRole) {
                            // Don't include studies who's role requirement isn't satisfied by the passed in role.
                            continue;
                        }

                        if (!studies.ContainsKey(att2.StudyID)) {
                            studies.Add(att2.StudyID, t);
                        }
                        else {
                            Tracing.ErrorTrace("Study.GetStudyType(), A study with ID '{0}' already exists in the collection. All StudyID's must be unique. Conflict came from class: [{1}]", att2.StudyID, t.Name);
                        }
                    }
                }
            }

            return studies;
        }

        // Gets a collection of all studies, and attached study definition values.
        public static IEnumerable<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition> GetAvailableStudies() {
            return GetAvailableStudies(null);
        }

        /// <summary>
        /// Lists studies whose StudyAttribute has a non-negative GroupID, has Enabled set, and is
        /// not a piggyback study; an optional filter can reject types first. The role attribute is
        /// only copied into each definition, so no role filtering happens here. The last
        /// StudyDefinition argument is true when the type implements IDataProvider.
        /// </summary>
        public static IEnumerable<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition> GetAvailableStudies(DALLEDEX.T4Chart.Studies.Filter.IStudyFilter filter)
        {
            List<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition> results = new List<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition>();

            Assembly me = Assembly.GetExecutingAssembly();

            foreach (Type t in me.GetTypes()) {
                if (t.IsSubclassOf(typeof(Study)))
                {
                    object[] att = t.GetCustomAttributes(typeof(StudyAttribute),false);
                    if (att.Length == 1)
                    {
                        StudyAttribute att2 = att[0] as StudyAttribute;

                        // Perform filtering.
                        if (filter != null && !filter.IsSupported(t)) {
                            continue;
                        }

                        RequiresRoleAttribute att3 = RequiresRoleAttribute.Default;
                        object[] att4 = t.GetCustomAttributes(typeof(RequiresRoleAttribute), false);
                        if (att4.Length == 1) {
                            att3 = att4[0] as RequiresRoleAttribute;
                        }

                        if (att2.GroupID >= 0 && att2.Enabled && att2.IsPiggybackStudy == false) {
                            StudyDefinition def = new StudyDefinition(att2, att3, t.FullName, t.Assembly.GetName().Name, t.GetInterface(typeof(IDataProvider).FullName) == null ? false : true);

                            results.Add((DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition)def);
                        }
                    }
                }
            }

            // Plugin definitions are appended after all built-in ones and are not passed through
            // the filter.
            results.AddRange(DALLEDEX.T4Chart.Studies.Plugin.PluginStudyLoader.PluginStudies);

            return results;
        }

        /// <summary>
        /// Returns the definition for the first type whose StudyID matches and that is enabled with
        /// a non-negative GroupID. Unlike GetAvailableStudies, piggyback studies are included, and
        /// no role or filter check is made. Plugin studies are not searched, so an ID that only a
        /// plugin uses gives null.
        /// </summary>
        public static DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition GetStudyDefinition(string studyid)
        {
            Assembly me = Assembly.GetExecutingAssembly();

            foreach (Type t in me.GetTypes()) {
                if (t.IsSubclassOf(typeof(Study))) {
                    object[] att = t.GetCustomAttributes(typeof(StudyAttribute),false);
                    if (att.Length == 1) {
                        StudyAttribute att2 = att[0] as StudyAttribute;

                        if (att2.StudyID == studyid) {
                            // Found our study.
                            RequiresRoleAttribute att3 = RequiresRoleAttribute.Default;
                            object[] att4 = t.GetCustomAttributes(typeof(RequiresRoleAttribute), false);
                            if (att4.Length == 1) {
                                att3 = att4[0] as RequiresRoleAttribute;
                            }

                            // A matching type that is disabled or has a negative GroupID does not
                            // end the search. The scan continues and returns null if no other type
                            // qualifies.
                            if (att2.GroupID >= 0 && att2.Enabled ) {

                                StudyDefinition def = new StudyDefinition(att2, att3, t.FullName, t.Assembly.GetName().Name, t.GetInterface(typeof(IDataProvider).FullName) == null ? false : true);

                                return def;
                            }
                        }
                    }
                }
            }
            // no match
            return null;
        }

        /// <summary>
        /// Resolves the piggyback study IDs that the given study's class declares through
        /// SupportsPiggybackAttribute into definitions. A null study, or a class without the
        /// attribute, yields an empty list. IDs that GetStudyDefinition cannot resolve are logged
        /// as warnings and skipped.
        /// </summary>
        public static List<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition> GetSupportedPiggybackStudies(DALLEDEX.T4Chart.Studies.IStudy study)
        {
            List<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition> result = new List<DALLEDEX.T4Chart.Studies.Definitions.IStudyDefinition>();

            if (study != null) {

                // Only attributes declared directly on the study's own class are read, and
                // AllowMultiple=false permits at most one per class, so the list holds zero or one
                // entry.
                object [] attArray = study.GetType().GetCustomAttributes(typeof(SupportsPiggybackAttribute),false);
                for(int j=0;j<attArray.Length;++j) {
                    SupportsPiggybackAttribute spa = attArray[j] as SupportsPiggybackAttribute;
                    Studies.Definitions.IStudyDefinition sdef = StudyFactory.GetStudyDefinition(spa.PiggybackStudyID);
                    if (sdef != null) {
                        result.Add(sdef);
                    }
                    else {
                        Tracing.WarnTrace("Study.GetSupportedPiggybackStudies(), Could not load study definition for piggyback study id: {0}",spa.PiggybackStudyID);
                    }
                }
            }

            return result;
        }
    }
}
