using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader.Execution
{
    /// <summary>
    /// Ratios must be nonzero, since every quantity divides by them. A leg count of zero makes
    /// every quantity 0.
    /// </summary>
    internal class FillCalc
    {
        PriceQuotes[] mLegFills;
        int[] mLegRatios;

        public FillCalc(Market market, SpreadLegDefinition[] legdefs, bool reduce = false)
        {
            int[] legratios = legdefs.Select(d => d.TradeRatio).ToArray();
            // Dividing by the common divisor makes ratios 2:4 act as 1:2. One spread unit then
            // needs fewer lots, which changes every quantity below.
            if (reduce)
            {
                int gcd = MathUtil.GCD(legratios);
                if (gcd > 1)
                    for (int i = 0; i < legratios.Length; i++)
                        legratios[i] = legratios[i] / gcd;
            }
            mLegFills = new PriceQuotes[legdefs.Length];
            for (int i = 0; i < legdefs.Length; i++)
                mLegFills[i] = new PriceQuotes(market, legdefs[i].LegSide);
            mLegRatios = legratios;
        }

        public FillCalc(Market market, int[] legratios, BuySell[] legsides, bool reduce = false)
        {
            if (reduce)
            {
                var gcd = MathUtil.GCD(legratios);
                if (gcd > 1)
                    for (int i = 0; i < legratios.Length; i++)
                        legratios[i] = legratios[i]/gcd;
            }
            mLegFills = new PriceQuotes[legratios.Length];
            for (int i = 0; i < legratios.Length; i++)
                mLegFills[i] = new PriceQuotes(market, legsides[i]);
            mLegRatios = legratios;
        }

        /// <summary>
        /// Get the Price quotes object for the given leg index.
        /// </summary>
        public PriceQuotes this[int legIndex] { get { return mLegFills[legIndex]; } }

        /// <summary>
        /// Enumerate the collection of Price quotes for this fill caluculator's legs.
        /// </summary>
        public IEnumerable<PriceQuotes> LegQuotes
        {
            get
            {
                foreach (PriceQuotes mLegFill1 in mLegFills)
                    yield return mLegFill1;
            }
        }

        /// <summary>
        /// Indicate whether the fill states are balanced.
        /// Balanced means that all legs of a trade order are filled (or they have extra fills).
        /// </summary>
        public bool Balanced { get { return UnbalancedQty == 0; } }

        /// <summary>
        /// Returns the most balanced qty portion of all fill results.
        /// </summary>
        public int BalancedQty {
            get
            {
                int numberOfLegs = mLegFills.Length;
                var adjqtys = new int[numberOfLegs];
                int adjqty = 0;
                for (int i = 0; i < numberOfLegs; i++)
                {
                    // Integer division counts only whole spread units on this leg. With ratio 2
                    // and 5 filled, the leg gives 2 units and the fifth lot stays unbalanced.
                    adjqtys[i] = (mLegFills[i].TotalVolume / mLegRatios[i]);
                    if (i == 0)
                        adjqty = adjqtys[i];
                    else
                        adjqty = Math.Min(adjqty, adjqtys[i]);
                }
                return adjqty;
            }
        }

        /// <summary>
        /// CInidcates the difference between the smallest vs. largest balanced qty across all legs
        /// </summary>
        public int UnbalancedQty
        {
            get
            {
                var numberOfLegs = mLegFills.Length;
                var bal = 0;
                var ubal = 0;
                //determine minimal adjusted qty for all legs
                for (int i = 0; i < numberOfLegs; i++)
                {
                    var b = mLegFills[i].TotalVolume / mLegRatios[i];
                    // Rounding up counts a partly filled unit as started. With ratio 2 and 5
                    // filled it gives 3 here, against 2 in the balanced count.
                    var u = (int)Math.Ceiling((double)mLegFills[i].TotalVolume / (double)mLegRatios[i]);
                    if (i == 0)
                    {
                        bal = b;
                        ubal = u;
                    }
                    else
                    {
                        bal = Math.Min(bal, b);
                        ubal = Math.Max(ubal, u);
                    }
                }
                // This is zero only when every leg's fills are an exact multiple of its ratio and
                // all legs hold the same number of units. One stray lot on any leg makes it
                // nonzero.
                return ubal - bal;
            }
        }

        /// <summary>
        /// Returns the max of all balanced fill qtys, whether each leg is yet to be completed or not.
        /// </summary>
        public int PartialQty
        {
            get
            {
                var numberOfLegs = mLegFills.Length;
                int qty = 0;
                //determine maximal unbalanced qty for all legs
                for (int i = 0; i < numberOfLegs; i++)
                {
                    var u = (int)Math.Ceiling((double)mLegFills[i].TotalVolume / (double)mLegRatios[i]);
                    if (i == 0)
                        qty = u;
                    else
                        qty = Math.Max(qty, u);
                }
                return qty;
            }
        }

        /// <summary>
        /// Enumerates the unbalanced qtys for each leg
        /// </summary>
        public int[] GetUnbalancedQtys()
        {
            // Returns an empty array, not an array of zeros, when nothing is out of balance.
            // Callers must handle a length of zero.
            if (Balanced)
                return new int[0];
            int numberOfLegs = mLegFills.Length;
            var unbalqtys = new int[numberOfLegs];
            var max = PartialQty;
            // enumerate max vs. (balanced qty * leg ratio)
            for (int i = 0; i < mLegFills.Length; i++)
                unbalqtys[i] = max * mLegRatios[i] - mLegFills[i].TotalVolume;
            return unbalqtys;
        }

        /// <summary>
        /// Takes the balanced fill qty from each fill calc. 
        /// Then it returns the spread qty and Price quotes for each leg associated with that qty
        /// </summary>
        public Tuple<int, PriceQuotes[]> TakeBalancedFills(bool pbSorted = true)
        {
            var balancedQty = BalancedQty;
            if (balancedQty > 0)
            {
                PriceQuotes[] fills = new PriceQuotes[mLegFills.Length];
                for (int i = 0; i < mLegFills.Length; i++)
                {

                    // Each leg hands over exactly its ratio times the balanced count, so the
                    // spread stays in proportion. Any extra fills remain in mLegFills for later
                    // calls.
                    fills[i] = mLegFills[i].Take(balancedQty * mLegRatios[i], pbSorted);
                }
                return new Tuple<int, PriceQuotes[]>(balancedQty, fills);
            }
            else
                return new Tuple<int, PriceQuotes[]>(0, new PriceQuotes[0]);
        }





    }
}
