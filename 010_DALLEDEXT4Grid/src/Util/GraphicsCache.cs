/*
 * Hands out pens, brushes, fonts and string formats for drawing, creating each one the first time
 * its key is asked for and returning that same object on later calls. Each kind sits in its own
 * dictionary keyed by the values that define it, and the Create* and style-based methods all go
 * through the Get* methods, so they share entries. Disposables given to Add are kept in a separate
 * list. Dispose releases that list first, then every cached object, and empties all dictionaries,
 * so later requests build new objects while the ones handed out before are no longer valid.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;

namespace DALLEDEX.T4Grid.Util
{
    /// <summary>
    /// Cache of the pens, brushes, fonts and string formats used during one paint, plus any
    /// disposables handed to it. Everything it hands out belongs to the cache: callers must not
    /// dispose them, and they are invalid once the cache is disposed.
    /// </summary>
    public sealed class GraphicsCache : IDisposable
    {
        /// <summary>
        /// Width and dash style are part of the key, so GetPen(c) and GetPen(c, 1f,
        /// DashStyle.Solid) return one pen, while a width-2 pen of the same colour is a separate
        /// entry.
        /// </summary>
        private readonly Dictionary<(Color, float, DashStyle), Pen> mPens = new Dictionary<(Color, float, DashStyle), Pen>();
        /// <summary>
        /// Keys use Color equality, which also compares name and known-colour state, so Color.Red
        /// and Color.FromArgb(255, 0, 0) get separate brushes.
        /// </summary>
        private readonly Dictionary<Color, Brush> mBrushes = new Dictionary<Color, Brush>();
        /// <summary>
        /// The family name is compared case-sensitively by the tuple's default comparer, so "Arial"
        /// and "arial" create two fonts.
        /// </summary>
        private readonly Dictionary<(string, float, FontStyle), Font> mFonts = new Dictionary<(string, float, FontStyle), Font>();
        /// <summary>
        /// The key holds exactly the three settings GetStringFormat varies: horizontal alignment,
        /// line alignment and word wrap.
        /// </summary>
        private readonly Dictionary<(StringAlignment, StringAlignment, bool), StringFormat> mFormats = new Dictionary<(StringAlignment, StringAlignment, bool), StringFormat>();
        private readonly Dictionary<string, StringFormat> mNamedFormats = new Dictionary<string, StringFormat>();
        private readonly List<IDisposable> mDisposeList = new List<IDisposable>();

        public GraphicsCache()
        {
        }

        /// <summary>
        /// The item is disposed together with the cache.
        /// </summary>
        public void Add(IDisposable item)
        {
            // A null item is skipped, so Dispose never meets one.
            if (item != null) mDisposeList.Add(item);
        }

        /// <summary>
        /// Same as Add.
        /// </summary>
        public void AddItem(IDisposable item)
        {
            Add(item);
        }

        public Pen GetPen(Color color)
        {
            return GetPen(color, 1f, DashStyle.Solid);
        }

        public Pen GetPen(Color color, float width)
        {
            return GetPen(color, width, DashStyle.Solid);
        }

        public Pen GetPen(Color color, float width, DashStyle dashstyle)
        {
            var key = (color, width, dashstyle);
            if (!mPens.TryGetValue(key, out Pen pen))
            {
                // The pen is shared by every caller asking for this key, so changing its
                // properties changes it for all of them.
                pen = new Pen(color, width) { DashStyle = dashstyle };
                mPens[key] = pen;
            }
            return pen;
        }

        public Pen CreatePen(Color color) { return GetPen(color); }

        public Pen CreatePen(Color color, int width) { return GetPen(color, width); }

        /// <summary>
        /// Color.FromArgb keeps baseColor's RGB and swaps in alpha; unlike GetAlphaBrush, nothing
        /// clamps alpha here first.
        /// </summary>
        public Pen CreatePen(int alpha, Color baseColor) { return GetPen(Color.FromArgb(alpha, baseColor)); }

        public Pen CreatePen(int alpha, Color baseColor, int width) { return GetPen(Color.FromArgb(alpha, baseColor), width); }

        public Brush GetBrush(Color color)
        {
            if (!mBrushes.TryGetValue(color, out Brush brush))
            {
                brush = new SolidBrush(color);
                mBrushes[color] = brush;
            }
            return brush;
        }

        /// <summary>
        /// A brush of the colour with the given alpha (0-255).
        /// </summary>
        public Brush GetAlphaBrush(Color color, int alpha)
        {
            // Alpha is clamped before use: 300 becomes 255 and -5 becomes 0, keeping the colour's
            // RGB.
            return GetBrush(Color.FromArgb(Math.Max(0, Math.Min(255, alpha)), color));
        }

        public Brush CreateBrush(Color color) { return GetBrush(color); }

        public Brush CreateBrush(int alpha, Color baseColor) { return GetAlphaBrush(baseColor, alpha); }

        public Brush GetForegroundBrush(Style style)
        {
            return GetBrush(style.ForeColor);
        }

        public Brush GetBackgroundBrush(Style style)
        {
            return GetBrush(style.BackColor);
        }

        public Font GetFont(string family, float size, FontStyle fontstyle)
        {
            var key = (family, size, fontstyle);
            if (!mFonts.TryGetValue(key, out Font font))
            {
                font = new Font(family, size, fontstyle);
                mFonts[key] = font;
            }
            return font;
        }

        /// <summary>
        /// The style's font: each of family, size and style comes from the style when the style sets
        /// it, else from basefont.
        /// </summary>
        public Font GetFont(Style style, Font basefont)
        {
            StyleFlags flags = style.StyleFlags;
            // The style's family wins only when its flag is set and the name is non-empty, its
            // size only when flagged and positive (FontSize flagged with size 0 falls back to
            // basefont.Size), its font style whenever flagged.
            string family = (flags & StyleFlags.FontFamily) != StyleFlags.None && !string.IsNullOrEmpty(style.FontFamily)
                ? style.FontFamily : basefont.FontFamily.Name;
            float size = (flags & StyleFlags.FontSize) != StyleFlags.None && style.FontSize > 0
                ? style.FontSize : basefont.Size;
            FontStyle fontstyle = (flags & StyleFlags.FontStyle) != StyleFlags.None ? style.FontStyle : basefont.Style;
            return GetFont(family, size, fontstyle);
        }

        /// <summary>
        /// A string format for the style's alignment and word wrap. General alignment puts text that
        /// reads as a number at the far side, other text at the near side.
        /// </summary>
        public StringFormat GetStringFormat(Style style, string text)
        {
            int flgs = (int)style.TextAlignment;
            StringAlignment align = StringAlignment.Near;
            // Bits are tested in the order 0x2, 0x4, 0x1, 0x8 and the first one set decides, so a
            // value with both 0x2 and 0x4 gives Near; with none set it stays Near. Under 0x8,
            // "12.5" or "1,234" parse as numbers and go Far, while "abc" or null stays Near.
            if ((flgs & 0x2) > 0)
                align = StringAlignment.Near;
            else if ((flgs & 0x4) > 0)
                align = StringAlignment.Far;
            else if ((flgs & 0x1) > 0)
                align = StringAlignment.Center;
            else if ((flgs & 0x8) > 0)
                align = double.TryParse(text, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out double dbl)
                    ? StringAlignment.Far : StringAlignment.Near;

            StringAlignment linealign = StringAlignment.Near;
            // 0x10 is tested before 0x40, so when both are set the lines are centred.
            if ((flgs & 0x10) > 0)
                linealign = StringAlignment.Center;
            else if ((flgs & 0x40) > 0)
                linealign = StringAlignment.Far;

            // The text is not in the key, only the alignment it produced, so number-aligned text
            // and explicitly far-aligned text share one format.
            var key = (align, linealign, style.WordWrap);
            if (!mFormats.TryGetValue(key, out StringFormat format))
            {
                // Each format is a copy of GenericDefault, so changing it leaves the shared
                // default untouched; long text ends in an ellipsis.
                format = new StringFormat(StringFormat.GenericDefault);
                format.Alignment = align;
                format.LineAlignment = linealign;
                format.Trimming = StringTrimming.EllipsisCharacter;
                if (!style.WordWrap)
                    format.FormatFlags |= StringFormatFlags.NoWrap;
                mFormats[key] = format;
            }
            return format;
        }

        /// <summary>
        /// A named copy of basis, made on first use.
        /// </summary>
        public StringFormat GetStringFormat(string name, StringFormat basis)
        {
            // Lookup is by name only: a later call with the same name and a different basis gets
            // the first copy back.
            if (!mNamedFormats.TryGetValue(name, out StringFormat format))
            {
                // The clone belongs to the cache and is disposed with it, while basis stays with
                // the caller.
                format = (StringFormat)basis.Clone();
                mNamedFormats[name] = format;
            }
            return format;
        }

        public void Dispose()
        {
            foreach (var d in mDisposeList)
            {
                // An exception from one item is swallowed so the other items and all cached
                // objects are still disposed.
                try { d.Dispose(); } catch (Exception) { }
            }
            mDisposeList.Clear();
            foreach (var p in mPens.Values) p.Dispose();
            mPens.Clear();
            foreach (var b in mBrushes.Values) b.Dispose();
            mBrushes.Clear();
            foreach (var f in mFonts.Values) f.Dispose();
            mFonts.Clear();
            foreach (var f in mFormats.Values) f.Dispose();
            mFormats.Clear();
            foreach (var f in mNamedFormats.Values) f.Dispose();
            mNamedFormats.Clear();
        }
    }
}
