/*
 * Text alignment, each value the OR of one horizontal and one vertical TextAlign bit.
 */
namespace DALLEDEX.T4Chart.TextRendering {
    using System.Drawing.Design;
    using System.Windows.Forms;
    using System.Xml.Serialization;
    using DALLEDEX.T4Grid.Configuration;

    /// <summary>
    /// Example: CenterBottom = 1|64 = 65 and LeftMiddle = 2|16 = 18. Because horizontal bits
    /// (1,2,4,8) and vertical bits (16,32,64) never overlap, every combination is unique, and
    /// masking with 15 or with 112 recovers each axis.
    /// </summary>
    public enum TextAlignment { CenterBottom = TextAlign.Center | TextAlign.Bottom, CenterMiddle = TextAlign.Center | TextAlign.Middle, CenterTop = TextAlign.Center | TextAlign.Top, LeftBottom = TextAlign.Left | TextAlign.Bottom, LeftMiddle = TextAlign.Left | TextAlign.Middle, LeftTop = TextAlign.Left | TextAlign.Top, RightBottom = TextAlign.Right | TextAlign.Bottom, RightMiddle = TextAlign.Right | TextAlign.Middle, RightTop = TextAlign.Right | TextAlign.Top, GeneralBottom = TextAlign.General | TextAlign.Bottom, GeneralMiddle = TextAlign.General | TextAlign.Middle, GeneralTop = TextAlign.General | TextAlign.Top }
}
