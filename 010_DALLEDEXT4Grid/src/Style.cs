/*
 * A named set of visual properties plus a StyleFlags mask recording which of them have been
 * assigned. Each setter marks its flag. Merge and the merging constructor copy only flagged
 * properties, so a derived style overrides its base only where the merging style was explicitly
 * set. GetTextAnchor turns the alignment bits into a point within a layout rectangle.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;

namespace DALLEDEX.T4Grid;

public sealed class Style : System.ICloneable
{
    private string mStyleName;
    /// <summary>
    /// Starts at None and only gains bits, through setters or Merge; Merge reads it to decide which
    /// properties to copy.
    /// </summary>
    private StyleFlags mStyleFlags = StyleFlags.None; // flag-based
    /// <summary>
    /// These initial values apply while a property is unset; because they carry no flag, Merge
    /// never copies them into another style.
    /// </summary>
    private Color mBackColor = Color.White;
    private Color mForeColor = Color.Black;
    private string mFontFamily = string.Empty;

    /// <summary>
    /// Stays 0 until assigned.
    /// </summary>
    private float mFontSize;

    private FontStyle mFontStyle;  // sys.drawing font style enum

    private int mMarginTop = 4;
    private int mMarginBottom = 4;
    private int mMarginLeft = 4;
    private int mMarginRight = 4;
    private TextAlignment mTextAlignment = TextAlignment.GeneralMiddle; // flag-based
    private bool mWordWrap;

    #region ICloneable Members

    public object Clone()
    {
        // Copies every field, including the flags, so the clone merges into other styles exactly
        // as its source would.
        Style newstyle = new Style(mStyleName);

        newstyle.mStyleName = mStyleName;
        newstyle.mStyleFlags = mStyleFlags;
        newstyle.mBackColor = mBackColor;
        newstyle.mForeColor = mForeColor;
        newstyle.mFontFamily = mFontFamily;
        newstyle.mFontSize = mFontSize;
        newstyle.mFontStyle = mFontStyle;
        newstyle.mMarginTop = mMarginTop;
        newstyle.mMarginBottom = mMarginBottom;
        newstyle.mMarginLeft = mMarginLeft;
        newstyle.mMarginRight = mMarginRight;
        newstyle.mTextAlignment = mTextAlignment;
        newstyle.mWordWrap = mWordWrap;

        return newstyle;
    }

    #endregion

    public Style(string name)
    {
        mStyleName = name;
    }

    public Style()
    {
        mStyleName = string.Empty;
    }

    /// <summary>
    /// Copies each property whose flag is set on mergestyle and leaves the rest, then ORs the flags
    /// in. If mergestyle set only BackColor to Red, this style takes Red and keeps its own
    /// ForeColor and margins. A mergestyle with no flags changes nothing, and a null one throws
    /// NullReferenceException.
    /// </summary>
    public void Merge(Style mergestyle)
    {
        if (mergestyle.mStyleFlags != StyleFlags.None)
        {
            if ((mergestyle.StyleFlags & StyleFlags.BackColor) != StyleFlags.None)
                mBackColor = mergestyle.mBackColor;

            if ((mergestyle.StyleFlags & StyleFlags.ForeColor) != StyleFlags.None)
                mForeColor = mergestyle.mForeColor;

            if ((mergestyle.StyleFlags & StyleFlags.FontFamily) != StyleFlags.None)
                mFontFamily = mergestyle.mFontFamily;

            if ((mergestyle.StyleFlags & StyleFlags.FontSize) != StyleFlags.None)
                mFontSize = mergestyle.mFontSize;

            if ((mergestyle.StyleFlags & StyleFlags.FontStyle) != StyleFlags.None)
                mFontStyle = mergestyle.mFontStyle;

            if ((mergestyle.StyleFlags & StyleFlags.MarginTop) != StyleFlags.None)
                mMarginTop = mergestyle.mMarginTop;

            if ((mergestyle.StyleFlags & StyleFlags.MarginBottom) != StyleFlags.None)
                mMarginBottom = mergestyle.mMarginBottom;

            if ((mergestyle.StyleFlags & StyleFlags.MarginLeft) != StyleFlags.None)
                mMarginLeft = mergestyle.mMarginLeft;

            if ((mergestyle.StyleFlags & StyleFlags.MarginRight) != StyleFlags.None)
                mMarginRight = mergestyle.mMarginRight;

            if ((mergestyle.StyleFlags & StyleFlags.TextAlignment) != StyleFlags.None)
                mTextAlignment = mergestyle.mTextAlignment;

            if ((mergestyle.StyleFlags & StyleFlags.WordWrap) != StyleFlags.None)
                mWordWrap = mergestyle.mWordWrap;

            // Adding the merged flags marks the copied properties as set here too, so they pass on
            // when this style is merged into another.
            mStyleFlags |= mergestyle.mStyleFlags;
        }
    }

    /// <summary>
    /// Copies every value and flag from basestyle under a new name.
    /// </summary>
    internal Style(string name, Style basestyle)
    {
        mStyleName = name;
        mStyleFlags = basestyle.mStyleFlags;
        mBackColor = basestyle.mBackColor;
        mForeColor = basestyle.mForeColor;
        mFontFamily = basestyle.mFontFamily;
        mFontSize = basestyle.mFontSize;
        mFontStyle = basestyle.mFontStyle;
        mMarginTop = basestyle.mMarginTop;
        mMarginBottom = basestyle.mMarginBottom;
        mMarginLeft = basestyle.mMarginLeft;
        mMarginRight = basestyle.mMarginRight;
        mTextAlignment = basestyle.mTextAlignment;
        mWordWrap = basestyle.mWordWrap;
    }

    /// <summary>
    /// Starts as a copy of basestyle, then Merge overwrites only the properties flagged on
    /// mergestyle; the flags end as the union of both.
    /// </summary>
    internal Style(string name, Style basestyle, Style mergestyle)
    {
        mStyleName = name;
        mStyleFlags = basestyle.mStyleFlags | mergestyle.mStyleFlags;
        mBackColor = basestyle.mBackColor;
        mForeColor = basestyle.mForeColor;
        mFontFamily = basestyle.mFontFamily;
        mFontSize = basestyle.mFontSize;
        mFontStyle = basestyle.mFontStyle;
        mMarginTop = basestyle.mMarginTop;
        mMarginBottom = basestyle.mMarginBottom;
        mMarginLeft = basestyle.mMarginLeft;
        mMarginRight = basestyle.mMarginRight;
        mTextAlignment = basestyle.mTextAlignment;
        mWordWrap = basestyle.mWordWrap;

        Merge(mergestyle);
    }

    /// <summary>
    /// Horizontal bits are tested in the order 0x2, 0x4, 0x1, 0x8 and vertical bits in the order
    /// 0x10, 0x40, 0x20, so the first set bit in each group wins; with none set, the point stays at
    /// the rectangle's top-left corner.
    /// </summary>
    public System.Drawing.Point GetTextAnchor(System.Drawing.Rectangle layoutrect, string fmttext)
    {
        int x = layoutrect.Left;
        int y = layoutrect.Top;
        int flgs = (int)TextAlignment;

        // With Left 10 and Width 101, the 0x1 case gives x = 10 + 50 = 60, because integer
        // division drops the remainder.
        if ((flgs & 0x2) > 0)
            x = layoutrect.Left;
        else if ((flgs & 0x4) > 0)
            x = layoutrect.Right;
        else if ((flgs & 0x1) > 0)
            x = layoutrect.Left + layoutrect.Width / 2;
        else if ((flgs & 0x8) > 0)
        {
            // Text that parses as a number under invariant culture anchors at the right edge, and
            // other text at the left; "12.5" goes right and "abc" goes left.
            if (double.TryParse(fmttext, NumberStyles.Any,
                NumberFormatInfo.InvariantInfo, out double dbl))
            {
                x = layoutrect.Right;
            }
            else
            {
                x = layoutrect.Left;
            }
        }

        // With Top 10 and Height 21, the 0x10 case gives y = 10 + 10 = 20.
        if ((flgs & 0x10) > 0)
            y = layoutrect.Top + layoutrect.Height / 2;
        else if ((flgs & 0x40) > 0)
            y = layoutrect.Bottom;
        else if ((flgs & 0x20) > 0)
            y = layoutrect.Top;
        return new System.Drawing.Point(x, y);
    }

    public string Name => mStyleName;

    public StyleFlags StyleFlags
    {
        get => mStyleFlags;
        // Assigning the flags directly changes which properties Merge copies without touching any
        // values.
        set => mStyleFlags = value;
    }

    /// <summary>
    /// Each setter from here on marks its flag even when the value is unchanged, so assigning a
    /// default still makes Merge copy it.
    /// </summary>
    public Color BackColor
    {
        get => mBackColor;
        set
        {
            mBackColor = value;
            mStyleFlags |= StyleFlags.BackColor;
        }
    }

    public Color ForeColor
    {
        get => mForeColor;
        set
        {
            mForeColor = value;
            mStyleFlags |= StyleFlags.ForeColor;
        }
    }

    public string FontFamily
    {
        get => mFontFamily;
        set
        {
            mFontFamily = value;
            mStyleFlags |= StyleFlags.FontFamily;
        }
    }

    public float FontSize
    {
        get => mFontSize;
        set
        {
            mFontSize = value;
            mStyleFlags |= StyleFlags.FontSize;
        }
    }

    public FontStyle FontStyle
    {
        get => mFontStyle;
        set
        {
            mFontStyle = value;
            mStyleFlags |= StyleFlags.FontStyle;
        }
    }

    public int MarginTop
    {
        get => mMarginTop;
        set
        {
            mMarginTop = value;
            mStyleFlags |= StyleFlags.MarginTop;
        }
    }

    public int MarginBottom
    {
        get => mMarginBottom;
        set
        {
            mMarginBottom = value;
            mStyleFlags |= StyleFlags.MarginBottom;
        }
    }

    public int MarginLeft
    {
        get => mMarginLeft;
        set
        {
            mMarginLeft = value;
            mStyleFlags |= StyleFlags.MarginLeft;
        }
    }

    public int MarginRight
    {
        get => mMarginRight;
        set
        {
            mMarginRight = value;
            mStyleFlags |= StyleFlags.MarginRight;
        }
    }

    public int AllMargins
    {
        // Sets all four margins and the Margins flag; there is no getter, so read the individual
        // margins instead.
        set
        {
            mMarginTop = mMarginBottom = mMarginLeft = mMarginRight = value;
            mStyleFlags |= StyleFlags.Margins;
        }
    }

    public TextAlignment TextAlignment
    {
        get => mTextAlignment;
        set
        {
            mTextAlignment = value;
            mStyleFlags |= StyleFlags.TextAlignment;
        }
    }

    public bool WordWrap
    {
        get => mWordWrap;
        set
        {
            mWordWrap = value;
            mStyleFlags |= StyleFlags.WordWrap;
        }
    }
}
