/*
 * Builds a plain-text execution report for a strategy order from entries that each write
 * themselves into a shared StringBuilder. ExecutionLog holds entries in append order and writes
 * them out in that order. Because it is also an ILogEntry, a log can be nested inside another log.
 * The entry types snapshot their data at different times: the definition and order entries format
 * their text when constructed, the text entry keeps its text, and the plan log stores remarks,
 * formatting them only when reported.
 */
using System;
using System.Collections.Generic;
using System.Text;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;

namespace DALLEDEX.T4Spreader.Execution.Report
{
    /// <summary>
    /// The execution report of one strategy order: its entries in the order they were appended.
    /// </summary>
    internal class ExecutionLog : ILogEntry
    {
        /// <summary>
        /// The list itself is the lock object, and both Append and GetReport take it. An append
        /// from another thread waits until a report in progress finishes.
        /// </summary>
        private readonly List<ILogEntry> mEntries = new List<ILogEntry>();

        public void Append(ILogEntry entry)
        {
            lock (mEntries)
                mEntries.Add(entry);
        }

        public void Append(string format, params object[] args)
        {
            // With no arguments the format is stored as-is, so literal braces in plain text do not
            // reach String.Format. For example, Append("vol {0}", 5) stores "vol 5".
            Append(new TextReportEntry(args == null || args.Length == 0 ? format : String.Format(format, args)));
        }

        public void GetReport(StringBuilder sb)
        {
            lock (mEntries)
                foreach (ILogEntry entry in mEntries)
                    entry.GetReport(sb);
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            GetReport(sb);
            return sb.ToString();
        }
    }

    /// <summary>
    /// The plan of one submission: the strategy's remarks, remarks per leg and the leg quotes to
    /// be sent.
    /// </summary>
    internal class ExecutionPlanLog : ILogEntry
    {
        private readonly SpreaderMarket mMarket;
        /// <summary>
        /// This is captured at construction, so the report header shows when the plan log was
        /// created, not when it is reported.
        /// </summary>
        private readonly DateTime mTime = DateTime.Now;
        private readonly List<string> mText = new List<string>();
        /// <summary>
        /// The sorted keys make leg remarks print in ascending leg order, whatever the order of the
        /// calls. Within one leg, remarks keep their append order. Unlike ExecutionLog, this class
        /// takes no lock.
        /// </summary>
        private readonly SortedDictionary<int, List<string>> mLegText = new SortedDictionary<int, List<string>>();

        public ExecutionPlanLog(SpreaderMarket market)
        {
            mMarket = market;
        }

        public PriceQuotes[] ExecutionPlan { get; set; }

        public void Append(string text)
        {
            mText.Add(text);
        }

        public void Append(int leg, string format, params object[] args)
        {
            List<string> text;
            if (!mLegText.TryGetValue(leg, out text))
                mLegText[leg] = text = new List<string>();
            text.Add(args == null || args.Length == 0 ? format : String.Format(format, args));
        }

        public void GetReport(StringBuilder sb)
        {
            // The market ID is omitted when no market was given.
            sb.AppendLine("Execution plan " + mTime.ToString("HH:mm:ss.fff") + (mMarket != null ? " [" + mMarket.MarketID + "]" : ""));
            foreach (string text in mText)
                sb.AppendLine("  " + text);
            foreach (KeyValuePair<int, List<string>> leg in mLegText)
                foreach (string text in leg.Value)
                    sb.AppendLine("  Leg " + leg.Key + ": " + text);
            if (ExecutionPlan != null)
            {
                for (int i = 0; i < ExecutionPlan.Length; i++)
                {
                    PriceQuotes quotes = ExecutionPlan[i];
                    // A null slot is skipped, but i still advances, so printed leg numbers match
                    // plan positions. A plan [q0, null, q2] prints Leg 0 and Leg 2.
                    if (quotes == null)
                        continue;
                    sb.Append("  Leg " + i + " " + quotes.Side + ":");
                    foreach (PriceQuote quote in quotes)
                        sb.Append(" " + quote.Volume + "@" + (quote.Price.HasValue ? quote.Price.Value.ToString() : "-"));
                    sb.AppendLine();
                }
            }
        }
    }

    /// <summary>The strategy definition an order works on, with its legs.</summary>
    internal class SpreadDefReportEntry : ILogEntry
    {
        private readonly string mText;

        public SpreadDefReportEntry(SpreaderMarket market)
        {
            StringBuilder sb = new StringBuilder();
            if (market != null && market.SpreadDefinition != null)
            {
                sb.AppendLine("Strategy: " + market.SpreadDefinition.Description + " (" + market.SpreadDefinition.SyntheticID + ") Market: " + market.MarketID);
                for (int i = 0; i < market.SpreadDefinition.Legs.Count; i++)
                {
                    var leg = market.SpreadDefinition.Legs[i];
                    // This uses the leg market's ID when LegMarkets has an entry at i. Otherwise
                    // it falls back to the leg definition's MarketID.
                    string legMarket = market.LegMarkets != null && i < market.LegMarkets.Count ? market.LegMarkets[i].Market.MarketID : leg.MarketID;
                    sb.AppendLine("  Leg " + i + ": " + leg.LegSide + " " + leg.TradeRatio + " x " + leg.ExchangeID + " " + leg.ContractID + " " + legMarket);
                }
            }
            // With a null market or definition, the text is empty.
            mText = sb.ToString();
        }

        public void GetReport(StringBuilder sb)
        {
            // Append is used because every line in mText already ends with a newline.
            sb.Append(mText);
        }
    }

    /// <summary>The strategy order as submitted.</summary>
    internal class SpreadOrderReportEntry : ILogEntry
    {
        private readonly string mText;

        public SpreadOrderReportEntry(Order order)
        {
            // A null order stores an empty string, which GetReport still writes as a blank line.
            mText = order == null ? "" : "Order: " + order.UniqueID + " " + order.BuySell + " " + order.CurrentVolume + "@" + order.CurrentLimitPrice + " " + order.PriceType + " " + order.TimeType;
        }

        public void GetReport(StringBuilder sb)
        {
            sb.AppendLine(mText);
        }
    }

    /// <summary>One line of text with its time.</summary>
    internal class TextReportEntry : ILogEntry
    {
        private readonly DateTime mTime = DateTime.Now;
        private readonly string mText;

        public TextReportEntry(string text)
        {
            mText = text;
        }

        public void GetReport(StringBuilder sb)
        {
            sb.AppendLine(mTime.ToString("HH:mm:ss.fff") + " " + mText);
        }
    }
}
