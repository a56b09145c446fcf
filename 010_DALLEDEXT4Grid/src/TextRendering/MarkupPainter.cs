/*
 * Parses a small HTML-like markup once, in the constructor, into a flat list of items (words
 * carrying their style and anchor, line breaks and paragraph breaks), then lays that list out anew
 * on every Meaure or Paint call. Parsing keeps a stack of style states: open tags other than br,
 * ul, ol, li and body push a modified copy of the top state, and an end tag pops back to its
 * match, so each text run is split into words in the style on top. Layout measures words through a
 * PaintArgs that holds the Graphics device context for one call only and wraps them into lines by
 * width. Paint keeps the anchors of the lines it drew, and AnchorAt hit-tests those.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Text;

using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Grid.TextRendering
{
    /// <summary>
    /// One tag of the markup: its name, whether it closes (&lt;/b&gt;) or closes itself
    /// (&lt;br/&gt;), and its attributes.
    /// </summary>
    internal sealed class MarkupTag
    {
        public readonly string Name;
        public readonly bool IsEnd;
        public readonly bool IsEmpty;
        /// <summary>
        /// Kept in source order with duplicates, so GetAttribute returns the first of two
        /// same-named attributes.
        /// </summary>
        public readonly List<Attribute> Attributes = new List<Attribute>();

        public MarkupTag(string name, bool isend, bool isempty)
        {
            // Lower-cased here so ApplyTag can compare names with plain equality; "<B>" and "<b>"
            // are the same tag.
            Name = name.ToLowerInvariant();
            IsEnd = isend;
            IsEmpty = isempty;
        }

        /// <summary>
        /// The attribute of that name (case-insensitive), or Attribute.Empty.
        /// </summary>
        public Attribute GetAttribute(string name)
        {
            foreach (Attribute a in Attributes)
            {
                if (string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
                    return a;
            }
            return Attribute.Empty;
        }

        /// <summary>
        /// Reads a tag from the text between '&lt;' and '&gt;'.
        /// </summary>
        public static MarkupTag Parse(string inner)
        {
            // The '/' checks run before the name is read, so "/ b" gives end tag b and "br /"
            // gives empty tag br.
            string s = inner.Trim();
            bool isend = s.StartsWith("/");
            if (isend) s = s.Substring(1).TrimStart();
            bool isempty = s.EndsWith("/");
            if (isempty) s = s.Substring(0, s.Length - 1).TrimEnd();

            int i = 0;
            while (i < s.Length && !char.IsWhiteSpace(s[i])) i++;
            MarkupTag tag = new MarkupTag(s.Substring(0, i), isend, isempty);

            // Reads name[=value] pairs: `font color="red" size=12 bold` gives color=red, size=12
            // and bold with an empty value.
            while (i < s.Length)
            {
                while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                int nstart = i;
                while (i < s.Length && s[i] != '=' && !char.IsWhiteSpace(s[i])) i++;
                string name = s.Substring(nstart, i - nstart);
                // A stray '=' where a name should start leaves an empty name and ends the loop;
                // the rest of the tag is ignored.
                if (name.Length == 0) break;
                while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                string value = string.Empty;
                if (i < s.Length && s[i] == '=')
                {
                    i++;
                    while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                    // A quoted value runs to the matching quote; with no closing quote it takes
                    // the rest of the tag, and i then passes Length, ending the loop.
                    if (i < s.Length && (s[i] == '"' || s[i] == '\''))
                    {
                        char q = s[i++];
                        int vstart = i;
                        while (i < s.Length && s[i] != q) i++;
                        value = s.Substring(vstart, i - vstart);
                        i++;
                    }
                    else
                    {
                        int vstart = i;
                        while (i < s.Length && !char.IsWhiteSpace(s[i])) i++;
                        value = s.Substring(vstart, i - vstart);
                    }
                }
                // Values are entity-decoded, so title="a &amp; b" stores "a & b".
                tag.Attributes.Add(new Attribute(tag, name, MarkupPainter.DecodeEntities(value)));
            }
            return tag;
        }

        public override string ToString()
        {
            // Shows only the name and slashes, without attributes.
            return string.Format("<{0}{1}{2}>", IsEnd ? "/" : "", Name, IsEmpty ? "/" : "");
        }
    }

    /// <summary>
    /// The drawing context of one markup layout or paint: the device context of a Graphics and the
    /// base font. Font metrics are cached per font. Dispose releases the device context.
    /// </summary>
    internal sealed class PaintArgs : IDisposable
    {
        private readonly Graphics mGraphics;
        private IntPtr mHdc;
        private readonly Dictionary<string, Gdi32.OUTLINETEXTMETRIC> mMetrics = new Dictionary<string, Gdi32.OUTLINETEXTMETRIC>();

        public PaintArgs(Graphics g, Font basefont)
        {
            mGraphics = g;
            BaseFont = basefont;
            // The device context is taken only on Windows and held until Dispose; elsewhere Hdc
            // stays IntPtr.Zero.
            if (User32.IsWindows)
            {
                mHdc = g.GetHdc();
            }
        }

        public Font BaseFont { get; }

        /// <summary>
        /// The Graphics drawn on; used directly (instead of the device context) where there is no gdi32.
        /// </summary>
        public Graphics Graphics
        {
            get { return mGraphics; }
        }

        public IntPtr Hdc
        {
            get { return mHdc; }
        }

        public Gdi32.OUTLINETEXTMETRIC GetFontMetrics(Font font)
        {
            // Keys like "Arial|9|Bold", so fonts with the same family, size and style share one
            // metrics entry for the life of this object, i.e. one layout or paint.
            string key = string.Format("{0}|{1}|{2}", font.FontFamily.Name, font.Size, font.Style);
            if (!mMetrics.TryGetValue(key, out Gdi32.OUTLINETEXTMETRIC otm))
            {
                otm = DrawUtil.GetOutlineMetrics(mHdc, font);
                mMetrics[key] = otm;
            }
            return otm;
        }

        public void Dispose()
        {
            // The Zero check makes Dispose do nothing off Windows and on a second call.
            if (mHdc != IntPtr.Zero)
            {
                mGraphics.ReleaseHdc(mHdc);
                mHdc = IntPtr.Zero;
            }
        }
    }

    /// <summary>
    /// Lays out and paints a small HTML-like markup: b/strong, i/em, u, font (color, size, face),
    /// a (href, id), mark, br, p, div, h1-h3, pre, ul/ol/li and body (bgcolor). Text wraps at the
    /// width given. Anchors painted last are found by AnchorAt.
    /// </summary>
    public sealed class MarkupPainter : IDisposable
    {
        /// <summary>
        /// Each open ul or ol adds this to the indent and each close takes it off, so two nested
        /// lists give 32.
        /// </summary>
        private const int ListIndent = 16;

        /// <summary>
        /// A laid-out item: a word, a line break or a paragraph break; Indent is the list indent
        /// in force.
        /// </summary>
        private sealed class Item
        {
            /// <summary>
            /// Each item sets exactly one of Word, LineBreak or ParagraphBreak; Layout treats any
            /// item without a Word as a break.
            /// </summary>
            public Word Word;
            public bool LineBreak;
            public bool ParagraphBreak;
            public int Indent;
        }

        private readonly Font mFont;
        private readonly Color mBackColor;
        private readonly Color mForeColor;
        private readonly Color mAnchorForeColor;
        private readonly Color mMarkBackColor;
        private readonly List<Item> mItems = new List<Item>();
        /// <summary>
        /// Replaced by each Paint with the anchors of the lines it drew.
        /// </summary>
        private List<Anchor> mAnchors = new List<Anchor>();
        private Color mBodyBgColor = Color.Empty;

        public MarkupPainter(string markup, Font font, Color backColor, Color foreColor, Color anchorForeColor, Color markBackColor)
        {
            mFont = font;
            mBackColor = backColor;
            mForeColor = foreColor;
            mAnchorForeColor = anchorForeColor;
            mMarkBackColor = markBackColor;
            // Null markup is read as empty: no items, so Meaure returns a zero size and Paint
            // draws nothing.
            Parse(markup ?? string.Empty);
        }

        /// <summary>
        /// The bgcolor of the body tag, or Color.Empty when there is none.
        /// </summary>
        public Color BodyBgColor
        {
            get { return mBodyBgColor; }
        }

        #region Parsing

        /// <summary>
        /// The style in force at one point of the parse; TagName records which tag pushed it so an
        /// end tag can find its match on the stack.
        /// </summary>
        private sealed class StyleState
        {
            public Color ForeColor;
            public Color BackColor;
            public string FontFamily;
            public float FontSize;
            public FontStyle FontStyle;
            public string Anchor = string.Empty;
            public string AnchorId = string.Empty;
            public bool Pre;
            public string TagName = string.Empty;

            public StyleState Copy(string tagname)
            {
                // MemberwiseClone gives an independent copy because every field is a value type or
                // an immutable string.
                StyleState s = (StyleState)MemberwiseClone();
                s.TagName = tagname;
                return s;
            }

            public RenderStyle ToStyle(Font basefont)
            {
                RenderStyle style = new RenderStyle(TagName, basefont);
                style.ForeColor = ForeColor;
                style.BackColor = BackColor;
                style.FontFamily = FontFamily;
                style.FontSize = FontSize;
                style.FontStyle = FontStyle;
                return style;
            }
        }

        private void Parse(string markup)
        {
            Stack<StyleState> styles = new Stack<StyleState>();
            // The bottom state holds the constructor's colors and font with an empty TagName, so
            // no end tag matches it and it is never popped.
            styles.Push(new StyleState
            {
                ForeColor = mForeColor,
                BackColor = mBackColor,
                FontFamily = mFont.FontFamily.Name,
                FontSize = mFont.Size,
                FontStyle = mFont.Style,
            });
            int indent = 0;
            // Carries whitespace that no word absorbed across tags: in "<br> <b>x</b>" the lone
            // space follows a break, so it stays pending and x gets SpaceBefore.
            bool pendingSpace = false;

            int i = 0;
            StringBuilder text = new StringBuilder();
            while (i < markup.Length)
            {
                char c = markup[i];
                if (c == '<')
                {
                    // A '<' with no later '>' is kept as literal text together with the rest of
                    // the markup.
                    int close = markup.IndexOf('>', i + 1);
                    if (close < 0)
                    {
                        text.Append(markup, i, markup.Length - i);
                        break;
                    }
                    // Flushed before the tag takes effect, so the preceding text keeps the style
                    // in force before it.
                    FlushText(text.ToString(), styles.Peek(), indent, ref pendingSpace);
                    text.Clear();
                    string inner = markup.Substring(i + 1, close - i - 1);
                    i = close + 1;
                    // Tags starting with '!', such as a doctype, are dropped without changing
                    // style.
                    if (inner.StartsWith("!")) continue;
                    MarkupTag tag = MarkupTag.Parse(inner);
                    ApplyTag(tag, styles, ref indent, ref pendingSpace);
                }
                else
                {
                    text.Append(c);
                    i++;
                }
            }
            // Text after the last tag is flushed in whatever style is still open.
            FlushText(text.ToString(), styles.Peek(), indent, ref pendingSpace);
        }

        private void ApplyTag(MarkupTag tag, Stack<StyleState> styles, ref int indent, ref bool pendingSpace)
        {
            switch (tag.Name)
            {
                // br returns at once and pushes no style, so "<br>" and "<br/>" act the same.
                case "br":
                    mItems.Add(new Item { LineBreak = true, Indent = indent });
                    pendingSpace = false;
                    return;
                case "p":
                case "div":
                case "h1":
                case "h2":
                case "h3":
                    // Open and close tags both add a break, so "</p><p>" yields two; the break
                    // (not return) lets these go on to push or pop a style.
                    mItems.Add(new Item { ParagraphBreak = true, Indent = indent });
                    pendingSpace = false;
                    break;
                case "ul":
                case "ol":
                    // Clamped at 0, so a close without an open leaves the indent at 0.
                    if (tag.IsEnd) indent = Math.Max(0, indent - ListIndent);
                    else indent += ListIndent;
                    // The break carries the new indent, which Layout gives the following line.
                    mItems.Add(new Item { LineBreak = true, Indent = indent });
                    pendingSpace = false;
                    return;
                case "li":
                    if (!tag.IsEnd)
                    {
                        mItems.Add(new Item { LineBreak = true, Indent = indent });
                        // IsBullet stops following whitespace from attaching to the bullet and
                        // stops the bullet from starting a new line in Layout.
                        Word bullet = new Word("\u2022 ", -1) { IsBullet = true, Style = styles.Peek().ToStyle(mFont) };
                        mItems.Add(new Item { Word = bullet, Indent = indent });
                        pendingSpace = false;
                    }
                    // </li> adds nothing.
                    return;
                case "body":
                    if (!tag.IsEnd)
                    {
                        Attribute bg = tag.GetAttribute("bgcolor");
                        // An unreadable bgcolor keeps the previous value; body never pushes a
                        // style.
                        if (!bg.IsEmpty) mBodyBgColor = ParseColor(bg.Value, mBodyBgColor);
                    }
                    return;
            }

            // Self-closing tags other than those handled above, such as "<b/>", change nothing.
            if (tag.IsEmpty)
                return;

            if (tag.IsEnd)
            {
                // Pops back to the matching open tag; an unmatched end tag is ignored.
                bool found = false;
                // Stack enumeration runs from top to bottom, so this checks every open tag before
                // anything is popped.
                foreach (StyleState s in styles)
                {
                    if (s.TagName == tag.Name) { found = true; break; }
                }
                if (found)
                {
                    // Pops everything above the match too, closing inner tags left open: in
                    // "<b><i>x</b>y" the y is plain. Count > 1 keeps the base state.
                    while (styles.Count > 1)
                    {
                        StyleState s = styles.Pop();
                        if (s.TagName == tag.Name) break;
                    }
                }
                return;
            }

            // Tags not listed below, such as span, still push an unchanged copy so their end tag
            // has something to pop.
            StyleState st = styles.Peek().Copy(tag.Name);
            switch (tag.Name)
            {
                case "b":
                case "strong":
                    st.FontStyle |= FontStyle.Bold;
                    break;
                case "i":
                case "em":
                    st.FontStyle |= FontStyle.Italic;
                    break;
                case "u":
                    st.FontStyle |= FontStyle.Underline;
                    break;
                case "h1":
                    st.FontStyle |= FontStyle.Bold;
                    // Sized from the constructor font, not the current one: a 10pt base gives 16
                    // for h1 and 13 for h2; h3 is only bold.
                    st.FontSize = mFont.Size * 1.6f;
                    break;
                case "h2":
                    st.FontStyle |= FontStyle.Bold;
                    st.FontSize = mFont.Size * 1.3f;
                    break;
                case "h3":
                    st.FontStyle |= FontStyle.Bold;
                    break;
                case "mark":
                    st.BackColor = mMarkBackColor;
                    break;
                case "pre":
                    st.Pre = true;
                    // Pre words keep their whitespace and are split only at line ends in
                    // FlushText.
                    st.FontFamily = FontFamily.GenericMonospace.Name;
                    break;
                case "a":
                    // Without href the anchor is empty and no link color or underline is applied;
                    // an id alone is recorded on the words but not styled.
                    st.Anchor = tag.GetAttribute("href").Value ?? string.Empty;
                    st.AnchorId = tag.GetAttribute("id").Value ?? string.Empty;
                    if (st.Anchor.Length > 0)
                    {
                        st.ForeColor = mAnchorForeColor;
                        st.FontStyle |= FontStyle.Underline;
                    }
                    break;
                case "font":
                    Attribute color = tag.GetAttribute("color");
                    if (!color.IsEmpty) st.ForeColor = ParseColor(color.Value, st.ForeColor);
                    Attribute face = tag.GetAttribute("face");
                    if (!face.IsEmpty && face.Value.Length > 0) st.FontFamily = face.Value;
                    Attribute size = tag.GetAttribute("size");
                    // Parsed with the invariant culture, so "12.5" works everywhere; zero,
                    // negative or unparsable sizes keep the inherited size.
                    if (!size.IsEmpty && float.TryParse(size.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out float sz) && sz > 0)
                        st.FontSize = sz;
                    Attribute bgcolor = tag.GetAttribute("bgcolor");
                    if (!bgcolor.IsEmpty) st.BackColor = ParseColor(bgcolor.Value, st.BackColor);
                    break;
            }
            styles.Push(st);
        }

        private void FlushText(string raw, StyleState st, int indent, ref bool pendingSpace)
        {
            // An empty run adds nothing and leaves pendingSpace as it was.
            if (raw.Length == 0)
                return;
            // Decoded before splitting, so &nbsp; becomes U+00A0, which is not a separator below:
            // "a&nbsp;b" stays one word.
            string text = DecodeEntities(raw);
            RenderStyle style = st.ToStyle(mFont);

            if (st.Pre)
            {
                // Each source line becomes one word; "a\n\nb" gives word a, break, break, word b,
                // and CRLF counts as one line end.
                string[] lines = text.Replace("\r\n", "\n").Split('\n');
                for (int l = 0; l < lines.Length; l++)
                {
                    if (l > 0) mItems.Add(new Item { LineBreak = true, Indent = indent });
                    if (lines[l].Length == 0) continue;
                    Word w = new Word(lines[l], -1) { IsPre = true, Style = style, Anchor = st.Anchor, AnchorId = st.AnchorId };
                    mItems.Add(new Item { Word = w, Indent = indent });
                }
                // A pre run never leaves a pending space for the next run.
                pendingSpace = false;
                return;
            }

            int i = 0;
            bool spaceBefore = pendingSpace;
            while (i < text.Length)
            {
                if (char.IsWhiteSpace(text[i]) && text[i] != '\u00a0')
                {
                    // When the previous item is a break, a bullet or nothing, the space stays
                    // pending for the next word as SpaceBefore.
                    spaceBefore = true;
                    // A space after a word is carried by that word.
                    if (mItems.Count > 0 && mItems[mItems.Count - 1].Word != null && !mItems[mItems.Count - 1].Word.IsBullet)
                    {
                        mItems[mItems.Count - 1].Word.SpaceAfter = true;
                        spaceBefore = false;
                    }
                    i++;
                    continue;
                }
                int start = i;
                while (i < text.Length && !(char.IsWhiteSpace(text[i]) && text[i] != '\u00a0')) i++;
                Word w = new Word(text.Substring(start, i - start), -1)
                {
                    Style = style,
                    SpaceBefore = spaceBefore,
                    Anchor = st.Anchor,
                    AnchorId = st.AnchorId,
                };
                mItems.Add(new Item { Word = w, Indent = indent });
                spaceBefore = false;
            }
            // Whitespace at the end of the run that no word absorbed carries into the next run.
            pendingSpace = spaceBefore;
        }

        internal static string DecodeEntities(string s)
        {
            // Without '&' the input is returned as it is.
            if (s.IndexOf('&') < 0) return s;
            StringBuilder sb = new StringBuilder(s.Length);
            int i = 0;
            while (i < s.Length)
            {
                if (s[i] == '&')
                {
                    int semi = s.IndexOf(';', i + 1);
                    // The ';' must lie within 8 characters of '&', so entity names up to 7
                    // characters are read; "&amp;" has '&' at 0 and ';' at 4. Otherwise the '&' is
                    // copied as text.
                    if (semi > i && semi - i <= 8)
                    {
                        string ent = s.Substring(i + 1, semi - i - 1);
                        string rep = null;
                        switch (ent.ToLowerInvariant())
                        {
                            case "amp": rep = "&"; break;
                            case "lt": rep = "<"; break;
                            case "gt": rep = ">"; break;
                            case "quot": rep = "\""; break;
                            case "apos": rep = "'"; break;
                            case "nbsp": rep = "\u00a0"; break;
                            default:
                                // "&#x41;" and "&#65;" both give "A".
                                if (ent.StartsWith("#x", StringComparison.OrdinalIgnoreCase) &&
                                    int.TryParse(ent.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int hex))
                                    rep = char.ConvertFromUtf32(hex);
                                else if (ent.StartsWith("#") && int.TryParse(ent.Substring(1), out int dec))
                                    rep = char.ConvertFromUtf32(dec);
                                break;
                        }
                        // Unknown names such as "&foo;" leave the '&' and the following characters
                        // as plain text.
                        if (rep != null)
                        {
                            sb.Append(rep);
                            i = semi + 1;
                            continue;
                        }
                    }
                }
                sb.Append(s[i]);
                i++;
            }
            return sb.ToString();
        }

        private static Color ParseColor(string value, Color fallback)
        {
            // Null or empty keeps the fallback.
            if (string.IsNullOrEmpty(value)) return fallback;
            try
            {
                // "#336699" becomes 0x336699 with alpha 0xFF added, an opaque color; other lengths
                // such as "#369" go to FromName, which does not yield a known color, so the
                // fallback is used.
                if (value.StartsWith("#") && value.Length == 7)
                    return Color.FromArgb(int.Parse(value.Substring(1), NumberStyles.HexNumber) | unchecked((int)0xff000000));
                Color c = Color.FromName(value);
                // Names such as "red" are known colors; any other name keeps the fallback.
                return c.IsKnownColor ? c : fallback;
            }
            catch (Exception)
            {
                // Non-hex digits such as "#zzzzzz" make int.Parse throw, giving the fallback.
                return fallback;
            }
        }

        #endregion

        #region Layout

        /// <summary>
        /// Breaks the items into lines no wider than the rectangle (a word wider than a line gets a
        /// line of its own).
        /// </summary>
        private List<RenderLine> Layout(PaintArgs p, Rectangle rect, out int minNoWrapWidth)
        {
            List<RenderLine> lines = new List<RenderLine>();
            minNoWrapWidth = 0;
            // The height of an empty line, and half of it is the paragraph gap.
            int baseHeight = mFont.Height;
            int y = rect.Top;
            int indent = 0;
            RenderLine line = new RenderLine(new Point(rect.Left, y), indent);

            foreach (Item item in mItems)
            {
                if (item.Word == null)
                {
                    // A paragraph break before any line is skipped so markup starting with <p>
                    // gets no top gap; its indent is still taken.
                    if (item.ParagraphBreak && line.Count == 0 && lines.Count == 0)
                    {
                        indent = item.Indent;
                        line = new RenderLine(new Point(rect.Left, y), indent);
                        continue;
                    }
                    y += line.Count > 0 ? line.Height : baseHeight;
                    if (line.Count > 0) lines.Add(line);
                    if (item.ParagraphBreak) y += baseHeight / 2;
                    indent = item.Indent;
                    line = new RenderLine(new Point(rect.Left, y), indent);
                    continue;
                }

                Word word = item.Word;
                // The metrics read below come from this measurement, so words are measured afresh
                // on every layout.
                DrawUtil.MeasureWord(p, word);
                if (!word.IsBullet)
                    minNoWrapWidth = Math.Max(minNoWrapWidth, word.Metrics.TrimWidth + item.Indent);

                // Wraps when the word would pass the width: indent 16, line width 70 and word 20
                // make 106 > 100. A word on an empty line, or a bullet, never wraps, so a too-wide
                // word sits alone.
                if (line.Count > 0 && !word.IsBullet &&
                    line.Indent + line.Width + word.Metrics.TrimWidth > rect.Width)
                {
                    y += line.Height;
                    lines.Add(line);
                    // The new line takes the wrapped word's indent.
                    line = new RenderLine(new Point(rect.Left, y), item.Indent);
                }
                line.Add(word, p);
            }
            if (line.Count > 0) lines.Add(line);
            return lines;
        }

        /// <summary>
        /// The size the markup takes when wrapped to the rectangle's width; minNoWrapWidth is the
        /// width of the widest word.
        /// </summary>
        public Size Meaure(Graphics g, Rectangle rect, out int minNoWrapWidth)
        {
            // Disposing the PaintArgs at the end releases the device context taken for this
            // measurement.
            using (PaintArgs p = new PaintArgs(g, mFont))
            {
                List<RenderLine> lines = Layout(p, rect, out minNoWrapWidth);
                int width = 0;
                int bottom = rect.Top;
                foreach (RenderLine l in lines)
                {
                    // The widest line with its indent; it can pass rect.Width when a single word
                    // is wider.
                    width = Math.Max(width, l.Indent + l.Width);
                    bottom = Math.Max(bottom, l.Position.Y + l.Height);
                }
                // Height runs from rect.Top to the lowest line bottom.
                return new Size(width, bottom - rect.Top);
            }
        }

        /// <summary>
        /// Paints the markup wrapped to rect, moved by offset (for scrolling).
        /// </summary>
        public void Paint(Graphics g, Rectangle rect, Point offset)
        {
            Rectangle layout = rect;
            // Lines are laid out in the moved rectangle but culled against the unmoved one: offset
            // (0, -40) shifts all lines up 40.
            layout.Offset(offset);
            List<Anchor> anchors = new List<Anchor>();
            using (PaintArgs p = new PaintArgs(g, mFont))
            {
                foreach (RenderLine line in Layout(p, layout, out int minNoWrapWidth))
                {
                    // Lines entirely above or below rect are neither painted nor hit-tested.
                    if (line.Position.Y > rect.Bottom || line.Position.Y + line.Height < rect.Top)
                        continue;
                    line.Paint(p);
                    anchors.AddRange(line.GetAnchors());
                }
            }
            // Assigned after painting, so AnchorAt uses positions from the last Paint.
            mAnchors = anchors;
        }

        /// <summary>
        /// The anchor painted at pt, or Anchor.Empty.
        /// </summary>
        public Anchor AnchorAt(Point pt)
        {
            // The first anchor containing pt wins.
            foreach (Anchor a in mAnchors)
            {
                if (a.BoundingRect.Contains(pt))
                    return a;
            }
            return Anchor.Empty;
        }

        #endregion

        public void Dispose()
        {
            // After this Meaure returns a zero size and Paint draws nothing.
            mItems.Clear();
            mAnchors.Clear();
        }
    }
}
