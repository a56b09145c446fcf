// Stand-in for Excel as the host of the 002 add-in (T4RTDExcelDNA): a sheet of a few cells with the
// add-in's worksheet functions, recalculated, as Excel does on each RTD update, until every cell
// has its value or the wait is over; then the values are printed and the RTD server is closed.
// Run it beside the front-end with its RTD server on (it listens on 127.0.0.1:111NN).
using System;
using System.Collections.Generic;
using System.Threading;
using ExcelDna.Integration;
using T4RTDExcelDNA;

namespace ExcelHost
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            // ExcelHost [account [exchange contract market [missing-market]]] [--wait seconds]
            List<string> loArgs = new(args);
            int liWait = 60;
            int liWaitArg = loArgs.IndexOf("--wait");
            if (liWaitArg >= 0 && liWaitArg + 1 < loArgs.Count)
            {
                liWait = int.Parse(loArgs[liWaitArg + 1]);
                loArgs.RemoveRange(liWaitArg, 2);
            }
            string lsAccount = loArgs.Count > 0 ? loArgs[0] : "SI-1001";
            string lsExchange = loArgs.Count > 3 ? loArgs[1] : "CME_Eq";
            string lsContract = loArgs.Count > 3 ? loArgs[2] : "ES";
            string lsMarket = loArgs.Count > 3 ? loArgs[3] : "XCME_Eq ES (M27)";
            string lsMissing = loArgs.Count > 4 ? loArgs[4] : "XCME_Eq ES (Z99)";

            var loCells = new List<(string Formula, Func<object> Function)>
            {
                ("=T4.Connection()", () => Functions.Connection()),
                ($"=T4.Market.Description(\"{lsExchange}\",\"{lsContract}\",\"{lsMarket}\")", () => Functions.Market_Description(lsExchange, lsContract, lsMarket)),
                ($"=T4.Market.LastTrade(\"{lsExchange}\",\"{lsContract}\",\"{lsMarket}\")", () => Functions.Market_LastTrade(lsExchange, lsContract, lsMarket)),
                ($"=T4.Market.BestBid(\"{lsExchange}\",\"{lsContract}\",\"{lsMarket}\")", () => Functions.Market_BestBid(lsExchange, lsContract, lsMarket)),
                ($"=T4.Market.BestOffer(\"{lsExchange}\",\"{lsContract}\",\"{lsMarket}\")", () => Functions.Market_BestOffer(lsExchange, lsContract, lsMarket)),
                ($"=T4.Account.Balance(\"{lsAccount}\")", () => Functions.Account_Balance(lsAccount)),
                ($"=T4.Position.Net(\"{lsAccount}\",\"{lsExchange}\",\"{lsContract}\",\"{lsMarket}\")", () => Functions.Position_Net(lsAccount, lsExchange, lsContract, lsMarket)),
                ($"=T4.Market.LastTrade(\"{lsExchange}\",\"{lsContract}\",\"{lsMissing}\")", () => Functions.Market_LastTrade(lsExchange, lsContract, lsMissing)),
            };

            object[] loValues = new object[loCells.Count];
            DateTime ldEnd = DateTime.Now.AddSeconds(liWait);
            bool lbDone;
            do
            {
                for (int i = 0; i < loCells.Count; i++)
                {
                    loValues[i] = loCells[i].Function();
                }
                lbDone = Array.TrueForAll(loValues, Ready);
                if (!lbDone) Thread.Sleep(250);
            }
            while (!lbDone && DateTime.Now < ldEnd);

            for (int i = 0; i < loCells.Count; i++)
            {
                Console.WriteLine("{0} -> {1}", loCells[i].Formula, loValues[i]);
            }

            XlCall.RTDTerminateAll();
            return lbDone ? 0 : 1;
        }

        /// <summary>
        /// A cell is ready once it shows more than the placeholder, the link's progress or the
        /// answer a market field gets before the market's details are in.
        /// </summary>
        private static bool Ready(object value)
        {
            string lsText = value as string;
            return value != null && lsText != "--" && lsText != "" &&
                (lsText == null || ((!lsText.StartsWith("RTD Connect") || lsText.Contains("Accepted")) && !lsText.StartsWith("Invalid Field")));
        }
    }
}
