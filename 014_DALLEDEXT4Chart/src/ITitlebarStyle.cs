/*
 * A configurable titlebar style: settable back, font and border colors plus a read-only IsEmpty
 * flag.
 */
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
    public interface ITitlebarStyle : IConfigurable
    {
        #region Properties

        Color BackColor { get; set; }
        Color FontColor { get; set; }
        Color BorderColor { get; set; }
        bool IsEmpty { get; }

        #endregion
    }
}
