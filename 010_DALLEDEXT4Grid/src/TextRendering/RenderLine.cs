/*
 * Collects measured words for one line of rendered text, keeping a running width and the tallest
 * height, then paints them on a shared baseline and records the rectangles of linked words. Add
 * merges consecutive words of the same phrase into one remeasured word and drops the leading space
 * of the line's first word. Paint trims the trailing space of the last word in place, so Width
 * read after Paint can be smaller than before it. Anchors are rebuilt on every Paint, so
 * GetAnchors reflects only the latest paint.
 */
using System;
using System.Collections;
using System.Drawing;

using WF = System.Windows.Forms;

namespace DALLEDEX.T4Grid.TextRendering
{
    class RenderLine : IEnumerable
    {
        public RenderLine(Point position, int indent)
        {
            mPosition = position;
            mIndent = indent;
        }


        /// <summary>
        /// The word's Metrics are read as they stand, so a word that was never measured adds zero
        /// width and height.
        /// </summary>
        public void Add(Word word, PaintArgs p)
        {
            if (mRenderItems.Count > 0)
            {
                Word lastword = mRenderItems[mRenderItems.Count-1] as Word;
                // Merge rule: the incoming word has a non-negative PhraseID equal to the previous
                // word's and is not a bullet. For example "New" and "York" in phrase 3 become one
                // word "New York", measured as a unit.
                if (word.PhraseID >= 0 && !word.IsBullet && lastword.PhraseID == word.PhraseID)
                {
                    Word combined = new Word(lastword, word);
                    DrawUtil.MeasureWord(p, combined);
                    mRenderItems.Remove(lastword);
                    mRenderItems.Add(combined);

                    // The old word's width is swapped for the combined width rather than added to,
                    // so the merged text is counted once.
                    mLineWidth -= lastword.Metrics.Width;
                    mLineWidth += combined.Metrics.Width;
                    return;
                }
                mRenderItems.Add(word);
                mLineHeight = Math.Max(mLineHeight, word.Metrics.Height);
                // Bullets add no width because Paint hangs them to the left of the indent instead
                // of advancing the pen.
                if (!word.IsBullet)
                {
                    mLineWidth += word.Metrics.Width;
                }
            }
            else
            {
                // On the first word of a line a leading space is removed from a copy, leaving the
                // caller's word untouched, and the copy is remeasured; pre-formatted words keep
                // their spacing.
                if (mRenderItems.Count == 0 && !word.IsPre && word.SpaceBefore)
                {
                    word = new Word(word);
                    word.SpaceBefore = false; 
                    DrawUtil.MeasureWord(p, word);
                }
                mRenderItems.Add(word);
                mLineHeight = Math.Max(mLineHeight, word.Metrics.Height);
                if (!word.IsBullet)
                {
                    mLineWidth += word.Metrics.Width;
                }
            }
        }


        public Point  Position
        {
            get { return mPosition; }
        }


        public int Count
        {
            get
            {
                return mRenderItems.Count;
            }
        }



        public int Height
        {
            get
            {
                return mLineHeight;
            }
        }


        public int Width
        {
            get
            {
                return mLineWidth;
            }
        }


        public int Indent
        {
            get
            {
                return mIndent;
            }
        }
        



        public void Paint(PaintArgs p)
        {
            // Cleared first so anchors from an earlier paint do not pile up.
            mAnchors.Clear();
            if (mRenderItems.Count == 0) 
            {
                return;
            }

            Word lastword = mRenderItems[mRenderItems.Count-1] as Word;
            // The last word is replaced by a copy whose Width is its TrimWidth, so the line width
            // excludes the trailing space. Because the copy has SpaceAfter false, a later Paint
            // does not trim again.
            if (!lastword.IsPre && lastword.SpaceAfter)
            {
                Word trimword = new Word(lastword);
                trimword.SpaceAfter = false;
                trimword.Metrics = new WordMetrics(trimword.Metrics.Height, trimword.Metrics.TrimWidth, trimword.Metrics.TrimWidth, trimword.Metrics.Ascent);
                mRenderItems.Remove(lastword);
                mRenderItems.Add(trimword);
                mLineWidth -= lastword.Metrics.Width;
                mLineWidth += trimword.Metrics.Width;
            }

            // The largest ascent on the line is the shared baseline; Word.Paint shifts each word
            // down by baseline minus its own ascent so mixed font sizes line up.
            int maxascent = 0;
            foreach (Word w in mRenderItems)
            {
                maxascent = Math.Max(maxascent, w.Metrics.Ascent);
            }

            Point pos = new Point(mPosition.X + mIndent, mPosition.Y);
            foreach (Word w in mRenderItems)
            {
                if (w.IsBullet)
                {
                    // A bullet is drawn its own width to the left of the pen, inside the indent,
                    // and the pen is not advanced.
                    Point pbullet = new Point(pos.X - w.Metrics.Width, pos.Y);
                    w.Paint(p, pbullet, maxascent);
                }
                else
                {
                    w.Paint(p, pos, maxascent);
                    // Anchors that are empty or begin with '#' get no hit region. The rectangle
                    // uses TrimWidth so a trailing space is not part of the link.
                    if (w.Anchor != string.Empty && w.Anchor[0] != '#')
                    {
                        Anchor anchor = new Anchor(w.AnchorId, w.Anchor, w.Text, new Rectangle(pos, new Size(w.Metrics.TrimWidth, w.Metrics.Height)));
                        mAnchors.Add(anchor);
                    }
                    // The pen advances by the full Width, including any trailing space.
                    pos = new Point(pos.X + w.Metrics.Width, pos.Y);
                }
            }
        }



        /// <summary>
        /// Empty until the first Paint; afterwards holds the anchors of the most recent Paint.
        /// </summary>
        public Anchor[] GetAnchors()
        {
            return mAnchors.ToArray(typeof(Anchor)) as Anchor[];
        }


        #region IEnumerable Members

        public IEnumerator GetEnumerator()
        {
            return mRenderItems.GetEnumerator();
        }

        #endregion


        Point mPosition;
        int mLineHeight;
        int mLineWidth;
        int mIndent;
        ArrayList mRenderItems = new ArrayList();
        ArrayList mAnchors = new ArrayList();
    }
}
