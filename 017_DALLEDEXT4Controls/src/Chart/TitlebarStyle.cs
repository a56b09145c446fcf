using System;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Controls.Chart
{
    /// <summary>
    /// A chart's title bar colours taken from a contract's StyleTitlebar (012), in the form the
    /// chart (014) reads them.
    /// </summary>
    [Configurable("Text Display Configurations")]
    public class TitlebarStyle : ITitlebarStyle
    {
        private readonly string mConfigID = Guid.NewGuid().ToString();

        public TitlebarStyle()
        {
        }

        public TitlebarStyle(StyleTitlebar style)
        {
            if (style != null)
            {
                BackColor = style.BackColor;
                FontColor = style.FontColor;
                BorderColor = style.BorderColor;
            }
        }

        [PropertyConfig("Background Color", "Change the background color.")]
        public Color BackColor { get; set; } = Color.Empty;

        [PropertyConfig("Font Color", "Change the font color.")]
        public Color FontColor { get; set; } = Color.Empty;

        [PropertyConfig("Border Color", "Change the border color.")]
        public Color BorderColor { get; set; } = Color.Empty;

        /// <summary>
        /// True only when all three colours are unset.
        /// </summary>
        public bool IsEmpty
        {
            get { return BackColor.IsEmpty && FontColor.IsEmpty && BorderColor.IsEmpty; }
        }

        public string ObjectName
        {
            get { return "Display Style"; }
        }

        public string ObjectId
        {
            get { return mConfigID; }
        }

        public string Category
        {
            get { return "Display Style"; }
        }

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        public override string ToString()
        {
            return "Click to edit...";
        }
    }
}
