using System;
using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// Exposes a window of a shared ArrayList of market mode changes for enumeration, without
    /// copying the list. The window is either the whole list or the entries around a TimeRange. The
    /// range constructor binary-searches both bounds and steps each one back while the entry's time
    /// is after the bound. It then widens the window by one entry at the start, and at the end only
    /// if room allows. GetEnumerator walks only that window. The searches rely on the list being
    /// sorted by time.
    /// </summary>
    internal class MarketModeCollection : IEnumerable
    {
        private ArrayList mModes;
        private int mStartIndex, mCount;

        public MarketModeCollection(ArrayList modes)
        {
            mModes = modes;
            mStartIndex = 0;
            mCount = mModes.Count;
        }

        public MarketModeCollection(ArrayList modes, TimeRange range)
        {
            mModes = modes;

            // An empty range or an empty list gives an empty window, which also keeps the code
            // below from indexing into an empty list.
            if (range.IsEmpty || modes.Count == 0)
            {
                mStartIndex = 0;
                mCount = 0;
            }
            else
            {
                // Worked case: changes at 9:00, 10:00 and 11:00, range 10:30 to 12:00. The start
                // misses with complement 2 and steps back to index 1, then widens to 0. The end
                // complement 3 is clamped to 2 and is not widened, because 2 is not below Count -
                // 2 = 1. The window is indices 0 to 2, with a count of 3.
                int startIndex = modes.BinarySearch(range.StartTime, new DataPointComparer());
                int endIndex = modes.BinarySearch(range.EndTime, new DataPointComparer());

                if (startIndex < 0)
                {
                    startIndex = ~startIndex;   // Get 2's complement using unary complement
                    // A complement past the end means every entry is before the bound. Clamping to
                    // the last entry keeps the read below inside the list.
                    if (startIndex >= modes.Count)
                        startIndex = modes.Count - 1;

                    // An entry that is not a MarketModeChange becomes null through "as", which
                    // ends the walk at that index.
                    MarketModeChange mode = modes[startIndex] as MarketModeChange;

                    // Go back until event time is before start time
                    while (mode != null && mode.Time > range.StartTime)
                    {
                        startIndex--;

                        // When the walk reaches index 0, that entry is taken without reading its
                        // time.
                        if (startIndex > 0)
                            mode = modes[startIndex] as MarketModeChange;
                        else
                        {
                            startIndex = 0;
                            mode = null;
                        }
                    }
                }

                if (endIndex < 0)
                {
                    endIndex = ~endIndex;   // Get 2's complement using unary complement
                    if (endIndex >= modes.Count)
                        endIndex = modes.Count - 1;

                    MarketModeChange mode = modes[endIndex] as MarketModeChange;

                    // Go back until event time is before end time
                    while (mode != null && mode.Time > range.EndTime)
                    {
                        endIndex--;
                        if (endIndex > 0)
                            mode = modes[endIndex] as MarketModeChange;
                        else
                        {
                            endIndex = 0;
                            mode = null;
                        }
                    }
                }

                // Decrement start index to include the marketmode prior to the range
                if (startIndex > 0)
                    startIndex--;

                // Increment end index to include the marketmode after the range
                if (endIndex < modes.Count - 2)
                    endIndex++;

                mStartIndex = startIndex;
                // The count includes both ends, so indices 0 to 2 give 3.
                mCount = endIndex - startIndex + 1;
            }
        }

        #region IEnumerable Members

        public IEnumerator GetEnumerator()
        {
            // ArrayList enumerates only mCount items from mStartIndex. If the shared list has
            // shrunk below that window, ArrayList throws here.
            return mModes.GetEnumerator(mStartIndex, mCount);
        }

        #endregion
    }
}
