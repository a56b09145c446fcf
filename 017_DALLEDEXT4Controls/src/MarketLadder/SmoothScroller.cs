/*
 * Moves a LadderDisplay toward a target center price a few pixels at a time instead of jumping.
 * UpdateCenter stores the target and the latest bid and offer, and jumps straight to the target
 * when forced or on the first center it receives. A WinForms timer, started through Enabled, then
 * calls Scroll, which acts only in Smooth auto-track mode and outside Pit display mode. Scroll
 * works out the pixel distance to the target and steps toward it. It remembers the direction and
 * visible center price of the last step, so a partly scrolled row is finished before the direction
 * reverses.
 */
#region Using directives
using System;
using System.Windows.Forms;

using DALLEDEX.APIPlus;
#endregion

namespace DALLEDEX.T4Controls.MarketLadder
{
    #region class SmoothScroller

    internal class SmoothScroller : IDisposable
    {
        /// <summary>
        /// The sign matches the pixel direction: Down follows a positive scroll and Up a negative
        /// one.
        /// </summary>
        enum ScrollState
        {
            Up = -1,
            Centered = 0, 
            Down = 1,
        }

        private LadderDisplay mLadder;
        private Price? mCenterPrice;
        private Timer mScrollTimer;
        private DateTime mLastScrollTime = DateTime.MinValue;
        private Price? mLastBid = null;
        private Price? mLastOffer = null;
        /// <summary>
        /// Pixels per step; Scroll also caps this at the row height.
        /// </summary>
        private int mScrollDistance = 3;
        /// <summary>
        /// Minimum milliseconds between steps. The timer ticks at half this interval, so a due step
        /// waits at most about half an interval.
        /// </summary>
        private int mTimerInterval = 300;
        private bool mIsDisposed = false;
        /// <summary>
        /// Visible center price and direction of the previous step, used to detect whether a row
        /// was only partly scrolled.
        /// </summary>
        private Price? mLastScrollScaleCenter = null;
        private ScrollState mLastScrollDirection = ScrollState.Centered;

        public SmoothScroller(LadderDisplay ladder)
        {
            mLadder = ladder;			

            mScrollTimer = new System.Windows.Forms.Timer();
            mScrollTimer.Interval = mTimerInterval/2;
            mScrollTimer.Tick += new EventHandler(mScrollTimer_Tick);
        }

        public void Dispose()
        {
            if (!mIsDisposed)
            {
                mIsDisposed = true;
                if (mScrollTimer != null)
                {
                    mScrollTimer.Dispose();
                    mScrollTimer = null;
                }
            }
        }

        public bool Enabled
        {
            get { return mScrollTimer.Enabled; }
            set
            {
                if (mScrollTimer.Enabled != value)
                {
                    mScrollTimer.Enabled = value;
                }
            }
        }

        /// <summary>
        /// Scrolls one step in the Down direction when the scale reports a value offset of 0 for
        /// both the stored and the new center and the bid or offer has changed, then records the
        /// new center, bid and offer. With force, it recenters directly instead.
        /// </summary>
        public void UpdateCenter(Price? center, Price? bid, Price? offer, bool force)
        {
            if (center.HasValue  && !mCenterPrice.HasValue)
            {
                //first assign mCenterPrice when it's null
                mCenterPrice = center;
                force = true;
            }

            // A null price is passed as its default and a null offset counts as 0, so a missing
            // center takes part in the comparison as offset 0.
            int mCenterPriceScaleIndex = mLadder.PriceScale.ValueOffset(mCenterPrice.GetValueOrDefault()).GetValueOrDefault();
            int centerScaleIndex = mLadder.PriceScale.ValueOffset(center.GetValueOrDefault()).GetValueOrDefault();

            if (!force && mCenterPriceScaleIndex == 0 && centerScaleIndex == 0 &&
                ((bid != null && bid != mLastBid) || (offer != null && offer != mLastOffer)))
            {
                mLadder.ScrollDisplay(ScrollUnit.Pixels, mScrollDistance);
                mLastScrollDirection = ScrollState.Down;
                mLastScrollScaleCenter = mLadder.PriceScale.GetIndexPrice(mLadder.PriceScale.VisCenter);

                mLadder.OnLadderScrolled(mScrollDistance, LadderScroll.Auto);
            }

            // Both paths store the same values; only the forced path also recenters the display at
            // once.
            if (force)
            {
                mLadder.CenterDisplay(center.GetValueOrDefault());
                mCenterPrice = center;

                mLastBid = bid;
                mLastOffer = offer;
            }
            else
            {
                mCenterPrice = center;

                mLastBid = bid;
                mLastOffer = offer;
            }
        }

        private void mScrollTimer_Tick(object sender, EventArgs e)
        {
            Scroll(false);
        }

