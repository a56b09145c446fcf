using System.Drawing;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// How the grid measures and draws text: GDI+ with anti-aliasing (default), GDI, or plain
    /// Graphics.DrawString. The second names are the spellings other parts use.
    /// </summary>
    public enum TextRenderMode
    {
        PerfectMeasureGDIPlus = 0,
        PerfectMeasureGDI = 1,
        Basic = 2,
        GDIPlus = PerfectMeasureGDIPlus,
        ClearTypeGridFit = PerfectMeasureGDIPlus,
        GDI = PerfectMeasureGDI,
        TextRenderer = PerfectMeasureGDI,
        AutomationText = PerfectMeasureGDIPlus,
        Default = PerfectMeasureGDIPlus,
        GDIPlusFit = PerfectMeasureGDIPlus,
        RichText = PerfectMeasureGDIPlus,
        Buffered = PerfectMeasureGDIPlus,
        RegularGDI = PerfectMeasureGDI,
        Antialias = PerfectMeasureGDIPlus,
        Normal = Basic,
        SystemTextRenderer = PerfectMeasureGDI,
        AntiAliasGridFit = PerfectMeasureGDIPlus,
        GDIPlus_ClearTypeGridFit = PerfectMeasureGDIPlus,
        Optimized = PerfectMeasureGDIPlus,
        TextRenderingHintClearTypeGridFit = PerfectMeasureGDIPlus,
        Framework = Basic,
        TextRenderingHintSystemDefault = Basic,
        None = Basic,
    }
}

namespace DALLEDEX.T4Grid.TextRendering
{
    /// <summary>
    /// Measures and draws cell text in one TextRenderMode.
    /// </summary>
    internal interface ITextRenderer
    {
        TextRenderMode TextRenderMode { get; }
        SizeF MeasureString(Graphics g, string s, Font font, StringFormat format);
        SizeF MeasureString(Graphics g, string s, Font font, int width, StringFormat format);
        void DrawString(Graphics g, string s, Font font, Color foreColor, Color backColor, Rectangle layoutRectangle, StringFormat format);
    }
}
