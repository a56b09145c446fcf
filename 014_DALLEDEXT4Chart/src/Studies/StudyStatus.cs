/*
 * Study lifecycle states and update request kinds.
 */
namespace DALLEDEX.T4Chart.Studies {
    using System.Windows.Forms;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Types;
    using T4Chart.Scales;
    using System.Xml.Serialization;
    using T4Chart.UserObjects;
    using T4Chart.DataProvider;
    using T4Chart.ChartData;

    enum StudyStatus {
        Uninitialized,
        Calculating,
        Ready
    }

    /// <summary>
    /// Mirrors IStudy's UpdateStudy and RecomputeStudy split.
    /// </summary>
    enum StudyUpdateType {
        None,
        Update,
        ReCompute
    }
}
