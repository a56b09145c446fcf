/*
 * Word holds one run of text with its phrase id, spacing flags, style, anchor and measured
 * metrics, and paints itself; WordMetrics is an immutable size record. Text adds the spaces
 * implied by SpaceBefore and SpaceAfter unless the word is pre-formatted. On Windows, Paint draws
 * through GDI, selecting a font and colours into the device context and restoring them afterwards;
 * otherwise it hands off to ManagedText.PaintWord.
 */
using System;

using System.Drawing;

using WF = System.Windows.Forms;

using DALLEDEX.T4Grid.Drawing;
using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Grid.TextRendering
{
    class Word
    {
        public Word(string text, int phraseid)
        {
            mText = text;
            mPhraseID = phraseid;
        }


        /// <summary>
        /// Copies every field except IsBullet, so the copy starts with IsBullet false. The metrics
        /// object is shared, which is harmless because WordMetrics cannot change.
        /// </summary>
        public Word(Word cpyword)
        {
            mText = cpyword.mText;
            mPhraseID = cpyword.mPhraseID;
            mSpaceBefore = cpyword.mSpaceBefore;
            mSpaceAfter = cpyword.mSpaceAfter;
            mIsPre = cpyword.mIsPre;
            mMetrics = cpyword.Metrics;
            mMeasured = cpyword.mMeasured;
            mStyle = cpyword.mStyle;
            mAnchor = cpyword.mAnchor;
            mAnchorId = cpyword.mAnchorId;
        }


        /// <summary>
        /// Joins the two texts with one space if either side had a space between them: "New" with
        /// SpaceAfter plus "York" gives "New York". Outer spacing comes from word1 before and word2
        /// after; phrase id, style and anchor come from word2. Metrics stay Empty and Measured
        /// false, so the caller must remeasure, as RenderLine.Add does.
        /// </summary>
        public Word(Word word1, Word word2)
        {
            mText = string.Format("{0}{1}{2}", word1.mText, (word1.SpaceAfter || word2.SpaceBefore) ? " " : "", word2.mText);
            mPhraseID = word2.mPhraseID;
            mSpaceBefore = word1.SpaceBefore;
            mSpaceAfter = word2.SpaceAfter;

            mStyle = word2.Style;
            mAnchor = word2.Anchor;
            mAnchorId = word2.AnchorId;
        }



        public string Text
        {
            get
            {
                // Pre-formatted text is returned verbatim and the space flags are ignored.
                if (mIsPre)
                {
                    return mText;
                }
                if (mSpaceBefore && mSpaceAfter)
                {
                    return string.Format(" {0} ", mText);
                }
                if (mSpaceBefore)
                {
                    return string.Format(" {0}", mText);
                }
                if (mSpaceAfter)
                {
                    return string.Format("{0} ", mText);
                }
                return mText;
            }
        }



        public int PhraseID
        {
            get { return mPhraseID; }
        }


        public bool IsBullet { get; set; } = false;



        public WordMetrics Metrics
        {
            get { return mMetrics; }
            // Setting metrics marks the word measured; nothing here clears that mark.
            set { mMetrics = value; mMeasured = true; }
        }



        public bool Measured
        {
            get { return mMeasured; }
        }


        public string Anchor
        {
            get 
            { 
                return mAnchor; 
            }
            set
            { 
                mAnchor = value; 
            }
        }



        public string AnchorId
        {
            get
            {
                return mAnchorId;
            }
            set
            {
                mAnchorId = value;
            }
        }



        public IStyle  Style
        {
            get
            {
                return mStyle;
            }
            set
            {
                mStyle = value;
            }
        }



        public bool SpaceBefore
        {
            get
            {
                return mSpaceBefore;
            }
            set
            {
                mSpaceBefore = value;
            }
        }



        public bool SpaceAfter
        {
            get
            {
                return mSpaceAfter;
            }
            set
            {
                mSpaceAfter = value;
            }
        }


        public bool IsPre
        {
            get
            {
                return mIsPre;
            }
            set
            {
                mIsPre = value;
            }
        }   



        public void Paint(PaintArgs p, Point pos, int baseline)
        {
            Point texpos = pos;
            // The baseline is the line's largest ascent. With baseline 14 and this word's ascent
            // 10 the text is drawn 4 pixels lower, aligning the baselines.
            texpos.Offset(0, baseline - mMetrics.Ascent);

            if (!User32.IsWindows)
            {
                ManagedText.PaintWord(p, this, texpos);
                return;
            }


            using (DisposableCollection disp = new DisposableCollection())
            {
                // The font is resolved from the word's style against the paint args' base font and
                // disposed with the collection at the end of the block.
                System.Drawing.Font tfont = mStyle.GetFont(p.BaseFont);
                disp.Add(tfont);
                IntPtr hdc = p.Hdc;
                // ToHfont creates a GDI handle that the Font does not own, which is why it is
                // deleted explicitly below.
                IntPtr hfont = tfont.ToHfont();

                // The previous font and colours are saved so the device context can be restored in
                // reverse order after drawing.
                IntPtr oldfont = Gdi32.SelectObject(hdc, hfont);
                uint foldcolor = Gdi32.SetTextColor(hdc, (uint)ColorTranslator.ToWin32(mStyle.ForeColor));
                uint boldcolor = Gdi32.SetBkColor(hdc, (uint)ColorTranslator.ToWin32(mStyle.BackColor));

                var textRect = new Rectangle(texpos.X, texpos.Y, mMetrics.Width, mMetrics.Height);
                User32.Rect lpRect = new User32.Rect(textRect);

                // DT_NOPREFIX keeps '&' from being treated as an underline marker. Text includes
                // any flagged spaces, and the rectangle is Metrics.Width wide.
                User32.DrawText(hdc, Text, Text.Length, ref lpRect, (uint)User32.DrawTextFlags.DT_NOPREFIX);

                Gdi32.SetBkColor(hdc, boldcolor);
                Gdi32.SetTextColor(hdc, foldcolor);
                Gdi32.SelectObject(hdc, oldfont);
                // Deleted only after the old font is selected back, so the handle is no longer in
                // use by the device context.
                Gdi32.DeleteObject(hfont);
            }
        }


        public override string ToString()
        {
            // Dots mark the spacing flags: a word "abc" with only SpaceBefore prints as W."abc".
            return string.Format("W{1}\"{0}\"{2}", mText, mSpaceBefore?".":"", mSpaceAfter?".":"");
        }



        string mText;
        int mPhraseID;
        bool mSpaceBefore;
        bool mSpaceAfter;
        bool mIsPre;

        WordMetrics mMetrics = WordMetrics.Empty;
        bool mMeasured;
        IStyle mStyle;
        string mAnchor =  string.Empty;
        string mAnchorId = string.Empty;
    }


    /// <summary>
    /// RenderLine uses Width when advancing the pen and TrimWidth once a trailing space is removed
    /// and for link rectangles; Ascent drives baseline alignment.
    /// </summary>
    sealed class WordMetrics
    {

        /// <summary>
        /// Shared all-zero instance used as the starting Metrics of every Word.
        /// </summary>
        public static readonly WordMetrics Empty;
        static WordMetrics()
        {
            Empty = new WordMetrics(0, 0, 0, 0);
        }


        public WordMetrics(int h, int w, int trm, int asc)
        {
            Height = h;
            Width = w;
            TrimWidth = trm;
            Ascent = asc;
        }

        public readonly int Height;
        public readonly int Width;
        public readonly int TrimWidth;
        public readonly int Ascent;
     }
}