        /// <summary>
        /// Performs one step toward the stored center; force skips the time throttle but not the
        /// mode checks.
        /// </summary>
        public void Scroll(bool force)
        {
            try
            {
                if (mIsDisposed  ||  mScrollTimer == null)
                {
                    return;
                }

                if (mLadder.LadderProperties.AutoTrackMode != AutoTrackMode.Smooth)
                {
                    // Outside Smooth mode the timer stops itself, so it has to be enabled again
                    // once the mode returns.
                    mScrollTimer.Stop();
                    return;
                }

                if (!mCenterPrice.HasValue  &&  !mCenterPrice.HasValue)
                {
                    return;
                }

                // Steps are throttled to one per mTimerInterval milliseconds unless forced.
                if (force  ||  HighResolutionDateTime.Now > (mLastScrollTime.AddMilliseconds(mTimerInterval)))
                {
                    mLastScrollTime = HighResolutionDateTime.Now;

                    if (mLadder.LadderProperties.PriceDisplayMode != PriceDisplayMode.Pit)
                    {
                        int scrollDistance = Math.Min(mLadder.RowHeight, mScrollDistance);
                        int intervalSize = mLadder.PriceScale.IntervalSize;
                        Price? visCenter = mLadder.PriceScale.GetIndexPrice(mLadder.PriceScale.VisCenter);
                        int visOffset = mLadder.PriceScale.VisOffset;
                        int? visCenterIndex = mLadder.PriceScale.GetPriceIndex(visCenter.GetValueOrDefault());
                        int? centerIndex = mLadder.PriceScale.GetPriceIndex(mCenterPrice.Value);
                        // Pixel distance from the current view to the target. For example, with
                        // intervalSize 20, visible center index 5, target index 2 and visOffset 4,
                        // it is -(3*20 + 4) = -64, a negative scroll.
                        long amountToScroll = -1 * (long)((visCenterIndex.GetValueOrDefault() - centerIndex.GetValueOrDefault()) * intervalSize + Convert.ToDecimal(visOffset));

                        long scrollFinal = amountToScroll;
                        // Sometimes the target lies one way, the last step went the other way, and
                        // the view is still part way through the same row. Scrolling then
                        // continues the old way to finish that row; e.g. intervalSize 20 and
                        // visOffset 5 give 15 pixels in the previous direction.
                        if (amountToScroll > 0 && mLastScrollDirection == ScrollState.Up && visCenter.HasValue && visCenter == mLastScrollScaleCenter.Value && visOffset != 0)
                        {
                            scrollFinal = -1 * (intervalSize - Math.Abs(visOffset));
                        }
                        else if (amountToScroll < 0 && mLastScrollDirection == ScrollState.Down && visCenter.HasValue && visCenter == mLastScrollScaleCenter.Value && visOffset !=0)
                        {
                            scrollFinal = (intervalSize - Math.Abs(visOffset));
                        }

                        // The step is cut to the remainder so it lands exactly on a row boundary.
                        // In the -64 example the remainder is 4, so a 3-pixel step stays, but a
                        // remainder of 2 would make it 2.
                        if (Math.Abs(scrollFinal) % intervalSize != 0)
                        {
                            scrollDistance = Math.Min(scrollDistance, Convert.ToInt32(Math.Abs(scrollFinal) % intervalSize));
                        }

                        if (scrollFinal > 0)
                        {
                            mLadder.ScrollDisplay(ScrollUnit.Pixels, scrollDistance);
                            mLadder.OnLadderScrolled(scrollDistance, LadderScroll.Auto);

                            // A step that was finishing a row may reach a different visible
                            // center; the direction is then reset to Centered so the next step
                            // follows the real target. Otherwise this step's direction and
                            // starting center are recorded.
                            if (amountToScroll < 0 && mLastScrollDirection == ScrollState.Down && visCenter != mLastScrollScaleCenter.Value)
                            {
                                mLastScrollDirection = ScrollState.Centered;
                            }
                            else
                            {
                                mLastScrollDirection = ScrollState.Down;
                                mLastScrollScaleCenter = visCenter;
                            }
                        }
                        else if (scrollFinal < 0)
                        {
                            mLadder.ScrollDisplay(ScrollUnit.Pixels, -scrollDistance);
                            mLadder.OnLadderScrolled(-scrollDistance, LadderScroll.Auto);
                            // Here the visible center and offset are read again after the step, so
                            // the comparison and the recorded center use the new position.
                            visCenter = mLadder.PriceScale.GetIndexPrice(mLadder.PriceScale.VisCenter);
                            visOffset = mLadder.PriceScale.VisOffset;

                            if (amountToScroll > 0 && mLastScrollDirection == ScrollState.Up && visCenter != mLastScrollScaleCenter.Value)
                            {
                                mLastScrollDirection = ScrollState.Centered;
                            }
                            else
                            {
                                mLastScrollDirection = ScrollState.Up;
                                mLastScrollScaleCenter = visCenter;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are traced and swallowed, so a failing step never escapes the timer's
                // Tick handler.
                Tracing.ErrorTrace("SmoothScroller.Scroll(), Error: {0}", e);
            }
        }
    }
    #endregion
}
