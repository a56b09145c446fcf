/*
 * Adapts plugin-supplied chart study metadata to the IStudyDefinition shape, so plugin studies can
 * be listed beside built-in and scripted ones; every property reads through to the wrapped
 * metadata on each call.
 */
using DALLEDEX.Plugin.Chart;
using DALLEDEX.T4Grid.Configuration;
namespace DALLEDEX.T4Chart.Studies.Definitions {
    public class PluginStudyDefinition : IStudyDefinition {
        public string StudyID { get { return Metadata.UniqueID; } }
        public int GroupID { get { return (int)Metadata.Category; } }
        public string GroupName { get { return Metadata.Category.GetEnumValueDescription(); } }
        public string StudyName { get { return Metadata.Name; } }
        public string StudyDescription { get { return Metadata.Description; } }
        /// <summary>
        /// Only the PivotPoints category draws over the price panel; every other plugin category
        /// gets its own window.
        /// </summary>
        public StudyType StudyType { get { return Metadata.Category == DALLEDEX.Plugin.Chart.StudyCategory.PivotPoints ? StudyType.Overlay : StudyType.Window; } }
        public bool BuiltIn { get { return false; } }
        public UserRole UserRole { get { return UserRole.Standard; } }
        public IChartStudyMetadata Metadata { get; }
        public PluginStudyDefinition(IChartStudyMetadata metaData) {
            Metadata = metaData;
        }
        public override string ToString() {
            return $"[{Metadata.UniqueID} / {Metadata.Category}]({Metadata.Mnemonic}) {Metadata.Name}";
        }
    }
}
