/*
 * Chart styles with display text; every style except Bar needs UserRole.Standard. BarChart shares
 * Bar's value, so the two names compare equal and denote one member.
 */
using System.ComponentModel;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart
{
    public enum ChartType
    {
        #region Values

        [Description("Bar")] Bar,

        [Description("Heiken Ashi")] [RequiresRole(UserRole.Standard)] HeikenAshi,

        [Description("Three Line Break")] [RequiresRole(UserRole.Standard)] ThreeLineBreak,

        [Description("Renko")] [RequiresRole(UserRole.Standard)] Renko,

        [Description("Point and Figure")] [RequiresRole(UserRole.Standard)]
        PointAndFigure,

        // the name the study factory uses for the plain bar chart
        BarChart = Bar,

        #endregion
    }
}
