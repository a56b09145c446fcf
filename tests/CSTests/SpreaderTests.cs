using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Xml;
using DALLEDEX;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Quoting;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// 020 Spreader: strategy definitions (legs, validation, formula, copy, XML form).
    /// </summary>
    public class SpreaderTests
    {
        private static SpreadDefinition TwoLegSpread(string id = "S/TEST1")
        {
            SpreadDefinition def = new SpreadDefinition(id) { Description = "ES-NQ" };
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "ES") { LegSide = BuySell.Buy, TradeRatio = 1 });
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "NQ") { LegSide = BuySell.Sell, TradeRatio = 2 });
            return def;
        }

        [Fact]
        public void TwoLegSpreadIsValidAndWrittenWithItsLegs()
        {
            SpreadDefinition def = TwoLegSpread();

            Assert.Equal("", def.Validate);
            Assert.Equal("L1 - L2", def.StrategyFormula);
            Assert.All(def.Legs, l => Assert.Same(def, l.OwnerStrategy));

            XmlDocument doc = new XmlDocument();
            doc.LoadXml(def.ToXML());
            XmlElement spread = doc.DocumentElement;
            Assert.Equal("S/TEST1", spread.GetAttribute("id"));
            Assert.Equal("ES-NQ", spread.GetAttribute("Description"));
            var legs = spread.SelectNodes("Leg").Cast<XmlElement>().ToList();
            Assert.Equal(new[] { "ES", "NQ" }, legs.Select(l => l.GetAttribute("ContractID")));
            Assert.Equal(new[] { "Buy", "Sell" }, legs.Select(l => l.GetAttribute("LegSide")));
            Assert.Equal("2", legs[1].GetAttribute("TradeRatio"));
            Assert.NotNull(spread.SelectSingleNode("BackOut"));
        }

        [Fact]
        public void ValidationNamesTheFirstBrokenRule()
        {
            Assert.Equal(SpreadDefinitionValidationResult.NoLegs, SpreadDefinition.ValidateSpread(new SpreadDefinition("S/EMPTY"), false));

            SpreadDefinition sameMarket = new SpreadDefinition("S/SAME");
            sameMarket.AddLeg(new SpreadLegDefinition("CME_Eq", "ES", "ESZ6"));
            sameMarket.AddLeg(new SpreadLegDefinition("CME_Eq", "ES", "ESZ6") { LegSide = BuySell.Sell });
            Assert.Equal(SpreadDefinitionValidationResult.LegsWithSameMarket, SpreadDefinition.ValidateSpread(sameMarket, false));
            Assert.Equal("One or more legs have the same market", sameMarket.Validate);

            SpreadDefinition calendar = new SpreadDefinition("S/CAL");
            calendar.AddLeg(new SpreadLegDefinition("CME_Eq", "ES"));
            calendar.AddLeg(new SpreadLegDefinition("CME_Eq", "ES") { LegSide = BuySell.Sell });
            Assert.Equal(SpreadDefinitionValidationResult.LegsWithSameMarketForContractId, SpreadDefinition.ValidateSpread(calendar, false));
            calendar.MarketGeneration = MarketGeneration.SequentialCalendars;
            Assert.Equal("", calendar.Validate);

            SpreadDefinition brackets = TwoLegSpread();
            brackets.EnabledAdvancedPricing = true;
            brackets.Legs[0].LegBracket = AssociativeOperator.Open;
            Assert.Equal(SpreadDefinitionValidationResult.LegBracketsUnbalanced, SpreadDefinition.ValidateSpread(brackets, false));
            brackets.Legs[1].LegBracket = AssociativeOperator.Close;
            Assert.Equal("", brackets.Validate);

            SpreadDefinition pricingLeg = TwoLegSpread();
            pricingLeg.QuotationPricingParameters.Leg = 3;
            Assert.Equal(SpreadDefinitionValidationResult.InvalidMarketDetailsLeg, SpreadDefinition.ValidateSpread(pricingLeg, false));
        }

        [Fact]
        public void FormulaFollowsQuotationMethodOperatorsAndMultipliers()
        {
            SpreadDefinition def = TwoLegSpread();
            def.Legs[0].LegMultiplier = 2m;
            Assert.Equal("2*L1 - L2", def.StrategyFormula);

            def.QuotationMethod = QuotationMethod.Ratio;
            Assert.Equal("2*L1 / L2", def.StrategyFormula);

            def.EnabledAdvancedPricing = true;
            def.Legs[1].LegOperator = PricingOperator.Multiplication;
            def.Legs[0].LegBracket = AssociativeOperator.Open;
            def.Legs[1].LegBracket = AssociativeOperator.Close;
            Assert.Equal("(2*L1 * L2)", def.StrategyFormula);

            def.StrategyFormulaOverride = true;
            def.StrategyFormula = "L1*L2";
            Assert.Equal("L1*L2", def.StrategyFormula);
            Assert.Equal(2, def.StrategyOperations.Count);
            Assert.Equal(new[] { 0, 1 }, def.StrategyOperations.Select(o => o.LegIndex));
        }

        [Fact]
        public void CopyIsASeparateStrategyWithEqualLegs()
        {
            SpreadDefinition def = TwoLegSpread();
            def.BackoutStrategy.AtMarketPrice = true;
            SpreadDefinition copy = def.Copy("S/COPY");

            Assert.Equal("S/COPY", copy.SyntheticID);
            Assert.Equal(StrategyCreation.Cloned, copy.Creation);
            Assert.Equal(def.Legs, copy.Legs);
            Assert.All(copy.Legs, l => Assert.Same(copy, l.OwnerStrategy));
            Assert.True(copy.BackoutStrategy.AtMarketPrice);

            copy.Legs[1].LegSide = BuySell.Buy;
            copy.BackoutStrategy.Enabled = false;
            Assert.Equal(BuySell.Sell, def.Legs[1].LegSide);
            Assert.True(def.BackoutStrategy.Enabled);
        }

        [Fact]
        public void AnEditedCopyReportsTheKindOfChange()
        {
            SpreadDefinition def = TwoLegSpread();

            SpreadDefinition sideChanged = def.Copy(def.SyntheticID);
            sideChanged.Legs[1].LegSide = BuySell.Buy;
            Assert.Equal(SpreadChange.MarketDefinition, SpreadChangeAttribute.CompareForChange(def, sideChanged));

            SpreadDefinition backout = def.Copy(def.SyntheticID);
            backout.BackoutStrategy.Enabled = false;
            Assert.Equal(SpreadChange.Execution, SpreadChangeAttribute.CompareForChange(def, backout));

            SpreadDefinition legAdded = def.Copy(def.SyntheticID);
            legAdded.AddLeg(new SpreadLegDefinition("CME_Eq", "YM"));
            Assert.Equal(SpreadChange.Markets, SpreadChangeAttribute.CompareForChange(def, legAdded) & SpreadChange.Markets);

            Assert.Equal(SpreadChange.None, SpreadChangeAttribute.CompareForChange(def, def.Copy(def.SyntheticID)));
        }

        /// <summary>
        /// The pricer a strategy market makes (internal, so made by reflection, here without a
        /// market: decimal pricing and no pricing events): a first leg at zero seeds the price and
        /// divides nothing, whether ratio or a dividing operator makes it the dividend.
        /// </summary>
        [Fact]
        public void AFirstLegAtZeroSeedsTheStrategyPrice()
        {
            SpreadDefinition def = TwoLegSpread();
            def.QuotationMethod = QuotationMethod.Ratio;
            LegMarket[] legs = def.Legs.Select(l => new LegMarket(l, null)).ToArray();
            var pricer = (DALLEDEX.T4Spreader.Quoting.IPriceCalc)Activator.CreateInstance(
                typeof(Spreader).Assembly.GetType("DALLEDEX.T4Spreader.Quoting.GenericPriceCalc"), null, legs, def);
            PriceQuote[] quotes = { new PriceQuote(null, new Price(0m), 1, BuySell.Buy), new PriceQuote(null, new Price(40m), 1, BuySell.Sell) };

            Assert.Equal(new Price(0m), pricer.ComputeImpliedPrice(BuySell.Buy, quotes, false));
            def.Legs[0].LegOperator = PricingOperator.Division;
            Assert.Equal(new Price(0m), pricer.ComputeImpliedPrice(BuySell.Buy, quotes, false));
            def.QuotationMethod = QuotationMethod.Price;
            Assert.Equal(new Price(-40m), pricer.ComputeImpliedPrice(BuySell.Buy, quotes, false));
        }

        /// <summary>
        /// A component's trace filter (internal, so made by reflection), with the spreader's
        /// tracing forced on: None silences the component, Error lets errors alone through.
        /// </summary>
        [Fact]
        public void ComponentTraceAtNoneWritesNothing()
        {
            Type tracing = typeof(Spreader).Assembly.GetType("DALLEDEX.T4Spreader.Tracing");
            Type component = tracing.GetNestedType("ComponentTrace", BindingFlags.NonPublic);
            Type level = component.GetNestedType("TraceLevel");
            PropertyInfo force = tracing.GetProperty("ForceTraceInfo");
            StringWriter written = new StringWriter();
            System.Diagnostics.TextWriterTraceListener listener = new System.Diagnostics.TextWriterTraceListener(written);
            bool forced = (bool)force.GetValue(null);
            force.SetValue(null, true);
            System.Diagnostics.Trace.Listeners.Add(listener);
            try
            {
                foreach (string name in new[] { "None", "Error" })
                {
                    object trace = Activator.CreateInstance(component, Enum.Parse(level, name));
                    component.GetMethod("ErrorTrace", new[] { typeof(string) }).Invoke(trace, new object[] { "component error at " + name });
                    component.GetMethod("WarnTrace", new[] { typeof(string) }).Invoke(trace, new object[] { "component warning at " + name });
                }
            }
            finally
            {
                System.Diagnostics.Trace.Listeners.Remove(listener);
                force.SetValue(null, forced);
            }
            string text = written.ToString();
            Assert.DoesNotContain("at None", text);
            Assert.Contains("component error at Error", text);
            Assert.DoesNotContain("component warning at Error", text);
        }
    }

    /// <summary>
    /// 020 Spreader with a Host logged in to the stand-in trading server (stubs/TradingServer):
    /// a custom strategy on ES and NQ defined, saved, priced from the leg books and traded; a
    /// strategy whose second leg is rejected reverses its filled first leg; the strategy market's
    /// messages reach the Host new.
    /// </summary>
    public class SpreaderHostTests
    {
        private static readonly object StandInLock = new object();

        private static object StartStandInServer()
        {
            string dir = Path.GetDirectoryName(new Uri(typeof(SpreaderHostTests).Assembly.CodeBase).LocalPath);
            while (!Directory.Exists(Path.Combine(dir, "stubs", "TradingServer")))
                dir = Path.GetDirectoryName(dir);
            var asm = System.Reflection.Assembly.LoadFrom(Path.Combine(dir, "stubs", "TradingServer", "bin", "Debug", "TradingServer.exe"));
            var data = asm.GetType("TradingServer.ServerData").GetMethod("Load", new[] { typeof(string) }).Invoke(null, new object[] { Path.Combine(dir, "stubs", "TradingServer", "TradingServerData.xml") });
            dynamic server = Activator.CreateInstance(asm.GetType("TradingServer.Server"), data);
            // The server list address is fixed (8088): another test class may hold it for a while.
            DateTime end = DateTime.UtcNow.AddSeconds(300);
            while (true)
            {
                try
                {
                    server.Start(8088, 0);
                    return server;
                }
                catch (Exception) when (DateTime.UtcNow < end)
                {
                    Thread.Sleep(500);
                }
            }
        }

        private static bool WaitFor(Func<bool> check, int milliseconds = 20000)
        {
            DateTime end = DateTime.UtcNow.AddMilliseconds(milliseconds);
            while (!check())
            {
                if (DateTime.UtcNow > end) return false;
                Thread.Sleep(20);
            }
            return true;
        }

        private static void WithHost(Action<Host> body)
        {
            lock (StandInLock)
            {
                dynamic server = StartStandInServer();
                Host host = null;
                try
                {
                    bool loggedIn = false;
                    host = new Host(APIServerType.Simulator, "SpreaderTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123");
                    host.LoginSuccess += () => loggedIn = true;
                    Assert.True(WaitFor(() => loggedIn), "no login");
                    Assert.True(WaitFor(() => host.AccountData.Accounts["00000000-0000-0000-0000-000000001001"] != null && host.AccountData.Accounts["00000000-0000-0000-0000-000000001001"].Complete), "account not complete");
                    body(host);
                }
                finally
                {
                    host?.Dispose();
                    server.Dispose();
                }
            }
        }

        private static SpreadDefinition EsNq()
        {
            SpreadDefinition def = new SpreadDefinition(Spreader.GetUniqueSpreadID()) { Description = "ES-NQ" };
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "ES", "XCME_Eq ES (M27)") { LegSide = BuySell.Buy });
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "NQ", "XCME_Eq NQ (M27)") { LegSide = BuySell.Sell });
            return def;
        }

        [Fact]
        public void StrategyIsDefinedSavedPricedFromTheLegBooksTradedThroughItsLegsAndAFailedLegReversed()
        {
            WithHost(host =>
            {
                XmlDocument settings = new XmlDocument();
                settings.LoadXml("<Settings/>");
                Spreader.InitializeSpreader(host, settings.DocumentElement);
                Assert.IsType<DALLEDEX.T4Spreader.SpreaderHost>(host.SpreaderHost);
                Assert.IsType<SpreaderExchange>(host.MarketData.Exchanges["SYN"]);

                SpreadDefinition def = EsNq();
                Assert.Equal("", Spreader.AddUpdateSpread(def));
                Assert.Same(def, Spreader.GetStrategy(def.SyntheticID));

                Spreader.SaveSpreaderSettings(settings.DocumentElement);
                XmlElement saved = (XmlElement)settings.SelectSingleNode("/Settings/ClientSpreader/Spread[@id='" + def.SyntheticID + "']");
                Assert.NotNull(saved);
                Assert.Equal(new[] { "ES", "NQ" }, saved.SelectNodes("Leg").Cast<XmlElement>().Select(l => l.GetAttribute("ContractID")));

                // The strategy market (ES Jun27 - NQ Jun27) is quoted from the leg books: buying
                // the spread buys ES at its offer and sells NQ at its bid.
                SpreaderMarket snapshots = Spreader.StartStrategySnapshots(def);
                Assert.NotNull(snapshots);
                MarketLoader spreadLoader = host.MarketData.GetMarket("SYN", def.SyntheticID, snapshots.MarketID, false);
                Assert.True(WaitFor(() => spreadLoader.Complete && spreadLoader.Market != null), "strategy market not in the host");
                Market spread = spreadLoader.Market;
                Assert.IsType<SpreaderMarket>(spread);
                // Watched like a trading window watches it: the book is kept while the market
                // checks its subscribers.
                spread.MarketCheckSubscription += (Market m, ref DepthBuffer buffer, ref DepthLevels levels) =>
                {
                    buffer = m.DepthSubscribeAtLeast(DepthBuffer.Book_Trades, buffer);
                    levels = m.DepthSubscribeAtLeast(DepthLevels.All, levels);
                };
                spread.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All);
                Market es = LoadMarket(host, "ES", "XCME_Eq ES (M27)");
                Market nq = LoadMarket(host, "NQ", "XCME_Eq NQ (M27)");
                MarketDepth quoted = null;
                Assert.True(WaitFor(() =>
                {
                    MarketDepth d = quoted = spread.GetDepth(), e = es.GetDepth(), n = nq.GetDepth();
                    return !d.BestBid.IsEmpty && !d.BestOffer.IsEmpty && !e.BestBid.IsEmpty && !n.BestOffer.IsEmpty
                        && d.BestBid.Price == e.BestBid.Price - n.BestOffer.Price
                        && d.BestOffer.Price == e.BestOffer.Price - n.BestBid.Price;
                }), "spread book does not follow the leg books: " + spread.GetDepth().BestBid + " / " + spread.GetDepth().BestOffer);

                // Buying one spread at its offer buys one ES and sells one NQ; the account then
                // shows the spread position. The limit leaves the room a trader who wants the fill
                // leaves: each leg book moves a tick a half second, a leg's answer can take seconds
                // under load, and a leg the limit no longer allows waits for the book to come back.
                Account account = host.AccountData.Accounts["00000000-0000-0000-0000-000000001001"];
                Assert.Equal(OrderSendResult.Success, Buy(host, account, spread, quoted.BestOffer.Price.Value.AddIncrements(spread, 20)));
                Assert.True(WaitFor(() => Net(account, es) == 1 && Net(account, nq) == -1), "legs not filled: ES " + Net(account, es) + ", NQ " + Net(account, nq));
                Assert.True(WaitFor(() => Net(account, spread) == 1), "spread position: " + Net(account, spread));

                RejectedLegReversesTheFilledOne(host, es);
                StrategyMessagesReachTheHostNew(host, spread);
                StrategyDayRangeHoldsOnlyItsTrades(spread);
                RecentLegMatchingMakesOneSpreadTradePerNewLegTrade(def, (SpreaderMarket)spread, es, nq);
                AStrategyThatCreatesNoTradesIsStillQuoted(host);
                LegWaitingForFullVolumeSendsNothingWhileTheBookIsShort(host, es, nq);
                RevisionPastTheSpreadPriceLimitIsRejected(host, account, spread, es, nq);
            });
        }

        /// <summary>
        /// A spread whose second leg (NQ Sep27, marked RejectOrders in the stand-in's data) is
        /// rejected: the filled ES leg is sold back, the account is flat again. On the second
        /// account, with the spreader the first test started (it keeps the first host it is given).
        /// </summary>
        private static void RejectedLegReversesTheFilledOne(Host host, Market es)
        {
            SpreadDefinition def = new SpreadDefinition(Spreader.GetUniqueSpreadID()) { Description = "ES-NQ halted" };
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "ES", "XCME_Eq ES (M27)") { LegSide = BuySell.Buy });
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "NQ", "XCME_Eq NQ (U27)") { LegSide = BuySell.Sell });
            def.BackoutStrategy.AtMarketPrice = true;
            Market spread = QuotedStrategyMarket(host, def);

            Account account = host.AccountData.Accounts["00000000-0000-0000-0000-000000001002"];
            // The offer a trader buys at: the strategy's book is one-sided for a moment while a leg's book changes.
            MarketDepth depth = null;
            Assert.True(WaitFor(() => account.Complete && !(depth = spread.GetDepth()).BestOffer.IsEmpty), "account not complete or spread not offered");
            Assert.Equal(OrderSendResult.Success, Buy(host, account, spread, depth.BestOffer.Price.Value.AddIncrements(spread, 4)));
            Assert.True(WaitFor(() => account.Positions[es] != null && account.Positions[es].Buys == 1 && account.Positions[es].Sells == 1),
                "ES leg not reversed: " + (account.Positions[es] == null ? "no position" : account.Positions[es].Buys + " bought, " + account.Positions[es].Sells + " sold"));
            Assert.Equal(0, Net(account, es));
        }

        /// <summary>
        /// Adds the strategy and watches its market as a trading window does, until it is quoted and open.
        /// </summary>
        private static Market QuotedStrategyMarket(Host host, SpreadDefinition def)
        {
            Assert.Equal("", Spreader.AddUpdateSpread(def));
            SpreaderMarket snapshots = Spreader.StartStrategySnapshots(def);
            MarketLoader spreadLoader = host.MarketData.GetMarket("SYN", def.SyntheticID, snapshots.MarketID, false);
            Assert.True(WaitFor(() => spreadLoader.Complete && spreadLoader.Market != null), "strategy market not in the host");
            Market spread = spreadLoader.Market;
            spread.MarketCheckSubscription += (Market m, ref DepthBuffer buffer, ref DepthLevels levels) =>
            {
                buffer = m.DepthSubscribeAtLeast(DepthBuffer.Book_Trades, buffer);
                levels = m.DepthSubscribeAtLeast(DepthLevels.All, levels);
            };
            spread.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All);
            // An order finds the market closed until the strategy's mode arrives with its quotes.
            Assert.True(WaitFor(() => !spread.GetDepth().BestOffer.IsEmpty && spread.GetDepth().Mode == MarketMode.Open), "spread not quoted open: " + spread.GetDepth().Mode);
            return spread;
        }

        /// <summary>
        /// The strategy market hands the Host a new message each time: the Host drops the
        /// connection for a message older than 30 s, and a cached trade history, volume or depth
        /// message handed over again is as old as the first trade or book it holds.
        /// </summary>
        private static void StrategyMessagesReachTheHostNew(Host host, Market spread)
        {
            HashSet<Message> posted = new HashSet<Message>();
            Dictionary<MessageType, decimal> again = new Dictionary<MessageType, decimal>();
            int histories = 0;
            Action<Message[]> record = messages =>
            {
                lock (posted)
                    foreach (MsgMarketBase message in messages.OfType<MsgMarketBase>().Where(m => m.MarketID == spread.MarketID))
                    {
                        if (!posted.Add(message)) again[message.MessageType] = message.TagAge;
                        if (message.MessageType == MessageType.MarketTradeHistory) histories++;
                    }
            };
            // The spreader host's Messages event is Friend: the handler joins the Host's own by reflection.
            EventInfo messagesEvent = typeof(DALLEDEX.APIPlus.SpreaderHost).GetEvent("Messages", BindingFlags.Instance | BindingFlags.NonPublic);
            Delegate handler = Delegate.CreateDelegate(messagesEvent.EventHandlerType, record.Target, record.Method);
            messagesEvent.GetAddMethod(true).Invoke(host.SpreaderHost, new object[] { handler });
            try
            {
                Assert.True(WaitFor(() => { lock (posted) return histories >= 3; }, 60000), "trade history posted " + histories + " times");
            }
            finally
            {
                messagesEvent.GetRemoveMethod(true).Invoke(host.SpreaderHost, new object[] { handler });
            }
            Assert.Empty(again);
        }

        /// <summary>
        /// The strategy's day high and low come from its trades alone: ES - NQ trades below zero,
        /// so neither end is zero.
        /// </summary>
        private static void StrategyDayRangeHoldsOnlyItsTrades(Market spread)
        {
            Assert.True(WaitFor(() => spread.GetHighLow().HighPrice.HasValue), "no day high");
            MarketHighLow range = spread.GetHighLow();
            Assert.True(range.HighPrice.Value.Value < 0 && range.LowPrice.Value.Value < 0, "day range " + range.LowPrice + " .. " + range.HighPrice);
        }

        private static OrderSendResult Buy(Host host, Account account, Market market, Price limit)
        {
            OrderSubmit submit = host.AccountData.OrderSubmit(OrderSource.Unknown);
            submit.Add(account, market, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, limit);
            return submit.Submit();
        }

        private static int Net(Account account, Market market)
        {
            Position position = account.Positions[market];
            return position == null ? 0 : position.Net;
        }

        private static Market LoadMarket(Host host, string contract, string marketID)
        {
            MarketLoader loader = host.MarketData.GetMarket("CME_Eq", contract, marketID, false);
            Assert.True(WaitFor(() => loader.Complete && loader.Market != null), "market not loaded");
            return loader.Market;
        }

        /// <summary>
        /// Matching by the most recent leg trade: once the day's leg trades are matched, new ES and
        /// NQ trades make one spread trade, and a pass with no new leg trade makes none.
        /// </summary>
        private static void RecentLegMatchingMakesOneSpreadTradePerNewLegTrade(SpreadDefinition def, SpreaderMarket spread, Market es, Market nq)
        {
            LegMarket[] legs = { new LegMarket(def.Legs[0], es), new LegMarket(def.Legs[1], nq) };
            using (TradeMatcherSimple matcher = new TradeMatcherSimple(DateTime.UtcNow.Date, spread, legs, null))
            {
                Assert.True(WaitFor(() => matcher.MatchTrades().Count > 0 && matcher.HistoricTotalTradedVolume > 0), "the day's leg trades not matched");
                DateTime time = DateTime.UtcNow;
                Price price = es.GetDepth().BestBid.Price.Value;
                matcher.ProcessLegTrade(new TradeHistoryItem(es, time.Date, time, price, 2, false, 0));
                matcher.ProcessLegTrade(new TradeHistoryItem(nq, time.Date, time.AddMilliseconds(1), price, 1, false, 0));
                TradeHistoryItem trade = Assert.Single(matcher.MatchTrades());
                Assert.Equal(1, trade.Volume);
                Assert.False(trade.Historic);
                Assert.Empty(matcher.MatchTrades());
            }
        }

        /// <summary>
        /// A strategy with trade creation turned off has no trade matcher; its market is still
        /// quoted from the leg books.
        /// </summary>
        private static void AStrategyThatCreatesNoTradesIsStillQuoted(Host host)
        {
            SpreadDefinition def = EsNq();
            def.CreateTrades = false;
            Market spread = QuotedStrategyMarket(host, def);
            Assert.True(WaitFor(() => !spread.GetDepth().BestBid.IsEmpty), "spread has no bid");
            Assert.Null(((SpreaderMarket)spread).TradeMatcher);
        }

        /// <summary>
        /// The exchange sets price limits on both legs, so that the spread's high limit is its
        /// offer: a resting spread order revised above that limit is refused and keeps its price.
        /// </summary>
        private static void RevisionPastTheSpreadPriceLimitIsRejected(Host host, Account account, Market spread, Market es, Market nq)
        {
            MarketDepth e = es.GetDepth(), n = nq.GetDepth();
            foreach (var limits in new[] {
                new DALLEDEX.Messages.MsgMarketPriceLimitsD { MarketID = es.MarketID, HighPrice = e.BestOffer.Price, LowPrice = e.BestBid.Price.Value.AddIncrements(es, -100) },
                new DALLEDEX.Messages.MsgMarketPriceLimitsD { MarketID = nq.MarketID, HighPrice = n.BestOffer.Price.Value.AddIncrements(nq, 100), LowPrice = n.BestBid.Price } })
                ((DALLEDEX.T4Spreader.SpreaderHost)host.SpreaderHost).PostMessage(limits);
            Assert.True(WaitFor(() => es.GetPriceLimits().HighPrice != null && nq.GetPriceLimits().LowPrice != null), "leg price limits not set");

            Price resting = spread.GetDepth().BestBid.Price.Value.AddIncrements(spread, -8);
            Price pastLimit = spread.GetDepth().BestOffer.Price.Value.AddIncrements(spread, 4);
            Assert.Equal(OrderSendResult.Success, Buy(host, account, spread, resting));
            Order order = null;
            Assert.True(WaitFor(() => (order = account.Positions[spread].Orders.FirstOrDefault(o => o.IsWorking && o.CurrentLimitPrice == resting)) != null), "spread order not working");

            OrderRevise revise = host.AccountData.OrderRevise();
            revise.Add(order, 1, pastLimit, null, null, order.Activation, 0, 0);
            revise.Revise();
            Assert.True(WaitFor(() => order.Change == DALLEDEX.Messages.OrderChange.ChangeRejected || order.CurrentLimitPrice == pastLimit), "revision not answered");
            Assert.Equal(resting, order.CurrentLimitPrice);
        }

        /// <summary>
        /// A spread whose ES leg trades through one tick of slop and waits for its full volume,
        /// bought for more than the ES book holds (five levels of at most 50 lots): no leg order
        /// goes out and the spread order keeps working until it is pulled.
        /// </summary>
        private static void LegWaitingForFullVolumeSendsNothingWhileTheBookIsShort(Host host, Market es, Market nq)
        {
            SpreadDefinition def = EsNq();
            def.Legs[0].SlopTicks = 1;
            def.Legs[0].WaitForFullVolume = true;
            Market spread = QuotedStrategyMarket(host, def);

            Account account = host.AccountData.Accounts["00000000-0000-0000-0000-000000001001"];
            int esNet = Net(account, es), nqNet = Net(account, nq);
            OrderSubmit submit = host.AccountData.OrderSubmit(OrderSource.Unknown);
            submit.Add(account, spread, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1000, spread.GetDepth().BestOffer.Price.Value.AddIncrements(spread, 4));
            Assert.Equal(OrderSendResult.Success, submit.Submit());
            Order order = submit.SubmittedOrders[0];
            Assert.True(WaitFor(() => order.IsWorking), "spread order not working: " + order.Status + ", " + order.Change + ", " + order.StatusDetail);
            Assert.False(WaitFor(() => Net(account, es) != esNet || Net(account, nq) != nqNet, 3000),
                "legs traded short of the full volume: ES " + (Net(account, es) - esNet) + ", NQ " + (Net(account, nq) - nqNet));
            Assert.True(order.IsWorking, "spread order not working: " + order.Status + ", " + order.Change + ", " + order.StatusDetail);
            OrderRevise pull = host.AccountData.OrderRevise();
            pull.Add(order);
            pull.Pull();
            Assert.True(WaitFor(() => !order.IsWorking), "spread order not pulled");
        }
    }
}

