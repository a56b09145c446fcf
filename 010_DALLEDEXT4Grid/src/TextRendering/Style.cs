using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Drawing;
using System.Security.Cryptography;

namespace DALLEDEX.T4Grid.TextRendering
{
    /// <summary>
    /// Rich-text element styles.
    /// </summary>
    public sealed class Style : ICloneable
    {
        /// <summary>
        /// Empty style.
        /// </summary>
        public static readonly Style Empty = new Style("", new Font("Arial", 8));



        /// <summary>
        /// Get a clone of this style.
        /// </summary>
        /// <returns></returns>
        public object Clone()
        {
            // The initializer sets every field again so the clone carries the flags and colors,
            // not just the name and base font.
            return new Style(mStyleName, mBaseFont)
            {
                mStyleName = this.mStyleName,
                mStyleFlags = this.mStyleFlags,
                mBackColor = this.mBackColor,
                mForeColor = this.mForeColor,
                mFontFamily = this.mFontFamily,
                mFontSize = this.mFontSize,
                mFontStyle = this.mFontStyle,
                mBaseFont = this.mBaseFont
            };
        }


        /// <summary>
        /// Check equality of members.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            // Base fonts are compared by reference, so two styles built on equal but separate Font
            // objects are not equal. The name is not compared.
            if (!(obj is Style)) return false;
            Style that = obj as Style;
            return (
                that.mStyleFlags == mStyleFlags // enum equality
                && that.mBackColor == mBackColor // using struct equality
                && that.mForeColor == mForeColor // using struct equality
                && that.FontFamily == mFontFamily // using String equality
                && that.mFontSize == mFontSize // using float equality
                && that.mFontStyle == mFontStyle // using enum equality
                && that.mBaseFont == mBaseFont // reference equality (may want to change this to compare family, style, size, gdi char set instead)
                );
        }


        /// <summary>
        /// The hash stays reference based while Equals compares members, so equal styles can hash
        /// differently and do not work as dictionary keys.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }



        Color mBackColor = System.Drawing.Color.White;
        Color mForeColor = System.Drawing.Color.Black;
        string mFontFamily = string.Empty;


        internal Style(string name, Font basefont)
        {
            mStyleName = name;
            mBaseFont = basefont;
        }

        /// <summary>
        /// Merges two styles: the base supplies every value, the merge style overrides only the
        /// parts it flags, and the result carries the union of both flag sets.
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
            mBaseFont = basestyle.mBaseFont;
            
            if (mergestyle.mStyleFlags != 0)
            {
                if ((mergestyle.StyleFlags & StyleFlags.BackColor) != 0)
                {
                    mBackColor = mergestyle.mBackColor;
                }
                if ((mergestyle.StyleFlags & StyleFlags.ForeColor) != 0)
                {
                    mForeColor = mergestyle.mForeColor;
                }
                if ((mergestyle.StyleFlags & StyleFlags.FontFamily) != 0)
                {
                    mFontFamily = mergestyle.mFontFamily;
                }
                if ((mergestyle.StyleFlags & StyleFlags.FontSize) != 0)
                {
                    mFontSize = mergestyle.mFontSize;
                }
                if ((mergestyle.StyleFlags & StyleFlags.FontStyle) != 0)
                {
                    // Font styles are ORed rather than replaced, so a merge can add bold or italic
                    // but never remove them.
                    mFontStyle |= mergestyle.mFontStyle;
                }
            }
        }


        /// <summary>
        /// Get the background brush defined by this style.
        /// </summary>
        /// <returns></returns>
        public Brush GetBackgroundBrush()
        {
            return new SolidBrush(mBackColor);
        }

        /// <summary>
        /// Get the font defined by this style.
        /// </summary>
        /// <returns></returns>
        public Font GetFont()
        {
            // Starts from the base font and overrides each part only when it is flagged and, for
            // family and size, when it holds a usable value (non-empty, above zero).
            string family = mBaseFont.FontFamily.Name;
            float size = mBaseFont.Size;
            FontStyle style = mBaseFont.Style;
            if ((mStyleFlags & StyleFlags.FontFamily) != 0 && mFontFamily != string.Empty)
            {
                family = mFontFamily;
            }
            if ((mStyleFlags & StyleFlags.FontSize) != 0 && mFontSize > 0.0f)
            {
                size = mFontSize;
            }
            if ((mStyleFlags & StyleFlags.FontStyle) != 0)
            {
                style = mFontStyle;
            }
            // A new Font is returned on each call; the caller owns and disposes it.
            return new Font(family, size, style);
        }


        /// <summary>
        /// Get the font brush defined by this style.
        /// </summary>
        /// <returns></returns>
        public Brush GetFontBrush()
        {
            // A new brush is returned on each call; the caller must dispose it.
            return new SolidBrush(mForeColor);
        }


        /// <summary>
        /// Get the font color to use, if ForeColor is not set return defaultForeColor.
        /// </summary>
        /// <returns></returns>
        public Color GetForeColor(Color defaultForeColor)
        {
            if (mStyleFlags.HasFlag(StyleFlags.ForeColor))
            {
                return mForeColor;
            }
            return defaultForeColor;
        }


        /// <summary>
        /// Returns the own back color only when the BackColor flag is set, otherwise the given
        /// default.
        /// </summary>
        public Color GetBackColor(Color defaultBackColor)
        {
            if (mStyleFlags.HasFlag(StyleFlags.BackColor))
            {
                return mBackColor;
            }
            return defaultBackColor;
        }

        #region public properties

        /// <summary>
        /// Gets the name of this style.
        /// </summary>
        public string Name
        {
            get { return mStyleName; }
        }

        /// <summary>
        /// Style flags indicating which members are valid.
        /// </summary>
        public StyleFlags StyleFlags
        {
            get { return mStyleFlags; }
            // Setting the flags directly can clear or set flags without changing the stored
            // values.
            set { mStyleFlags = value; }
        }

        /// <summary>
        /// Get/set the background color.
        /// </summary>
        public Color BackColor
        {
            get { return mBackColor; }
            // Setting any value property also sets its flag, so values assigned through properties
            // always take part in merges and font building.
            set { mBackColor = value; mStyleFlags |= StyleFlags.BackColor; }
        }

        /// <summary>
        /// Get/set the font color.
        /// </summary>
        public Color ForeColor
        {
            get { return mForeColor; }
            set { mForeColor = value; mStyleFlags |= StyleFlags.ForeColor; }
        }

        /// <summary>
        /// Get set the font family.
        /// </summary>
        public string FontFamily
        {
            get { return mFontFamily; }
            set { mFontFamily = value; mStyleFlags |= StyleFlags.FontFamily; }
        }

        /// <summary>
        /// Get/set the font size.
        /// </summary>
        public float FontSize
        {
            get { return mFontSize; }
            set { mFontSize = value; mStyleFlags |= StyleFlags.FontSize; }
        }

        /// <summary>
        /// Get/set the font style.
        /// </summary>
        public FontStyle FontStyle
        {
            get { return mFontStyle; }
            set { mFontStyle = value; mStyleFlags |= StyleFlags.FontStyle; }
        }

        #endregion



        Font mBaseFont;
        string mStyleName;
        StyleFlags mStyleFlags;
        float mFontSize;
        FontStyle mFontStyle;
 

     }
}
