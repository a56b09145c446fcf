/*
 * Connects the host's account, order and market data to the custom-strategy (spread) engine
 * through static state and helpers. Strategy definitions are parsed from XML into _Definitions,
 * registered as contracts on SpreaderExchange instances, and written back to XML. Pricing code
 * reaches them through the snapshot and subscription helpers. Portfolio helpers read the host's
 * accounts into cached dictionaries, compare later reads against those caches, and post readable
 * notifications through moSpreaderOperations and SpreaderHost. InitializeSpreader must run first,
 * because most members dereference _Host or SpreaderHost. Strategy working orders are saved to a
 * local file or the server and restored as SpreaderOrder objects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

using DALLEDEX.Messages;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.UserEdit;

using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Execution;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.T4Spreader.Quoting;
using DALLEDEX.T4Spreader.Configuration.Editors;

namespace DALLEDEX.T4Spreader {
    /// <summary>
    /// Every member is static, so all callers share one set of caches. The dictionaries are plain
    /// Dictionary instances, and the only lock taken in this class is the host read lock in
    /// GetOpenPositions.
    /// </summary>
    public static class Spreader {
        /// <summary>
        /// Stays null until InitializeSpreader runs. A non-null value marks the spreader as set up,
        /// and any later InitializeSpreader call only reloads definitions.
        /// </summary>
        private static Host _Host = null;
        /// <summary>
        /// Editor context built in the static constructor. RestoreSpreadDefinitions,
        /// SaveSpreaderSettings and the leg restore code all pass it to ConfigUtil, so loading and
        /// saving share the same localization, member filters and market-picker encoder.
        /// </summary>
        private static ConfigContext _CContext = null;
        
        /// <summary>
        /// Reverse index from a leg MarketID to every definition that uses that market. It is
        /// rebuilt by GetMarketsForDefinedStrategies on every InitializeSpreader call, and the
        /// position notifications only announce markets found here.
        /// </summary>
        private static Dictionary<string, List<SpreadDefinition>> _DefinedMarkets = null;
        /// <summary>
        /// Every known definition keyed by SyntheticID, including templates and definitions that a
        /// non-forced DeleteSpread has only disabled. SpreadDefinitions filters this down to the
        /// enabled ones.
        /// </summary>
        private static Dictionary<string, SpreadDefinition> _Definitions = null;
        /// <summary>
        /// Copy of _Definitions taken at the end of each InitializeSpreader call. It lets
        /// AdditionalStrategiesAvailable detect definitions added after the last initialization.
        /// </summary>
        private static Dictionary<string, SpreadDefinition> _InitialDefinitions = null;
        /// <summary>
        /// Operations log and notification source: every user-facing message in this class is built
        /// through Label or LabelWithNotification on this object.
        /// </summary>
        public  static MarketDataEditor moSpreaderOperations = null;

        /// <summary>
        /// Net quantity per MarketID (Buys minus Sells), stored by GetCurrentPortfolio and compared
        /// by CompareOpenPositions. It is null until the first GetCurrentPortfolio call that stores
        /// it, and RefreshSpreadPositions reads it on reconnect.
        /// </summary>
        public static Dictionary<string, int> _OpenPositions = null;
        /// <summary>
        /// Strategy leg orders that are working or submitted, keyed by order UniqueID, as produced
        /// by GetSpreaderWorkingOrders.
        /// </summary>
        public static Dictionary<string, Order> _WorkingOrders = null;
        /// <summary>
        /// Orders rebuilt from persisted XML by RestoreStrategyWorkingOrders, keyed by the
        /// persisted OrderID attribute; a repeated ID replaces the earlier entry.
        /// </summary>
        private static Dictionary<string, SpreaderOrder> _RestoredWorkingOrders = null;
        /// <summary>
        /// Filled strategy leg orders keyed by UniqueID. GetOrderFills reads this whenever no
        /// explicit dictionary is passed, so it must be filled before fills are looked up that way.
        /// </summary>
        public static Dictionary<string, Order> _FilledOrders = null;
        /// <summary>
        /// Fills of each filled strategy leg order, keyed by that order's UniqueID.
        /// GetFillsFromPreviousSessions indexes this with the keys of _FilledOrders.
        /// </summary>
        public static Dictionary<string, List<Trade>> _Trades = null;
        /// <summary>
        /// Previous-session fills grouped by strategy order ID (TagRelationID). It is set only by
        /// the resetting path of GetCurrentPortfolio.
        /// </summary>
        public static Dictionary<string, List<Trade>> _PreviousTrades = null;

        /// <summary>
        /// Set to Connected at initialization and Disconnected on login failure or shutdown. Login
        /// success sets Reconnected, and host_AccountComplete moves Reconnected back to Connected.
        /// </summary>
        public static ConnectionState _ConnectionState = ConnectionState.Undertermined;
        /// <summary>
        /// Boundary between previous-session and current-session trades in AddRelatedImpliedTrades
        /// and GetFillsFromPreviousSessions. It is set at initialization and again on every
        /// reconnection.
        /// </summary>
        public static DateTime _ConnectionTime = DateTime.MinValue;

        /// <summary>
        /// Account whose portfolio the connection handlers refresh. It is set by
        /// GetAccountPortfolio or the CurrentAccount setter, and an empty string means no account
        /// has been chosen.
        /// </summary>
        public static string _CurrentAccountID = "";

        public const int DepthUpdateSampleRate = 0;
        public const SubscriptionRateMethod DepthUpdateSubscriptionRate = SubscriptionRateMethod.Fast;

        /// <summary>
        /// Settings name under which SaveStrategyWorkingOrdersToServer stores the working-orders
        /// document for the master user.
        /// </summary>
        private const string mcstrCUSTOMSTRATEGIESWORKINGORDERS = "SniperWorkingOrders";
        /// <summary>
        /// Subfolder appended to the host data path. It holds both the local working-orders file
        /// and the strategies import-schema file.
        /// </summary>
        private const string mcstrStrategyWorkingOrdersLocalDir = "\\TradeSniper";

        #region Events ///////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Raised with a null sender. The definition argument is null when RestoreSpreadDefinitions
        /// signals a whole reload instead of a single change.
        /// </summary>
        public static event EventHandler<DefinitionsUpdatedEventArgs> DefinitionsUpdated;

        /// <summary>
        /// Subscriber exceptions are traced and swallowed, so a failing handler never undoes or
        /// interrupts the definition change that raised the event. As with any multicast delegate,
        /// a throwing handler stops the handlers after it in the list.
        /// </summary>
        private static void OnDefinitionsUpdated(SpreadDefinition def, DefinitionsUpdatedEventArgs.UpdateType type) {
            if (DefinitionsUpdated != null) {
                try {
                    DefinitionsUpdated(null, new DefinitionsUpdatedEventArgs(def, type));
                }
                catch (Exception exc) {
                    Tracing.ErrorTrace("Spreader.OnDefinitionsUpdated(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }

        /// <summary>
        /// Raised by GetCurrentPortfolio once per changed kind (positions, working orders, trades),
        /// and only after all changed caches have been replaced.
        /// </summary>
        public static event EventHandler<PortfolioChangedEventArgs> PortfolioChanged;

        /// <summary>
        /// Same pattern as OnDefinitionsUpdated: null sender, and handler exceptions are only
        /// traced.
        /// </summary>
        private static void OnPortfolioChanged(PortfolioChangedEventArgs.ChangeType type) {
            if (PortfolioChanged != null) {
                try {
                    PortfolioChanged(null, new PortfolioChangedEventArgs(type));
                }
                catch (Exception exc) {
                    Tracing.ErrorTrace("Spreader.OnPortfolioChanged(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }

        /// <summary>
        /// Raised only through RaiseBackOutEvent, which drops calls that have no synthetic ID.
        /// </summary>
        public static event EventHandler<BackOutStrategyArgs> BackOutStrategy;

        /// <summary>
        /// pTag is passed through to the event arguments untouched. Handler exceptions are traced,
        /// not rethrown to the caller.
        /// </summary>
        private static void OnBackOutStrategy(BackOutStrategyArgs.BackoutType type, BackOutStrategyArgs.BackoutExecutionState peExecutionState, string psSyntheticID, Order poStrategyOrder, long pTag = 0) {
            if (BackOutStrategy != null) {
                try {
                    BackOutStrategy(null, new BackOutStrategyArgs(type, peExecutionState, psSyntheticID, poStrategyOrder, pTag));
                }
                catch (Exception exc) {
                    Tracing.ErrorTrace("Spreader.OnBackOutStrategy(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }

        /// <summary>
        /// Raised only through RaisePricingEvent, which requires both a synthetic ID and a market
        /// ID.
        /// </summary>
        public static event EventHandler<PricingEventArgs> PricingEvent;

        /// <summary>
        /// Handler exceptions are traced rather than propagated, so the pricing code that raises
        /// the event is not interrupted by a subscriber.
        /// </summary>
        private static void OnPricingEvent(PricingEventArgs.EventType type, string psSyntheticID, string psMarketID, Order poStrategyOrder, long pTag = 0, string pDesc = "") {
            if (PricingEvent != null) {
                try {
                    PricingEvent(null, new PricingEventArgs(type, psSyntheticID, psMarketID, poStrategyOrder, pTag, pDesc));
                }
                catch (Exception exc) {
                    Tracing.ErrorTrace("Spreader.OnPricingEvent(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }
        #endregion

        /// <summary>
        /// Runs once, before the first use of any member. It builds the config context with its
        /// member filters and market-picker support and creates the empty definition,
        /// restored-order and defined-market dictionaries. Everything that needs a host is left to
        /// InitializeSpreader.
        /// </summary>
        static Spreader() {
            _CContext = new ConfigContext();
            moSpreaderOperations = new MarketDataEditor("Custom Strategies Operation", "SPREADER:");
            moSpreaderOperations.Label("Initializing Custom Strategies. Construction.");

            //
            // CONFIGURATION EDITOR CONTEXT //////////////////////////////////////////////
            //
            _CContext.Localize = (x) => ResourceManager.GetResourceString(typeof(Spreader), x);
            // First member filter, applied only to parameters. A member is hidden if any UserLevel
            // attribute is NonUser, is Developer without an attached debugger, or is Beta outside
            // alpha or beta settings. It is also hidden if it carries the Strategy role and the
            // user lacks that role; otherwise the filter returns Ok.
            _CContext.MemberFilter += (mi, r) => {
                if (r == FilterReason.Parameter) {
                    // Passing true includes attributes inherited from base declarations in the
                    // check.
                    var lcAttLevels = mi.GetCustomAttributes(typeof(UserLevelAttribute), true);

                    if (lcAttLevels.Length > 0) {
                        foreach (UserLevelAttribute l in lcAttLevels) {
                            if ((l.UserLevel == ConfigUserLevel.NonUser) ||

                                (l.UserLevel == ConfigUserLevel.Developer && !System.Diagnostics.Debugger.IsAttached) ||

                                (l.UserLevel == ConfigUserLevel.Beta && !(Settings.IsAlpha() || Settings.IsBeta()))) {
                                return ConfigFilter.HideMember;
                            }
                        }
                    }

                    var lcAttRoles = mi.GetCustomAttributes(typeof(UserRoleAttribute), true);

                    if (lcAttRoles.Length > 0) {
                        foreach (UserRoleAttribute l in lcAttRoles) {
                            // Host.UserData is read when the filter runs, so editing parameters
                            // that carry role attributes needs the host that InitializeSpreader
                            // stores.
                            if (l.UserRole == "Strategy" && !Host.UserData.InRoleStrategy) {
                                return ConfigFilter.HideMember;
                            }
                        }
                    }
                }

                return ConfigFilter.Ok;
            };
            
            // Second filter hides the Neutral value of BuySell wherever a BuySell parameter is
            // offered, so the editor only lists real sides.
            _CContext.MemberFilter += (mi, r) => {
                if (r == FilterReason.Parameter) {
                    if (mi.DeclaringType == typeof(BuySell)) {
                        FieldInfo fi = mi as FieldInfo;

                        if (fi != null) {
                            // Enum values are static fields, so GetValue ignores its argument and
                            // returns the enum value itself for the comparison.
                            if (fi.GetValue(typeof(BuySell)).Equals(BuySell.Neutral)) {
                                return ConfigFilter.HideMember;
                            }
                        }
                    }
                }

                return ConfigFilter.Ok;
            };
            
            // Market-picker values get a MarketPickerEditor in the editor and are stored in XML
            // through the encoder and decoder pair below.
            _CContext.RegisterEditor(typeof(MarketPickerEditor.MarketPickerValue), () => new MarketPickerEditor());
            // Joins the three IDs with -*-: exchange EX, contract CT and market MK become
            // EX-*-CT-*-MK. The decoder splits on the same token and fills each missing trailing
            // piece with an empty string, so the text EX decodes to (EX, empty, empty).
            _CContext.RegisterXMLEncoder<MarketPickerEditor.MarketPickerValue>((MarketPickerEditor.MarketPickerValue v) => {
                return "" + v.ExchangeID + "-*-" + v.ContractID + "-*-" + v.MarketID;
            }, (string s) => {
                var lcPieces = s.Split(new string[] { "-*-" }, StringSplitOptions.None);

                string lsExchange = lcPieces.Length > 0 ? lcPieces[0] : "";
                string lsContract = lcPieces.Length > 1 ? lcPieces[1] : "";
                string lsMarket   = lcPieces.Length > 2 ? lcPieces[2] : "";

                return new MarketPickerEditor.MarketPickerValue(lsExchange, lsContract, lsMarket);
            });

            // These collections are created here rather than during host setup, so members that
            // only read them work before InitializeSpreader.
            _Definitions = new Dictionary<string, SpreadDefinition>();
            _RestoredWorkingOrders = new Dictionary<string, SpreaderOrder>();
            _DefinedMarkets = new Dictionary<string, List<SpreadDefinition>>();
        }

        /// <summary>
        /// Logs every definition that still has working orders, disposes each SpreaderExchange
        /// registered with the host, and detaches the login handlers. It neither cancels nor saves
        /// orders. It needs _Host, because Exchanges enumerates the host's exchanges.
        /// </summary>
        internal static void ShutDown() {
            moSpreaderOperations.Label("Shutting Down Custom Strategies");

            // notify user of exit operations
            foreach (var lcDefElem in _Definitions) {
                if (SpreadHasWorkingOrders(lcDefElem.Value)) {
                    moSpreaderOperations.Label("Working Order: " + lcDefElem.Key + " Id=" + lcDefElem.Value.SyntheticID + " Legs=" + lcDefElem.Value.Legs);
                }
            }

            foreach (var l in Exchanges) {
                // Each dispose has its own try block, so a failing exchange is logged and the
                // remaining exchanges are still disposed.
                try {
                    l.Dispose();
                }
                catch (Exception x) {
                    moSpreaderOperations.Label("Shutting Down Error" + " " + l +" [" + x + "]");

                    Tracing.ErrorTrace("Spreader.ShutDown(), Error disposing exchange {0}, {1}", l, x);
                }
            }

            // Besides detaching the handlers, this sets the connection state to Disconnected.
            RemoveConnectionHandlers(Host);
        }

        /// <summary>
        /// For each leg MarketID of the definition, returns the account's positions on that market
        /// whose net (Buys minus Sells) is non-zero. Nothing is collected unless the cached
        /// _OpenPositions from an earlier GetCurrentPortfolio is non-empty. A null definition or
        /// unknown account yields an empty dictionary, and no host lock is taken here.
        /// </summary>
        public static Dictionary<string, List<DALLEDEX.APIPlus.Position>> GetRelatedOpenPositions(SpreadDefinition poSpreadDefinition, string psAccountID, bool pbNotifyAccountActivity = false) {
            Dictionary<string, List<DALLEDEX.APIPlus.Position>> ldOpenPositions = new Dictionary<string, List<DALLEDEX.APIPlus.Position>>();

            // Collect non-implied open positions for this account
            if (_OpenPositions != null && _OpenPositions.Count > 0) {
                if (poSpreadDefinition != null) {
                    foreach (SpreadLegDefinition legDefinition in poSpreadDefinition.Legs) {
                        // Each leg gets a fresh list. If two legs name the same market, the second
                        // leg's list replaces the first in the result.
                        List<DALLEDEX.APIPlus.Position> legPositions = new List<DALLEDEX.APIPlus.Position>();

                        if (psAccountID != null && Host.AccountData.Accounts.Contains(psAccountID)) {
                            var lcAccount = Host.AccountData.Accounts[psAccountID];

                            foreach (DALLEDEX.APIPlus.Position lcPosition in lcAccount.Positions) {
                                if (lcPosition.Market.MarketID == legDefinition.MarketID) {
									// Net quantity: 5 bought and 3 sold give 2, announced as long
									// 2, while a net of -2 is announced as short 2.
									var pos = lcPosition.Buys - lcPosition.Sells;
                                    
									if (pos != 0) {
										legPositions.Add(lcPosition);
										ldOpenPositions[lcPosition.Market.MarketID] = legPositions;
									 
										if (pbNotifyAccountActivity) {
										    SpreaderHost.PostMessage(
                                                moSpreaderOperations.LabelWithNotification(
										"Strategy (" + poSpreadDefinition.Description + ") Account (" + lcPosition.Account.AccountNumber + "): Related Open Position: " +
										"[" + lcPosition.Market.Display.Description() + "] MarketID [" + lcPosition.Market.MarketID + "]: " +
											"[ " + (pos < 0 ? "short " : "long ") + Math.Abs(pos) + " ]"));
									   }
									}
                                }
                            }
                        }
                    }
                }
            }

            return ldOpenPositions;
        }

        /// <summary>
        /// Shortcut for GetOpenPositions on _CurrentAccountID with the same defaults, so by default
        /// only non-implied positions are counted.
        /// </summary>
        public static Dictionary<string, int> GetCurrentAccountOpenPositions(bool pbNotifyAccountActivity = false, bool pbIncludeNonImpliedPositions = true, bool pbIncludeImpliedPositions = false) {
            return GetOpenPositions(_CurrentAccountID, pbNotifyAccountActivity, pbIncludeNonImpliedPositions, pbIncludeImpliedPositions);
        }

        // GetOpenPositions includes both custom spreader and normal exchange positions
        public static Dictionary<string, int> GetOpenPositions(string psAccountID, bool pbNotifyAccountActivity = false, bool pbIncludeNonImpliedPositions = true, bool pbIncludeImpliedPositions = false) {
            Dictionary<string, int> ldOpenPositions = new Dictionary<string, int>();

            // Collect non-implied open positions for this account
            if (_Host != null) {
                // The read lock is taken before account data is touched and is released in the
                // finally block, which also runs when the catch returns early.
                _Host.EnterReadLock("Spreader::GetOpenPositions", -1);

                try {
                    if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                        var lcAccount = _Host.AccountData.Accounts[psAccountID];

                        foreach (DALLEDEX.APIPlus.Position lcPosition in lcAccount.Positions) {
                            var pos = lcPosition.Buys - lcPosition.Sells;

                            if (pos != 0) {
                                if (pbIncludeNonImpliedPositions) {
                                    if (!lcPosition.IsImplied) {
                                        ldOpenPositions[lcPosition.Market.MarketID] = ldOpenPositions.ContainsKey(lcPosition.Market.MarketID) ? ldOpenPositions[lcPosition.Market.MarketID] + pos : pos;
                                    }
                                }

                                if (pbIncludeImpliedPositions) {
                                    if (lcPosition.IsImplied) {
                                        ldOpenPositions[lcPosition.Market.MarketID] = ldOpenPositions.ContainsKey(lcPosition.Market.MarketID) ? ldOpenPositions[lcPosition.Market.MarketID] + pos : pos;
                                    }
                                }

                                // Only markets that some loaded definition uses are announced,
                                // checked through the _DefinedMarkets index.
                                if (pbNotifyAccountActivity) {
                                    if (_DefinedMarkets.ContainsKey(lcPosition.Market.MarketID)) {
                                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                            "Account (" + lcPosition.Account.AccountNumber + "): Open " + (lcPosition.IsImplied ? "(Implied) " : "") + "Position: " +
                                            "[" + lcPosition.Market.Display.Description() + "] MarketID [" + lcPosition.Market.MarketID + "]: " +
                                            "{ " + (pos < 0 ? "SHORT " : "LONG ") + Math.Abs(pos) + " }"));
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception) {
                    return ldOpenPositions;
                }
                finally {
                    _Host.ExitLock("Spreader::GetOpenPositions");
                }

            }

            return ldOpenPositions;
        }

        // Exchange Positions, where implied or non-implied legs of strategies, but not custom strategy markets themselves, so excludes custom strategies
        public static Dictionary<string, DALLEDEX.APIPlus.Position> GetHostOpenPositions(string psAccountID, bool pbNotifyAccountActivity = false, bool pbIncludeNonImpliedPositions = true, bool pbIncludeImpliedPositions = false) {
            Dictionary<string, DALLEDEX.APIPlus.Position> ldOpenPositions = new Dictionary<string, DALLEDEX.APIPlus.Position>();

            // Collect non-implied open positions for this account
            if (_Host != null) {
                try {
                    if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                        var lcAccount = _Host.AccountData.Accounts[psAccountID];
	
                        foreach (DALLEDEX.APIPlus.Position lcPosition in lcAccount.Positions) {
                            if (pbIncludeNonImpliedPositions) {
                                if (!lcPosition.IsImplied) {
                                    ldOpenPositions[lcPosition.Market.MarketID] = lcPosition;
                                }
                            }

                            if (pbIncludeImpliedPositions) {
                                if (lcPosition.IsImplied) {
                                    ldOpenPositions[lcPosition.Market.MarketID] = lcPosition;
                                }
                            }

							if (pbNotifyAccountActivity) {
								if (_DefinedMarkets.ContainsKey(lcPosition.Market.MarketID)) {
									SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                        "Account (" + lcPosition.Account.AccountNumber + "): Open " + (lcPosition.IsImplied ? "(Implied) " : "") + "Position: " +
                                        "[" + lcPosition.Market.Display.Description() + "] MarketID [" + lcPosition.Market.MarketID + "] : " +
                                        "Buys (" + lcPosition.Buys + ") Sells (" + lcPosition.Sells + ")"));
								}
							}
                        }
                    }
                }
                catch (Exception) {
                    return ldOpenPositions;
                }
            }

            return ldOpenPositions;
        }

        // GetWorkingOrders includes both custom spreader and normal exchange orders
        public static Dictionary<string, Order> GetSpreaderWorkingOrders(string psAccountID, bool pbNotifyAccountActivity = false) {
            Dictionary<string, Order> ldWorkingOrders = new Dictionary<string, Order>();

            // Collect non-implied open positions for this account
            if (_Host != null) {
                try {
                    if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                        var lcAccount = _Host.AccountData.Accounts[psAccountID];

                        if (lcAccount.HasOrders) {
                            var lcOrderbook = lcAccount.Orderbook();

                            foreach (Order lcOrder in lcOrderbook) {
                                // Submitted orders are counted too, so an order that has been sent
                                // but is not yet working is still reported.
                                if ((lcOrder.IsWorking || lcOrder.Status == OrderStatus.OrderSubmitted) && (lcOrder.TagRelationID != "" && lcOrder.TagRelationID != null)) {
                                    ldWorkingOrders[lcOrder.UniqueID] = lcOrder;

                                    if (pbNotifyAccountActivity) {
										SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                            "Account (" + lcAccount.AccountNumber + "): Strategy Working Order " + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? "(Reverse Strategy - Backout): " : ": ") +
										    (lcOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcOrder.WorkingVolume + "@" + Price.ToDisplay(lcOrder.Market, lcOrder.WorkingPrice) + " (" + lcOrder.WorkingPrice + ") " +
										    "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] LegOrderID [" + lcOrder.UniqueID + "] Strategy OrderID [" + lcOrder.TagRelationID + "]"));
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception) {
                    return ldWorkingOrders;
                }
            }

            return ldWorkingOrders;
        }

        // Exchange Working Orders, where regular orders from the exchange, so excludes custom spread strategy orders
        public static bool HasStrategyWorkingOrders() {
            try {
                if(SpreaderHost == null) {
                    return false;
                }

                if(SpreaderHost.WorkingOrders() == null) {
                    return false;
                }

                if(SpreaderHost.WorkingOrders().Count > 0) {

                    foreach(var lcWorkingOrder in SpreaderHost.WorkingOrders()) {

                        if(!(lcWorkingOrder.Value.Order.Market as SpreaderMarket).SpreadDefinition.PricingTrigger) {
                            return true;
                        }
                    }
                }

                return false;
            }
            catch (Exception e) {
                Tracing.WarnTrace("Spreader.HasStrategyWorkingOrders(), Cannot not determine if there any working orders. Exception [{0}] Stack [{1}]", e.ToString(), Environment.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// Counts every SpreaderHost working order, pricing-trigger ones included, so it can be
        /// non-zero while HasStrategyWorkingOrders returns false. It has no null guard and expects
        /// an initialized host.
        /// </summary>
        public static int NumberOfStrategyWorkingOrders() {
            return SpreaderHost.WorkingOrders().Count;
        }

        // GetFilledOrders includes both custom spreader and normal exchange orders
        public static Dictionary<string, Order> GetFilledOrders(string psAccountID, bool pbNotifyAccountActivity = false, FilledOrderType penFilledOrderType = FilledOrderType.OnlyCustomStrategies, string psMarketID = null) {
            Dictionary<string, Order> ldFilledOrders = new Dictionary<string, Order>();

            // Collect non-implied open positions for this account
            if (_Host != null) {
                try {
                    if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                        var lcAccount = _Host.AccountData.Accounts[psAccountID];

                        if (lcAccount.HasOrders) {
                            var lcOrderbook = lcAccount.Orderbook();

                            foreach (Order lcOrder in lcOrderbook) {
                                // PartialFillActive is included, so legs that are still working
                                // with some fills are reported alongside finished ones.
                                if (lcOrder.Change == OrderChange.Complete || lcOrder.Change == OrderChange.PartialFillActive) {
                                    bool lbInclude = false;
                                    switch (penFilledOrderType) {
                                        case FilledOrderType.All:
                                            lbInclude = true;
                                            break;
                                        case FilledOrderType.OnlyCustomStrategies:
                                            if (lcOrder.TagRelationID != "" && lcOrder.TagRelationID != null) {
                                                lbInclude = true;
                                            }
                                            break;
                                        case FilledOrderType.OnlyNonCustomStrategies:
                                            if (lcOrder.TagRelationID == "" || lcOrder.TagRelationID == null) {
                                                lbInclude = true;
                                            }
                                            break;
                                    }

                                    if (lbInclude) {
                                        // The market filter runs after the type filter, and a null
                                        // psMarketID keeps orders on every market.
                                        if (psMarketID != null) {
                                            if (psMarketID != lcOrder.Market.MarketID) {
                                                continue;
                                            }
                                        }

                                        ldFilledOrders[lcOrder.UniqueID] = lcOrder;
                                          
                                        if (pbNotifyAccountActivity) {
                                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                                "Order Ident: " + lcOrder.TagRelationID +
                                                " - Leg Order with Fills" + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                                (lcOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcOrder.NewVolume + "@" + (lcOrder.WorkingPrice != 0 ? Price.ToDisplay(lcOrder.Market, lcOrder.WorkingPrice) : "Market") + " (" + lcOrder.WorkingPrice + ") " +
                                                "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] LegOrderID [" + lcOrder.UniqueID + "] Submit Time [" + lcOrder.SubmitTime.ToString("dd MMM yyyy HH:mm:ss.fff") + "] Account [" + lcAccount.AccountName + "] User [" + lcOrder.Username + "]"));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception) {
                    return ldFilledOrders;
                }
            }

            return ldFilledOrders;
        }

        // GetStrategyOrder includes only custom spreader orders
        public static Order GetStrategyOrder(string psAccountID, string psStrategyOrderID) {
            Order loStrategyOrder = null;

            // Collect non-implied open positions for this account
            if (_Host != null) {
                try {
                    if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID) && psStrategyOrderID != null) {
                        var lcAccount = _Host.AccountData.Accounts[psAccountID];

                        if (lcAccount.HasOrders) {
                            var lcOrderbook = lcAccount.Orderbook();

                            foreach (Order lcOrder in lcOrderbook) {
                                if (lcOrder.Market.ContractType == ContractType.Custom) {
                                    if (lcOrder.Market.MarketID == psStrategyOrderID) {
                                        loStrategyOrder = lcOrder;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception) {
                    return null;
                }
            }

            return loStrategyOrder;
        }

        /// <summary>
        /// Walks the account's filled or partly filled orders. Strategy leg orders (those with a
        /// TagRelationID) are only announced, split by _ConnectionTime into previous- and
        /// current-session trades, and only when pbNotifyAccountActivityCurrentTrades is set.
        /// Orders without a relation ID on any of the strategy's leg markets add their trades to a
        /// list passed to GetImpliedTrades, whose result is returned.
        /// </summary>
        public static List<Trade> AddRelatedImpliedTrades(SpreaderMarket poSpreaderMarket, string psAccountID, bool pbNotifyAccountActivityRelatedTrades = false, bool pbNotifyAccountActivityCurrentTrades= false) {
            List<Trade> lcImpliedTrades = new List<Trade>();

            if (_Host != null) {
                try {
                    List<Trade> llLegTrades = new List<Trade>();

                    // All accounts are enumerated, but only the one matching psAccountID that has
                    // orders is examined.
                    foreach (var lcAccount in _Host.AccountData.Accounts) {
                        if (lcAccount.HasOrders && lcAccount.AccountID == psAccountID) {
                            var lcOrderbook = lcAccount.Orderbook();

                            foreach (Order lcOrder in lcOrderbook) {
                                if (lcOrder.Change == OrderChange.Complete || lcOrder.Change == OrderChange.PartialFillActive) {
                                    if (lcOrder.TagRelationID != null && lcOrder.TagRelationID != "") {
                                        if (pbNotifyAccountActivityCurrentTrades) {
                                            foreach (LegMarket l in poSpreaderMarket.LegMarkets) {
                                                if (l.Market.MarketID == lcOrder.Market.MarketID) {
                                                    foreach (Trade lcTrade in lcOrder.Trades.Trades) {
                                                        // A trade stamped before the last connection time
                                                        // belongs to an earlier session.
                                                        if (lcTrade.Time < _ConnectionTime) {
                                                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                                                poSpreaderMarket.MarketID + " - Previous Session Trade" + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                                                "OrderID [" + lcOrder.TagRelationID + "] LegOrderID [" + lcOrder.UniqueID + "] Trade Time [" + lcTrade.Time.ToString("MM/dd/yyyy hh:mm:ss.fff") + "] " +
                                                                "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                                                "Ticks (" + lcTrade.Price + ") " +
                                                                "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] ExchangeTime [" + lcTrade.ExchangeTime.ToString("MM/dd/yyyy hh:mm:ss.fff") + "] ExchangeID [" + lcTrade.ExchangeTradeID + "]"));
                                                        }
                                                        else {
                                                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                                                poSpreaderMarket.MarketID + " - Current Session Trade" + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                                                "OrderID [" + lcOrder.TagRelationID + "] LegOrderID [" + lcOrder.UniqueID + "] Trade Time [" + lcTrade.Time.ToString("MM/dd/yyyy hh:mm:ss.fff") + "] " +
                                                                "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                                                "Ticks (" + lcTrade.Price + ") " +
                                                                "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] ExchangeTime [" + lcTrade.ExchangeTime.ToString("MM/dd/yyyy hh:mm:ss.fff") + "] ExchangeID [" + lcTrade.ExchangeTradeID + "]"));
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else {
                                        foreach (LegMarket l in poSpreaderMarket.LegMarkets) {
                                            if (l.Market.MarketID == lcOrder.Market.MarketID) {
                                                foreach (Trade lcTrade in lcOrder.Trades.Trades) {
                                                    llLegTrades.Add(lcTrade);

                                                    if (pbNotifyAccountActivityRelatedTrades) {
                                                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                                            poSpreaderMarket.MarketID + " - Related Trade" + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                                            "LegOrderID [" + lcOrder.UniqueID + "] Trade Time [" + lcTrade.Time.ToString("MM/dd/yyyy hh:mm:ss.fff") + "] " +
                                                            "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                                            "Ticks (" + lcTrade.Price + ") " +
                                                            "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] ExchangeTime [" + lcTrade.ExchangeTime.ToString("MM/dd/yyyy hh:mm:ss.fff") + "] ExchangeID [" + lcTrade.ExchangeTradeID + "]"));
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // GetImpliedTrades is called only when leg trades were found; otherwise the
                    // empty list is returned.
                    if (llLegTrades.Count > 0) {
                        lcImpliedTrades = GetImpliedTrades(poSpreaderMarket, llLegTrades);
                    }
                }
                catch (Exception) {
                    return lcImpliedTrades;
                }
            }

            return lcImpliedTrades;
        }

        /// <summary>
        /// Collects the distinct MarketIDs of the trades, then returns the first definition, in
        /// dictionary enumeration order, whose every leg MarketID is among them. Trades on M1, M2
        /// and M3 match legs M1 and M2 but not legs M1 and M4. Extra trade markets do not block a
        /// match, and a definition with no legs never matches. Returns null when no definition
        /// qualifies.
        /// </summary>
        public static SpreadDefinition GetStrategyFromTrades(List<Trade> poTrades) {
            SpreadDefinition loStrategyDef = null;

            // Get unique market ids
            List<string> llMarketIdList = new List<string>();

            foreach (Trade l1 in poTrades) {
                if (!llMarketIdList.Contains(l1.Order.Market.MarketID)) {
                    llMarketIdList.Add(l1.Order.Market.MarketID);
                }
            }

            foreach (var lcSpreadDef in _Definitions) {
                bool lbMatch = false;
                foreach (SpreadLegDefinition l2 in lcSpreadDef.Value.Legs) {
                    // One leg market missing from the trades rejects the definition and ends its
                    // scan.
                    if (!llMarketIdList.Contains(l2.MarketID)) {
                        lbMatch = false;
                        break;
                    }
                    else {
                        lbMatch = true;
                    }
                }

                if (lbMatch) {
                    loStrategyDef = lcSpreadDef.Value;
                    break;
                }
            }

            return loStrategyDef;
        }

        public static List<Trade> GetImpliedTrades(SpreaderMarket poSpreaderMarket, List<Trade> poLegTrades) {
            List<Trade> lcImpliedTrades = new List<Trade>();

            return lcImpliedTrades;
        }

        // GetSpreaderOrderTrades includes only custom spreader orders
        public static Dictionary<string, List<Trade>> GetAllSpreaderOrderFills(string psAccountID, bool pbNotifyAccountActivity = false, bool pbPersistCollection = true) {
            Dictionary<string, List<Trade>> ldAllOrdersAndTrades = new Dictionary<string, List<Trade>>();

            try {
                Dictionary<string, Order> ldWorkingOrders = GetFilledOrders(psAccountID, pbNotifyAccountActivity, FilledOrderType.OnlyCustomStrategies);

                if (pbPersistCollection) {
                    _FilledOrders = ldWorkingOrders;
                }

                foreach (var lcWorkingOrder in ldWorkingOrders) {
                    // Get all trades for all strategy market orders
                    ldAllOrdersAndTrades[lcWorkingOrder.Value.UniqueID] = GetOrderFills(lcWorkingOrder.Key, pbNotifyAccountActivity);
                }
            }
            catch (Exception) {
                return ldAllOrdersAndTrades;
            }

            return ldAllOrdersAndTrades;
        }

        /// <summary>
        /// Groups completed strategy leg orders that have fills by TagRelationID, so all legs of
        /// one strategy order end up together. For each group it looks up the definition, finds the
        /// strategy market from the legs' markets, and lists the previous-session spread trades of
        /// a SpreaderPosition for the first order's account. Finally it announces each order with
        /// its trades and trade legs. The spread-trade, no-trade and null-market messages post
        /// whether or not pbNotifyAccountActivity is set.
        /// </summary>
        public static void ResolveStrategyOrdersAndFills(Dictionary<string, Order> pdFilledOrders, Dictionary<string, List<Trade>> pdOrdersAndFills, bool pbNotifyAccountActivity = true) { 
            Dictionary<string, List<Order>> ldExternalResolve = new Dictionary<string, List<Order>>();

            foreach (KeyValuePair<string, Order> lcFilledOrderKVP in pdFilledOrders) {
                Order lcOrder = lcFilledOrderKVP.Value;

                // get the custom strategy definition
                if (lcOrder.TagRelationID != "" && lcOrder.TagRelationID != null && lcOrder.Status == OrderStatus.Completed && lcOrder.TotalFillVolume > 0) {
                    if (ldExternalResolve.ContainsKey(lcOrder.TagRelationID)) {
                        ldExternalResolve[lcOrder.TagRelationID].Add(lcOrder);
                    }
                    else {
                        List<Order> llFilledOrders = new List<Order>();
                        llFilledOrders.Add(lcOrder);
                        ldExternalResolve[lcOrder.TagRelationID] = llFilledOrders;
                    }
                }
            }

            foreach (KeyValuePair<string, List<Order>> lcFilledOrders in ldExternalResolve) {
                // The relation ID is split at ':' into the order ID (first part) and the
                // definition ID (second part), so O17:S/AB12 gives order O17 of definition S/AB12.
                // IDs without a ':' skip the lookup, but their orders are still announced below.
                string[] legNames = lcFilledOrders.Key.Split(new char[] { ':' });

                if (legNames.Length > 1) {
                    string strategyDefinitionID = legNames[1];
                    string orderID = legNames[0];

                    if (_Definitions.ContainsKey(strategyDefinitionID)) { 

                        SpreadDefinition lsDef = _Definitions[strategyDefinitionID];

                        if (pbNotifyAccountActivity) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                            "FILLED Strategy [" + strategyDefinitionID + "] Available. Desc [" + lsDef.Description + "] OrderID [" + orderID + "]"));
                        }

                        // Passing the orders lets GetStrategyMarket pick the created market whose
                        // legs all appear among these orders' markets.
                        SpreaderMarket lcStrategyMarket = GetStrategyMarket(lsDef, null, lcFilledOrders.Value);

                        if (lcStrategyMarket != null && _Host != null) {
                            // Every list in ldExternalResolve is created holding one order, so
                            // Value[0] always exists.
                            SpreaderPosition lcSpreaderPosition = new SpreaderPosition(_Host, _Host.AccountData.Accounts[lcFilledOrders.Value[0].Account.AccountID], lcStrategyMarket);
                            var losStrategyTrades = lcSpreaderPosition.GetPreviousSessionsSpreadTrades(lsDef, true, true);
                            if (losStrategyTrades.Count > 0) {
                                foreach(var lcStrategyOrderID in losStrategyTrades) {
                                    foreach (SpreadTrade trade in lcStrategyOrderID.Value) {
                                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                            "FILLED Strategy [" + strategyDefinitionID + "] Desc [" + lsDef.Description + "] - SpreadTrade [" + trade.Display + "]"));
                                    }
                                }
                            }
                            else {
                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                "Strategy [" + strategyDefinitionID + "] Desc [" + lsDef.Description + "] - No Strategy trades from position object"));
                            }

                        } else {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                            "Strategy [" + strategyDefinitionID + "] Desc [" + lsDef.Description + "] - Null Market or Host"));
                        }
                    }
                }

                // This per-order announcement runs for every group, including groups whose ID had
                // no ':' or whose definition is not loaded.
                foreach (Order lcOrder in lcFilledOrders.Value) {
                    if (pbNotifyAccountActivity) {
                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                            "FILLED Strategy Order: ID [" + lcOrder.TagRelationID + "] LegOrderID [" + lcOrder.UniqueID + "] Type [" + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? "Reverse Strategy - Backout)] " : "Normal] ") +
                            (lcOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcOrder.NewVolume + "@" + (lcOrder.WorkingPrice != 0 ? Price.ToDisplay(lcOrder.Market, lcOrder.WorkingPrice) : "Market") + " (" + lcOrder.WorkingPrice + ") " +
                            "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] Submit Time [" + lcOrder.SubmitTime.ToString("dd MMM yyyy HH:mm:ss.fff") + "] Account [" + lcOrder.Account.AccountName + "] User [" + lcOrder.Username + "]"));

                        foreach (Trade lcTrade in lcOrder.Trades.Trades) {
                            if (pbNotifyAccountActivity) {
                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                    "Trades of [" + lcOrder.TagRelationID + "] - Fill (" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                    "Ticks (" + lcTrade.Price + ") " +
                                    "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] Trade Time [" + lcTrade.Time.ToString("dd MMM yyyy HH:mm:ss.fff") + "] Account [" + lcOrder.Account.AccountName + "] User [" + lcOrder.Username + "]"));
                            }
                        }

                        foreach (TradeLeg lcTrade in lcOrder.Trades.TradeLegs) {
                            if (pbNotifyAccountActivity) {
                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                    "TradeLegs of [" + lcOrder.TagRelationID + "] - Fill (" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                    "Ticks (" + lcTrade.Price + ") " +
                                    "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] Trade Time [" + lcTrade.Time.ToString("dd MMM yyyy HH:mm:ss.fff") + "] Account [" + lcOrder.Account.AccountName + "] User [" + lcOrder.Username + "]"));
                            }
                        }
                    }
                }
            }
        }

        // GetNonSpreaderOrderTrades includes only non-custom spreader orders.  Break the orders down too.
        public static Dictionary<string, List<Trade>> GetNonSpreaderOrderFills(string psAccountID, bool pbNotifyAccountActivity = false) {
            Dictionary<string, List<Trade>> ldWorkingOrdersTrades = new Dictionary<string, List<Trade>>();

            try {
                Dictionary<string, Order> ldNonSpreaderFilledOrders = GetFilledOrders(psAccountID, pbNotifyAccountActivity, FilledOrderType.OnlyNonCustomStrategies);

                TradeComparer lcComparer = new TradeComparer();

                foreach (var lcNonSpreaderFilledOrder in ldNonSpreaderFilledOrders) {
                    List<Trade> llFilledOrdersAndFills = GetOrderFills(lcNonSpreaderFilledOrder.Key, pbNotifyAccountActivity, ldNonSpreaderFilledOrders);
                    llFilledOrdersAndFills.Sort(lcComparer);

                    ldWorkingOrdersTrades[lcNonSpreaderFilledOrder.Value.UniqueID] = llFilledOrdersAndFills;
                }
            }
            catch (Exception) {
                return ldWorkingOrdersTrades;
            }

            return ldWorkingOrdersTrades;
        }

        /// <summary>
        /// Rebuilds fills from the cached _FilledOrders and _Trades for one account, grouped by
        /// strategy order ID (TagRelationID), so every leg of one strategy order lands in one
        /// sorted list. Backout orders (non-empty Tag) are skipped by default, and
        /// pbOnlyPreviousSession keeps only trades older than _ConnectionTime. Both caches must
        /// already be filled, as the reset path of GetCurrentPortfolio does.
        /// </summary>
        public static Dictionary<string, List<Trade>> GetFillsFromPreviousSessions(string psAccountID, bool pbOnlyPreviousSession = false, bool pbExcludeBackOutOrders = true, bool pbNotifyAccountActivity = false) {
            Dictionary<string, List<Trade>> ldStrategyCurrentSessionWorkingOrdersTrades = new Dictionary<string, List<Trade>>();

            try {
                foreach (KeyValuePair<string, Order> lcFilledOrderKVP in _FilledOrders) {
                    if (lcFilledOrderKVP.Value.Account.AccountID != psAccountID) {
                        continue;
                    }

                    if (pbExcludeBackOutOrders && lcFilledOrderKVP.Value.Tag != "" && lcFilledOrderKVP.Value.Tag != null) {
                        continue;
                    }

                    List<Trade> llCurrentFilledOrderWithFills = new List<Trade>();

                    // Reusing the stored list makes a second leg of the same strategy order append
                    // to it in place; the sort below then reorders the merged list.
                    if (ldStrategyCurrentSessionWorkingOrdersTrades.ContainsKey(lcFilledOrderKVP.Value.TagRelationID)) {
                        llCurrentFilledOrderWithFills = ldStrategyCurrentSessionWorkingOrdersTrades[lcFilledOrderKVP.Value.TagRelationID];
                    }
                    else {
                        llCurrentFilledOrderWithFills = new List<Trade>();
                    }

                    // A leg order present in _FilledOrders but missing from _Trades throws
                    // KeyNotFoundException here, and the catch then returns the groups built so
                    // far.
                    foreach (var lcTrade in _Trades[lcFilledOrderKVP.Value.UniqueID]) {
                        if (pbOnlyPreviousSession) {
                            if (lcTrade.Time < _ConnectionTime) {
                                llCurrentFilledOrderWithFills.Add(lcTrade);

                                if (pbNotifyAccountActivity) {
                                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                        "OrderID: " + lcTrade.Order.TagRelationID + " - Spread Leg Fill (Previous Session) " + ((lcTrade.Order.Tag != "" && lcTrade.Order.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                        "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                        "Ticks (" + lcTrade.Price + ") " +
                                        "[" + lcTrade.Order.Market.Display.Description() + "] MarketID [" + lcTrade.Order.Market.MarketID + "] LegOrderID [" + lcTrade.Order.UniqueID + "] Trade Time [" + lcTrade.Time + "]"));
                                }
                            }
                        }
                        else {
                            llCurrentFilledOrderWithFills.Add(lcTrade);

                            if (pbNotifyAccountActivity) {
                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                    "OrderID: " + lcTrade.Order.TagRelationID + " - Spread Leg Fill " + ((lcTrade.Order.Tag != "" && lcTrade.Order.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                    "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                    "Ticks (" + lcTrade.Price + ") " +
                                    "[" + lcTrade.Order.Market.Display.Description() + "] MarketID [" + lcTrade.Order.Market.MarketID + "] LegOrderID [" + lcTrade.Order.UniqueID + "] Trade Time [" + lcTrade.Time + "]"));
                            }
                        }
                    }

                    // Empty groups are not added, for example when all of an order's fills are
                    // from the current session and only previous ones are wanted.
                    if (llCurrentFilledOrderWithFills.Count > 0) {
                        TradeComparer lcComparer = new TradeComparer();
                        llCurrentFilledOrderWithFills.Sort(lcComparer);
                        ldStrategyCurrentSessionWorkingOrdersTrades[lcFilledOrderKVP.Value.TagRelationID] = llCurrentFilledOrderWithFills;
                    }
                }
            }
            catch (Exception) {
                return ldStrategyCurrentSessionWorkingOrdersTrades;
            }

            return ldStrategyCurrentSessionWorkingOrdersTrades;
        }

        /// <summary>
        /// Returns the Trades followed by the TradeLegs of one filled order, looked up by UniqueID
        /// in pdFilledOrders or, when that is null, in _FilledOrders. An unknown ID gives an empty
        /// list. If _FilledOrders is still null, the lookup throws and the catch also returns an
        /// empty list.
        /// </summary>
        public static List<Trade> GetOrderFills(string psOrderID, bool pbNotifyAccountActivity = false, Dictionary<string, Order> pdFilledOrders = null) {
            List<Trade> llFilledOrderTrades = new List<Trade>();

            Dictionary<string, Order> ldFilledOrders = null;

            if (pdFilledOrders != null) {
                ldFilledOrders = pdFilledOrders;
            } 
            else {
                ldFilledOrders = _FilledOrders;
            }

            try {
                if(ldFilledOrders.ContainsKey(psOrderID)) {
                    TradeData lcTradeData = ldFilledOrders[psOrderID].Trades;
                    Order lcOrder = ldFilledOrders[psOrderID];

                    foreach (Trade lcTrade in lcTradeData.Trades) {
                        llFilledOrderTrades.Add(lcTrade);
                        if (pbNotifyAccountActivity) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                "Order Ident: " + lcOrder.TagRelationID +
                                " - Leg Fill" + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") " +
                                "Ticks (" + lcTrade.Price + ") " +
                                "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] LegOrderID [" + lcOrder.UniqueID + "] Trade Time [" + lcTrade.Time.ToString("dd MMM yyyy HH:mm:ss.fff") + "] Account [" + lcOrder.Account.AccountName + "] User [" + lcOrder.Username + "]"));
                        }
                    }

                    foreach (Trade lcTradeLeg in lcTradeData.TradeLegs) {
                        llFilledOrderTrades.Add(lcTradeLeg);
                        if (pbNotifyAccountActivity) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification(
                                "Order Ident: " + lcOrder.TagRelationID +
                                " - Leg Fill " + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                "(" + (lcTradeLeg.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTradeLeg.Display.Volume + " of " + lcTradeLeg.Order.NewVolume + " @ " + lcTradeLeg.Display.Price + ") " +
                                "Ticks (" + lcTradeLeg.Price + ") " +
                                "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] LegOrderID [" + lcOrder.UniqueID + "] Trade Time [" + lcTradeLeg.Time.ToString("dd MMM yyyy HH:mm:ss.fff") + "] Account [" + lcOrder.Account.AccountName + "] User [" + lcOrder.Username + "]"));
                        }
                    }
                }
            }
            catch (Exception) {
                return llFilledOrderTrades;
            }

            return llFilledOrderTrades;
        }
 
        /// <summary>
        /// With pbResetInternalPortfolio, replaces all four caches and returns true. Otherwise it
        /// reads fresh data and changes the caches only when both the compare and event flags are
        /// set. In that case it stores each changed collection, raises one PortfolioChanged per
        /// changed kind, and returns whether anything changed. Both branches replace _FilledOrders,
        /// because GetAllSpreaderOrderFills persists by default.
        /// </summary>
        public static bool GetCurrentPortfolio(string psAccountID, bool pbAccountActivityNotifyWorkingOrdersPositions = false, bool pbAccountActivityNotifyFilledOrderTrades = false, bool pbResetInternalPortfolio = false, bool pbCompareAgainstInternalPortfolio = false, bool pbPortFolioChangedEvent = false) {
            bool lbHasPortFolioChanged = false;

            if (pbResetInternalPortfolio) {
                _OpenPositions = GetOpenPositions(psAccountID, pbAccountActivityNotifyWorkingOrdersPositions);
                _WorkingOrders = GetSpreaderWorkingOrders(psAccountID, pbAccountActivityNotifyWorkingOrdersPositions);
                // This call also replaces _FilledOrders, and the next line depends on that:
                // GetFillsFromPreviousSessions reads _FilledOrders together with the _Trades just
                // stored.
                _Trades = GetAllSpreaderOrderFills(psAccountID, pbAccountActivityNotifyFilledOrderTrades);
                
                _PreviousTrades = GetFillsFromPreviousSessions(psAccountID, true);
                
                lbHasPortFolioChanged = true;
            }
            else {
                Dictionary<string, int> ldOpenPositions = GetOpenPositions(psAccountID, pbAccountActivityNotifyWorkingOrdersPositions);
                Dictionary<string, Order> ldWorkingOrders = GetSpreaderWorkingOrders(psAccountID, pbAccountActivityNotifyWorkingOrdersPositions);
                Dictionary<string, List<Trade>> ldTrades = GetAllSpreaderOrderFills(psAccountID, pbAccountActivityNotifyFilledOrderTrades);

                // The Compare methods read the cached collections directly, so an earlier reset
                // must have filled them.
                if (pbCompareAgainstInternalPortfolio) {
                    bool lbOpenPositionChanged  = CompareOpenPositions(ldOpenPositions);
                    bool lbWorkingOrdersChanged = CompareWorkingOrders(ldWorkingOrders);
                    bool lbTradesChanged        = CompareTrades(ldTrades);

                    if (pbPortFolioChangedEvent) {
                        // All changed caches are replaced before any event fires, so every handler
                        // sees the complete new portfolio whichever kind of change it reacts to.
                        if (lbOpenPositionChanged) {
                            _OpenPositions = ldOpenPositions;
                        }

                        if (lbWorkingOrdersChanged) {
                            _WorkingOrders = ldWorkingOrders;
                        }

                        if (lbTradesChanged) {
                            _Trades = ldTrades;
                        }

                        if (lbOpenPositionChanged) {
                            OnPortfolioChanged(PortfolioChangedEventArgs.ChangeType.OpenPosition);
                        }

                        if (lbWorkingOrdersChanged) {
                            OnPortfolioChanged(PortfolioChangedEventArgs.ChangeType.WorkingOrder);
                        }

                        if (lbTradesChanged) {
                            OnPortfolioChanged(PortfolioChangedEventArgs.ChangeType.Trade);
                        }

                        if (lbOpenPositionChanged || lbWorkingOrdersChanged || lbTradesChanged) {
                            lbHasPortFolioChanged = true;
                        }
                    }
                }
            }

            return lbHasPortFolioChanged;
        }

        // Positions compares strategy and market positions for any associated changes
        public static bool CompareOpenPositions(Dictionary<string, int> pdOpenPositions) {
            bool lbDifferences = false;

            if (_OpenPositions.Count != pdOpenPositions.Count) {
                if (pdOpenPositions.Count == 0) {
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("No Current Open Positions. Previous Open Positions have changed."));
                }
                else {
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Current Open Positions have changed."));
                }

                foreach (KeyValuePair<string, int> lcPKVP in pdOpenPositions) {
                    if (_OpenPositions.ContainsKey(lcPKVP.Key)) {
                        if (_OpenPositions[lcPKVP.Key] != lcPKVP.Value) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Number of Open Positions changed for this market: [" + lcPKVP.Key + "] Current Open Position: { " + (lcPKVP.Value < 0 ? "SHORT " : "LONG ") + Math.Abs(lcPKVP.Value) + " }"));
                        }
                    } else {
                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Open Positions for market: [" + lcPKVP.Key + "] Current Open Position: { " + (lcPKVP.Value < 0 ? "SHORT " : "LONG ") + Math.Abs(lcPKVP.Value) + " }"));
                    }
                }

                foreach (KeyValuePair<string, int> lcPKVP in _OpenPositions) {
                    if (!pdOpenPositions.ContainsKey(lcPKVP.Key)) {
                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Previous Open Positions have closed for market: [" + lcPKVP.Key + "]  Previous Open Position: { " + (lcPKVP.Value < 0 ? "SHORT " : "LONG ") + Math.Abs(lcPKVP.Value) + " }"));
                    }
                }

                lbDifferences = true;
            }
            else {
                // Equal counts of zero mean there were no positions before and none now, so there
                // is nothing to report.
                if (pdOpenPositions.Count == 0) {
                }
                else {
                    foreach (KeyValuePair<string, int> lcPKVP in pdOpenPositions) {
                        if (!_OpenPositions.ContainsKey(lcPKVP.Key)) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Open Positions for market: [" + lcPKVP.Key + "] Current Open Position: { " + (lcPKVP.Value < 0 ? "SHORT " : "LONG ") + Math.Abs(lcPKVP.Value) + " }"));
                            lbDifferences = true;
                        }
                    }

                    foreach (KeyValuePair<string, int> lcPKVP in _OpenPositions) {
                        if (!pdOpenPositions.ContainsKey(lcPKVP.Key)) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Previous Position closed: [" + lcPKVP.Key + "] Previous Open Position: { " + (lcPKVP.Value < 0 ? "SHORT " : "LONG ") + Math.Abs(lcPKVP.Value) + " }"));
                            lbDifferences = true;
                        }
                    }
                }
            }

            return lbDifferences;
        }

        // Compare custom strategy working orders for any changes that might affect state
        public static bool CompareWorkingOrders(Dictionary<string, Order> pdCurrentWorkingOrders) {
            bool lbDifferences = false;

            if (_WorkingOrders.Count != pdCurrentWorkingOrders.Count) {
                if (pdCurrentWorkingOrders.Count == 0) {
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("No Current Working Orders. Previous Working Orders have changed."));
                }
                else {
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Current Working Orders have changed."));
                }

                foreach (KeyValuePair<string, Order> lcPKVP in pdCurrentWorkingOrders) {
                    if (_WorkingOrders.ContainsKey(lcPKVP.Key)) {
                        continue;
                    }
                    else {
                        var lcOrder = lcPKVP.Value;

                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Custom Strategies Working Order " + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                            (lcOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcOrder.NewVolume + "@" + Price.ToDisplay(lcOrder.Market, lcOrder.WorkingPrice) + " (" + lcOrder.WorkingPrice + ") " +
                            "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] LegOrderID [" + lcOrder.UniqueID + "] Strategy OrderID [" + lcOrder.TagRelationID + "]"));
                    }
                }

                foreach (KeyValuePair<string, Order> lcPKVP in _WorkingOrders) {
                    if (!pdCurrentWorkingOrders.ContainsKey(lcPKVP.Key)) {
                        var lcOrder = lcPKVP.Value;
                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Previous Working Order no longer working " + ((lcOrder.Tag != "" && lcOrder.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                            (lcOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcOrder.NewVolume + "@" + Price.ToDisplay(lcOrder.Market, lcOrder.WorkingPrice) + " (" + lcOrder.WorkingPrice + ") " +
                            "[" + lcOrder.Market.Display.Description() + "] MarketID [" + lcOrder.Market.MarketID + "] LegOrderID [" + lcOrder.UniqueID + "] Strategy OrderID [" + lcOrder.TagRelationID + "]"));
                    }
                }

                lbDifferences = true;
            }
            else {
                if (pdCurrentWorkingOrders.Count == 0) {
                }
                else {
                    foreach (KeyValuePair<string, Order> lcPKVP in pdCurrentWorkingOrders) {
                        if (!_WorkingOrders.ContainsKey(lcPKVP.Key)) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Working Order " + ((lcPKVP.Value.Tag != "" && lcPKVP.Value.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                (lcPKVP.Value.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcPKVP.Value.NewVolume + "@" + Price.ToDisplay(lcPKVP.Value.Market, lcPKVP.Value.WorkingPrice) + " (" + lcPKVP.Value.WorkingPrice + ") " +
                                "[" + lcPKVP.Value.Market.Display.Description() + "] MarketID [" + lcPKVP.Value.Market.MarketID + "] LegOrderID [" + lcPKVP.Value.UniqueID + "] Strategy OrderID [" + lcPKVP.Value.TagRelationID + "]"));
                            lbDifferences = true;
                        }
                    }

                    foreach (KeyValuePair<string, Order> lcPKVP in _WorkingOrders) {
                        if (!pdCurrentWorkingOrders.ContainsKey(lcPKVP.Key)) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Previous Working Order closed " + ((lcPKVP.Value.Tag != "" && lcPKVP.Value.Tag != null) ? " (Reverse Strategy - Backout): " : ": ") +
                                (lcPKVP.Value.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lcPKVP.Value.NewVolume + "@" + Price.ToDisplay(lcPKVP.Value.Market, lcPKVP.Value.WorkingPrice) + " (" + lcPKVP.Value.WorkingPrice + ") " +
                                "[" + lcPKVP.Value.Market.Display.Description() + "] MarketID [" + lcPKVP.Value.Market.MarketID + "] LegOrderID [" + lcPKVP.Value.UniqueID + "] Strategy OrderID [" + lcPKVP.Value.TagRelationID + "]"));
                            lbDifferences = true;
                        }
                    }
                }
            }

            return lbDifferences;
        }

        /// <summary>
        /// For each current order key: an unknown key announces all of its trades, and a known key
        /// with a different count announces entries from the old count onward. An order dropped
        /// from the current set is not reported. An empty current set only posts a message and
        /// returns false.
        /// </summary>
        public static bool CompareTrades(Dictionary<string, List<Trade>> plTrades) {
            bool lbDifferences = false;

            if (plTrades.Count == 0) {
                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("No Current Trades Reported."));
            }
            else {
                foreach (KeyValuePair<string, List<Trade>> lcPKVP in plTrades) {
                    if (_Trades.ContainsKey(lcPKVP.Key)) {
                        List<Trade> this_trades = _Trades[lcPKVP.Key];
                        if (this_trades.Count != lcPKVP.Value.Count) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Trades from Previous OrderID [" + lcPKVP.Key + "] [" + lcPKVP.Value[0].Order.Market.Display.Description() + "]"));

                            // The new trades are taken to be the tail of the list: 2 cached and 3
                            // current trades report only index 2.
                            for (int i = this_trades.Count; i < lcPKVP.Value.Count; i++) {
                                Trade lcTrade = lcPKVP.Value[i];
                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Trade: [" + lcTrade.Order.Market.Display.Description() + "] " +
                                        "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") Volume (" + lcTrade.Volume + ") Ticks (" + lcTrade.Price + ") " +
                                        "OrderID [" + lcTrade.Order.UniqueID + "]"));
                            }

                            lbDifferences = true;
                        }
                    }
                    else {
                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Trades from OrderID [" + lcPKVP.Key + "] [" + lcPKVP.Value[0].Order.Market.Display.Description() + "]"));

                        foreach (Trade lcTrade in lcPKVP.Value) {
                            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("New Trade: [" + lcTrade.Order.Market.Display.Description() + "] " +
                                    "(" + (lcTrade.Display.BuySell == "Buy" ? "Bought" : "Sold") + " " + lcTrade.Display.Volume + " of " + lcTrade.Order.NewVolume + " @ " + lcTrade.Display.Price + ") Volume (" + lcTrade.Volume + ") Ticks (" + lcTrade.Price + ") " +
                                    "OrderID [" + lcTrade.Order.UniqueID + "]"));
                        }

                        lbDifferences = true;
                    }
                }
            }

            return lbDifferences;
        }

        /// <summary>
        /// Builds the MarketID-to-definitions index from every leg that has a fixed MarketID. A
        /// definition with two legs on one market is listed twice for it. Any exception returns an
        /// empty index rather than a partial one.
        /// </summary>
        private static Dictionary<string, List<SpreadDefinition>> GetMarketsForDefinedStrategies() {
            Dictionary<string, List<SpreadDefinition>> ldMarketIdsToDefinedMarkets = new Dictionary<string, List<SpreadDefinition>>();

            try {
                foreach (KeyValuePair<string, SpreadDefinition> lcSpreadDef in _Definitions) {
                    foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                        if (lcSpreadLegDef.MarketID != "" && lcSpreadLegDef.MarketID != null) {
                            List<SpreadDefinition> llDefinitions;
                            if(ldMarketIdsToDefinedMarkets.ContainsKey(lcSpreadLegDef.MarketID)) {
                                llDefinitions = ldMarketIdsToDefinedMarkets[lcSpreadLegDef.MarketID];
                            }
                            else {
                                llDefinitions = new List<SpreadDefinition>();
                            }

                            llDefinitions.Add(lcSpreadDef.Value);

                            ldMarketIdsToDefinedMarkets[lcSpreadLegDef.MarketID] = llDefinitions;
                        }
                    }
                }
            }
            catch (Exception) {
                ldMarketIdsToDefinedMarkets.Clear();
                return ldMarketIdsToDefinedMarkets;
            }

            return ldMarketIdsToDefinedMarkets;
        }
        
        /*
        * Compares account positions against the strategy definitions to determine
        * whether the positions of each strategy are balanced.
        */
        public static Dictionary<string, ImpliedPositionBalance> CheckImpliedPositions(string psAccountID, bool pbNotifyAccountActivity = true) {
            Dictionary<string, ImpliedPositionBalance> ldStrategyBalanceStatus = new Dictionary<string, ImpliedPositionBalance>();

            try {
                if (_Host != null) {

                    // Report implied open positions
                    if (pbNotifyAccountActivity) {
                        if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                            var lcAccount = _Host.AccountData.Accounts[psAccountID];

                            if (lcAccount.Type != Account.AccountType.Admin) { 
                                // Argument order: no notification, no non-implied positions,
                                // implied positions only.
                                Dictionary<string, int> ldImpliedOpenPositions = GetOpenPositions(lcAccount.AccountID, false, false, true);

                                foreach (KeyValuePair<string, int> lcPKVP in ldImpliedOpenPositions) {
                                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Implied Open Position [" + lcPKVP.Key + "] Positions (" + lcPKVP.Value + ") Account (" + lcAccount.AccountNumber + ")"));
                                }
                            }
                        }
                    }

                    if (psAccountID != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                        var lcAccount = _Host.AccountData.Accounts[psAccountID];

                        if (lcAccount.Type != Account.AccountType.Admin) { 
                            // Collect open positions that are non-implied positions
                            Dictionary<string, int> ldOpenPositions = GetOpenPositions(lcAccount.AccountID, false, true, false);

                            if (ldOpenPositions.Count > 0) {
                                // Strategy balances determined by first market not found with open position or not meeting trade ratios
                                ImpliedPositionBalance lenStrategyBalanceStatus = ImpliedPositionBalance.Undetermined;

                                // Check open positions against defined strategies
                                foreach (KeyValuePair<string, SpreadDefinition> lcSpreadDef in _Definitions) {
                                    bool lbMatchingOpenPositions = false;
                                    // Reset for each definition, so one definition's result never
                                    // carries into the next.
                                    lenStrategyBalanceStatus = ImpliedPositionBalance.Balanced; // assume balance until there is evidence to the contrary

                                    foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                                        // A leg without a fixed market cannot be matched to a
                                        // position, so the whole definition becomes Undetermined
                                        // and its leg scan stops.
                                        if (lcSpreadLegDef.MarketID == "" || lcSpreadLegDef.MarketID == null) {
                                            lenStrategyBalanceStatus = ImpliedPositionBalance.Undetermined;
                                            break;
                                        }

                                        if (ldOpenPositions.ContainsKey(lcSpreadLegDef.MarketID)) {
                                            lbMatchingOpenPositions = true;

                                            if (pbNotifyAccountActivity) {
                                                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Related Open Position [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "]: MarketID [" + lcSpreadLegDef.MarketID + "] #Positions (" + ldOpenPositions[lcSpreadLegDef.MarketID] + ") Account (" + lcAccount.AccountNumber + ")"));
                                            }
                                        }
                                        else {
                                            // There is no break here, so later legs can still set
                                            // lbMatchingOpenPositions; that flag separates
                                            // MissingAtLeastOne from MissingAll.
                                            lenStrategyBalanceStatus = ImpliedPositionBalance.UnBalanced_Market_MissingAtLeastOne;
                                        }
                                    }

                                    if (lenStrategyBalanceStatus == ImpliedPositionBalance.Undetermined) {
                                        if (pbNotifyAccountActivity) {
                                            string unmatched = "";

                                            // Lists each unfixed leg and, through the strategy's
                                            // contract, any open position on a market of that
                                            // leg's contract, as a possibly related position.
                                            foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                                                if (lcSpreadLegDef.MarketID == "" || lcSpreadLegDef.MarketID == null) {
                                                    unmatched += " (" + lcSpreadLegDef.ExchangeID + "," + lcSpreadLegDef.ContractID + ")";

                                                    // Include Leg Markets In Related Position Match
                                                    SpreaderExchange lcSpreaderExchange = Host.MarketData.Exchanges[lcSpreadDef.Value.SpreadGroup] as SpreaderExchange;
                                                    SpreaderContract lcSpreadConract = lcSpreaderExchange.GetSpreaderContract(lcSpreadDef.Value);

                                                    if (lcSpreadConract != null) {
                                                        foreach (var lcMarket in lcSpreadConract.GetLegContract(lcSpreadLegDef.ExchangeID, lcSpreadLegDef.ContractID).Markets) {
                                                            if (ldOpenPositions.ContainsKey(lcMarket.MarketID)) {
                                                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Possibly Related Open Position [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "]: MarketID [" + lcMarket.MarketID + "] #Positions (" + ldOpenPositions[lcMarket.MarketID] + ") Account (" + lcAccount.AccountNumber + ")"));
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else {
                                        if (lbMatchingOpenPositions) {
                                            // At least one leg market was missing, so the ratio
                                            // checks are skipped and the status stays
                                            // MissingAtLeastOne.
                                            if (lenStrategyBalanceStatus != ImpliedPositionBalance.Balanced) {
                                                if (pbNotifyAccountActivity) {
                                                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Unbalanced per insufficient markets in open positions [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "] Account (" + lcAccount.AccountNumber + ")"));
                                                }
                                            }
                                            else {
                                                // Check the leg positions against the trade ratios of the definition
                                                foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                                                    int liLegPositions = ldOpenPositions[lcSpreadLegDef.MarketID];
                                                    // Not enough trade ratio legs to support existing strategy
                                                    if (Math.Abs(liLegPositions) < Math.Abs(lcSpreadLegDef.TradeRatio)) {
                                                        lenStrategyBalanceStatus = ImpliedPositionBalance.UnBalanced_TradeRatio_NotEnoughPositions;
                                                        break;
                                                    }
                                                    else {
                                                        // Trade ratio not in mulitple exact equality
                                                        if (liLegPositions % lcSpreadLegDef.TradeRatio != 0) {
                                                            lenStrategyBalanceStatus = ImpliedPositionBalance.UnBalanced_TradeRatio_NotExactNumberOfPositions;
                                                            break;
                                                        }
                                                    }

                                                }

                                                // Get multiples to determine if they are balanced in terms of multiples of trade ratios across all open positions
                                                if (lenStrategyBalanceStatus == ImpliedPositionBalance.Balanced) {
                                                    int[] trade_ratios = new int[lcSpreadDef.Value.Legs.Count];
                                                    int[] open_positions = new int[lcSpreadDef.Value.Legs.Count];

                                                    // Fill array values
                                                    int j = 0;

                                                    foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                                                        trade_ratios[j] = lcSpreadLegDef.TradeRatio;
                                                        open_positions[j++] = ldOpenPositions[lcSpreadLegDef.MarketID];
                                                    }

                                                    // Get positions
                                                    int lenMaxTradeRatioMult = 0;
                                                    int lenMinTradeRatioMult = int.MaxValue;

                                                    j = 0;
                                                    
                                                    for (j = 0; j < lcSpreadDef.Value.Legs.Count; j++) {
                                                        // Integer multiple per leg, computed on absolute
                                                        // positions. Ratios 1 and 2 with positions 3 and -6
                                                        // give multiples 3 and 3, which passes. Positions 3
                                                        // and 4 give 3 and 2, so the second leg differs from
                                                        // the maximum of 3 and the status becomes
                                                        // NotExactMultiples.
                                                        lenMaxTradeRatioMult = Math.Max(lenMaxTradeRatioMult, Math.Abs(open_positions[j]) / trade_ratios[j]);
                                                        lenMinTradeRatioMult = Math.Min(lenMinTradeRatioMult, Math.Abs(open_positions[j]) / trade_ratios[j]);
                                                    }

                                                    // Verify no reminder
                                                    for (j = 0; j < lcSpreadDef.Value.Legs.Count; j++) {
                                                        if (lenMaxTradeRatioMult != Math.Abs(open_positions[j]) / trade_ratios[j]) {
                                                            if (pbNotifyAccountActivity) {
                                                                // j + 1 is the one-based number of the first leg
                                                                // whose multiple differs from the maximum.
                                                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Unbalanced in trade ratio multiples [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "] MaxMult (" + lenMaxTradeRatioMult + ") MinMult (" + lenMinTradeRatioMult + ") FirstLegNotMeetingMaxMult (" + (j + 1) + ")) Account (" + lcAccount.AccountNumber + ")"));
                                                            }
                                                            lenStrategyBalanceStatus = ImpliedPositionBalance.UnBalanced_TradeRatio_NotExactMultiples;
                                                            break;
                                                        }
                                                    }
                                                }
                                                
                                                if (lenStrategyBalanceStatus != ImpliedPositionBalance.Balanced) {
                                                    if (pbNotifyAccountActivity) {
                                                        SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Unbalanced per trade ratios in open positions [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "]) Account (" + lcAccount.AccountNumber + ")"));
                                                    }
                                                }
                                                else {
                                                    // Get sides in open positions
                                                    BuySell[] vlegsidesanalysis = new BuySell[lcSpreadDef.Value.Legs.Count];

                                                    int j = 0;

                                                    foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                                                        vlegsidesanalysis[j++] = lcSpreadLegDef.LegSide;
                                                    }

                                                    j = 0;
                                                    int lenAnalyzeSides = 0;

                                                    foreach (var lcSpreadLegDef in lcSpreadDef.Value.Legs) {
                                                          // A negative net counts as Sell and any other as
                                                          // Buy; flat markets never reach this point, because
                                                          // GetOpenPositions drops them.
                                                          BuySell lenAnalyzeSide = ldOpenPositions[lcSpreadLegDef.MarketID] < 0 ? BuySell.Sell : BuySell.Buy;
                                                          if (lenAnalyzeSide != vlegsidesanalysis[j++]) {
                                                               lenAnalyzeSides++;
                                                          }
                                                    }

                                                    // Zero mismatches (held as defined) and all legs
                                                    // mismatched (the whole strategy held reversed) both
                                                    // stay Balanced; anything in between is
                                                    // UnBalanced_Sides. With legs Buy and Sell,
                                                    // positions +3 and -6 match, -3 and +6 are fully
                                                    // reversed, and +3 and +6 have one mismatch.
                                                    if (lenAnalyzeSides != 0) {
                                                        if (lenAnalyzeSides != lcSpreadDef.Value.Legs.Count) { // not all sides match and not all sides are against
                                                            lenStrategyBalanceStatus = ImpliedPositionBalance.UnBalanced_Sides;

                                                            if (pbNotifyAccountActivity) {
                                                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Unbalanced per sides in open positions [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "] Account (" + lcAccount.AccountNumber + ")"));
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        else {
                                            // None of the definition's leg markets has an open
                                            // position.
                                            lenStrategyBalanceStatus = ImpliedPositionBalance.UnBalanced_Market_MissingAll;
                                        }

                                        if (lenStrategyBalanceStatus == ImpliedPositionBalance.Balanced) {
                                            if (pbNotifyAccountActivity) {
                                                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Balanced. [" + lcSpreadDef.Key + "] [" + lcSpreadDef.Value.Description + "] Account (" + lcAccount.AccountNumber + ")"));
                                            }
                                        }

                                        ldStrategyBalanceStatus[lcSpreadDef.Key] = lenStrategyBalanceStatus;
                                    }
                                }
                            }
                            else {
                                if (pbNotifyAccountActivity) {
                                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("No Implied Positions to Balance. Account (" + lcAccount.AccountNumber + ")"));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception) {
                return ldStrategyBalanceStatus;
            }

            return ldStrategyBalanceStatus;
        }

        /// <summary>
        /// This method generates a unique identifier for a spread. 
        /// </summary>
        /// <param name="psHashSeed">
        /// Usee the optional psHashSeed parameter to generate a 
        /// very specific unique ID string (otherwise, a randomizer
        /// is used)...
        /// </param>
        /// <returns>A unique identifier string.</returns>
        public static string GetUniqueSpreadID(string psHashSeed = null) {
            string strSpreadId = "";

            if (psHashSeed == null) {
            
                strSpreadId = "S/" + Util.ToBase36((ulong)Util.GetRandomInt(46656, 1679615));

                while (_Definitions.ContainsKey(strSpreadId)) {
                    strSpreadId = "S/" + Util.ToBase36((ulong)Util.GetRandomInt(46656, 1679615));
                }

            } else {
            
                strSpreadId = psHashSeed.GetHashCode().ToString("X8");

            }

            return strSpreadId;
        }

        /// <summary>
        /// This method updates the spread definitions used by the Spreader.
        /// </summary>
        /// <param name="def">The spread definition being update.</param>
        /// <param name="pbUpdateOnCreate">Flag for indicating if subscribers should be notified (via OnDefinitionsUpdated) of the spread definition addition/update.</param>
        public static String AddUpdateSpread(SpreadDefinition def, bool pbUpdateOnCreate = true) {
            string strValidate;

            // The SyntheticID alone decides between updating and adding, so def must already carry
            // its final ID.
            if (_Definitions.ContainsKey(def.SyntheticID)) {

               if (SpreadHasWorkingOrders(def)) {
                    string lsWarnActivity = "Attempted to modify a strategy that has working orders: " + def;
                    Tracing.ErrorTrace("Spreader.AddUpdateSpread(), " + lsWarnActivity);
                    return lsWarnActivity;
                }

                if ((strValidate = def.Validate) != "") {
                    moSpreaderOperations.Label("Updated Strategy (" + def.SyntheticID + ") has an invalid definition: " + def);
                    Tracing.WarnTrace("Spreader.AddUpdateSpread(), Invalid Definition of Updated Strategy: {0}", def);
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy is Invalid. Definition Failed (" + strValidate + ") - Strategy Definition: [" + def + "]"));
                    return strValidate;
                }

                // Take a copy with a new unique ID when a template is saved as a strategy
                if (def.Template == StrategyTemplate.None && _Definitions[def.SyntheticID].Template != StrategyTemplate.None) {

                    // The template keeps its own ID and entry, and the saved strategy gets a fresh
                    // random S/ ID. Reassigning def makes the contract update and events below use
                    // the copy.
                    SpreadDefinition lcNewUniqueDef = def.Copy(GetUniqueSpreadID());

                    _Definitions[lcNewUniqueDef.SyntheticID] = lcNewUniqueDef;

                    def = lcNewUniqueDef;
                }
                else {
                    _Definitions[def.SyntheticID] = def;
                }

                // Update spreader contract
                SpreaderExchange lcSpreaderExchange = Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;

                // The update path has no fallback to SYN, unlike the add path below.
                if (lcSpreaderExchange == null) {
                    string lsWarnActivity = "Exchange [" + def.SpreadGroup + "] is not a synthetic exchange. Strategy will not be updated.";
                    Tracing.ErrorTrace("Spreader.AddUpdateSpread()," + lsWarnActivity);
                    return lsWarnActivity;
                }

                SpreaderContract lcContract = (SpreaderContract)lcSpreaderExchange.GetSpreaderContract(def);

                if (lcContract != null) {
                    // An existing contract is updated in place, and subscribers receive Updated
                    // even when the definition is a template.
                    lcContract.UpdateContract(def);
                    OnDefinitionsUpdated(def, DefinitionsUpdatedEventArgs.UpdateType.Updated);
                } else {
                    lcSpreaderExchange.AddUpdateSpreadContract(def);

                    // The result of AddUpdateSpreadContract is not used; the contract is looked up
                    // again, and a missing one is reported as an error.
                    if (lcSpreaderExchange.GetSpreaderContract(def) == null) {
                        string lsWarnActivity = "Contract not found while updating strategy definition: " + def;
                        Tracing.ErrorTrace("Spreader.AddUpdateSpread()," + lsWarnActivity);
                        return lsWarnActivity;
                    }

                    if (pbUpdateOnCreate) {
                        // Templates are never announced as New, so subscribers only hear about
                        // real strategies being created.
                        if (def.Template == StrategyTemplate.None) {
                            Tracing.InfoTrace("Spreader.AddUpdateSpread(), Spread definition added from update: Exchange: {0}, Strategy: {1}", lcSpreaderExchange, def);
                            OnDefinitionsUpdated(def, DefinitionsUpdatedEventArgs.UpdateType.New);
                        }
                    }
                }

            }
            else {
                if ((strValidate = def.Validate) != "") {
                    moSpreaderOperations.Label("New Strategy (" + def.SyntheticID + ") has an invalid definition: " + def);
                    Tracing.WarnTrace("Spreader.AddUpdateSpread(), Invalid Definition of New Strategy: {0}", def);
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Definition Failed: (" + strValidate + ") - Attemped Strategy Definition: [" + def + "]"));
                    return strValidate;
                }

                // Add rather than an indexer assignment: this branch runs only for IDs not yet
                // present.
                _Definitions.Add(def.SyntheticID, def);

                // Add spreader contract
                Exchange lcExchange = Host.MarketData.Exchanges[def.SpreadGroup];

                if (lcExchange == null) { // fall back to the default group
                    Tracing.ErrorTrace("Spreader.AddUpdateSpread(), Exchange does not exist for strategy group '{0}'. Adding the strategy to the default group.", def.SpreadGroup);
                    // SYN is the default exchange that InitializeSpreader registers, so this
                    // fallback needs initialization to have run.
                    lcExchange = _Host.MarketData.Exchanges["SYN"];
                    def.SpreadGroup = lcExchange.ExchangeID;
                }

                SpreaderExchange lcSpreaderExchange = lcExchange as SpreaderExchange;

                if (lcSpreaderExchange == null) {
                    string lsWarnActivity = "Exchange [" + def.SpreadGroup + "] is not a synthetic exchange. Strategy will not be added.";
                    Tracing.ErrorTrace("Spreader.AddUpdateSpread(), " + lsWarnActivity);
                    return lsWarnActivity;
                }

                lcSpreaderExchange.AddUpdateSpreadContract(def);

                Tracing.InfoTrace("Spreader.AddUpdateSpread(), Spread definition processed: Exchange: {0}, Strategy: {1}", lcSpreaderExchange, def);

                // Notify subscribers of new definition
                if(pbUpdateOnCreate) {
                    if (def.Template == StrategyTemplate.None) {
                        OnDefinitionsUpdated(def, DefinitionsUpdatedEventArgs.UpdateType.New);
                    }
                }
            }

            return strValidate;
        }

        /// <summary>
        /// User-defined templates are removed outright, with or without working orders. Other
        /// definitions are refused while they have working orders. With pbForceDelete they are
        /// removed; otherwise they are disabled in place, so SpreadDefinitions and
        /// SaveSpreaderSettings skip them while their ID stays taken. Deleted is raised in both
        /// cases, and the exchange and contract lookups afterwards only trace a missing exchange or
        /// contract.
        /// </summary>
        public static void DeleteSpread(SpreadDefinition def, bool pbForceDelete = false) {

           // Remove user-defined  templates even if it was used.
            if (def.Template == StrategyTemplate.UserDefined) {
                Tracing.InfoTrace("Spreader.DeleteSpread(), Deleting user-defined template: {0}", def);
                
                if (_Definitions.ContainsKey(def.SyntheticID)) {
				    // The stored definition is logged as XML before it is removed, while its
				    // stored form is still available.
				    moSpreaderOperations.Label("Spreader.DeleteSpread(), Deleting Spread Definition: <xml><SpreadGroup id=\"SYN\" descr=\"Custom Strategies\">" + _Definitions[def.SyntheticID].ToXML() + "</SpreadGroup></xml>");

                    if (_Definitions.Remove(def.SyntheticID)) {
                        OnDefinitionsUpdated(def, DefinitionsUpdatedEventArgs.UpdateType.Deleted);
                        Tracing.InfoTrace("Spreader.DeleteSpread(), Deleted user-defined template: {0}", def);
                    }
                }
                return;
            }

            // Cannot delete strategies or templates with working orders without cancelling those orders.
            if (SpreaderHost.ContractWorkingOrders(def.SyntheticID)) {
                Tracing.ErrorTrace("Spreader.DeleteSpread(), Attempted to delete a strategy that has working orders: {0}", def);
                return;
            }
            
            Tracing.InfoTrace("Spreader.DeleteSpread(), Deleting strategy: {0}", def);

            if (pbForceDelete) {
			    if (_Definitions.ContainsKey(def.SyntheticID)) {
                    moSpreaderOperations.Label("Spreader.DeleteSpread(), Force Deleting Spread Definition: <xml><SpreadGroup id=\"SYN\" descr=\"Custom Strategies\">" + _Definitions[def.SyntheticID].ToXML() + "</SpreadGroup></xml>");

                    if (_Definitions.Remove(def.SyntheticID)) {
					    Tracing.InfoTrace("Spreader.DeleteSpread(), Force Deleted Spread Definition: {0}", def);
				    }
			    }
            } else {
                // Disabling keeps the ID in _Definitions, so GetUniqueSpreadID will not issue it
                // again and restored working orders still find their definition.
                def.Enabled = false;
                _Definitions[def.SyntheticID] = def;
            }

            OnDefinitionsUpdated(def, DefinitionsUpdatedEventArgs.UpdateType.Deleted);

            SpreaderExchange lcSpreaderExchange = Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;
            if (lcSpreaderExchange == null) {
                Tracing.ErrorTrace("Spreader.DeleteSpread(), Exchange does not exist for strategy group '{0}'.", def.SpreadGroup);
                return;
            }

            SpreaderContract lcSpreaderContract = lcSpreaderExchange.GetSpreaderContract(def);

            if (lcSpreaderContract == null) {
                Tracing.InfoTrace("Spreader.DeleteSpread(), Contract does not exist for strategy '{0}.", def.SyntheticID);
                return;
            }
        }

        /// <summary>
        /// Delegates to SpreaderHost by synthetic ID, so it needs an initialized host.
        /// </summary>
        public static bool SpreadHasWorkingOrders(SpreadDefinition def) {
            return SpreaderHost.ContractWorkingOrders(def.SyntheticID);
        }

        /// <summary>
        /// A null ID returns false instead of reaching the dictionary, which throws on null keys.
        /// </summary>
        public static bool ContainsStrategy(string psSynthID) {
            return (psSynthID != null) && _Definitions.ContainsKey(psSynthID);
        }

        // Get strategy definition
        public static SpreadDefinition GetStrategy(string psSynthID) {
            // There is no null guard here, so a null ID makes the dictionary throw
            // ArgumentNullException.
            if (_Definitions.ContainsKey(psSynthID)) {
                return _Definitions[psSynthID];
            }

            return null;
        }

        /// <summary>
        /// Lazily yields enabled definitions, templates included. It reads _Definitions live, so
        /// changing the definitions while a caller is still enumerating throws.
        /// </summary>
        public static IEnumerable<SpreadDefinition> SpreadDefinitions {
            get {
                foreach (var lcDef in _Definitions.Values) {
                    if (lcDef.Enabled) {
                        yield return lcDef;
                    }
                }

                yield break;
            }
        }

        /// <summary>
        /// Counts every stored definition, including disabled ones and templates.
        /// </summary>
        public static int NumberOfLoadedStrategies {
            get { 
                return _Definitions.Count;
            }
        }

        /// <summary>
        /// Enabled definitions from the snapshot taken at the last InitializeSpreader call; empty
        /// before the first call.
        /// </summary>
        public static IEnumerable<SpreadDefinition> InitialSpreadDefinitions {
            get {
                if (_InitialDefinitions != null) {
                    foreach (var lcDef in _InitialDefinitions.Values) {
                        if (lcDef.Enabled) {
                            yield return lcDef;
                        }
                    }
                }

                yield break;
            }
        }

        /// <summary>
        /// True when an enabled definition exists that was not in the last initialization snapshot,
        /// for example one added through AddUpdateSpread afterwards. False before any
        /// initialization.
        /// </summary>
        public static bool AdditionalStrategiesAvailable {
            get {
                if (_InitialDefinitions != null) {
                    foreach (var lcDef in _Definitions.Values) {
                        if (lcDef.Enabled) {
                            if (!_InitialDefinitions.ContainsKey(lcDef.SyntheticID)) {
                                return true;
                            }
                        }
                    }
                }

                return false;
            }
        }
        /// <summary>
        /// Update.Tag holds the definition ID written by RestoreStrategyWorkingOrders, so orders
        /// whose definition has been removed are not yielded.
        /// </summary>
        public static IEnumerable<SpreaderOrder> RestoredWorkingOrders {
            get {
                foreach (var lcRestoredWorkingOrder in _RestoredWorkingOrders.Values) {
                    // disregard working orders whose strategy was removed from the definitions
                    if (_Definitions.ContainsKey(lcRestoredWorkingOrder.Update.Tag)) {
                        yield return lcRestoredWorkingOrder;
                    }
                }

                yield break;
            }
        }

        /// <summary>
        /// Returns the live dictionary, including orders whose definition is gone, so any change a
        /// caller makes changes the spreader's own state.
        /// </summary>
        public static Dictionary<string, SpreaderOrder> RestoredWorkingOrdersCollection {
            get {
                return _RestoredWorkingOrders;
            }
        }

        /// <summary>
        /// Counts the same subset that RestoredWorkingOrders yields.
        /// </summary>
        public static int NumberAvailableRestoredWorkingOrders {
            get {
                int liCounter = 0;

                foreach (var lcRestoredWorkingOrder in _RestoredWorkingOrders.Values) {
                    // disregard working orders whose strategy was removed from the definitions
                    if (_Definitions.ContainsKey(lcRestoredWorkingOrder.Update.Tag)) {
                        liCounter++;
                    }
                }

                return liCounter;
            }
        }

        public static ConfigContext CContext {
            get { return _CContext; }
        }

        /// <summary>
        /// Filters the host's exchanges to SpreaderExchange instances. _Host must be set, or
        /// enumeration throws.
        /// </summary>
        public static IEnumerable<SpreaderExchange> Exchanges {
            get {
                foreach (var lcExchange in _Host.MarketData.Exchanges) {
                    var lcSpreaderExchange = lcExchange as SpreaderExchange;
                    if (lcSpreaderExchange != null) {
                        yield return lcSpreaderExchange;
                    }
                }

                yield break;
            }
        }

        public static Host Host {
            get {
                return _Host;
            }
        }

        /// <summary>
        /// Null before initialization or when the host's SpreaderHost is not this type. Exceptions
        /// are traced and also give null. The many PostMessage calls in this class therefore need
        /// an initialized host.
        /// </summary>
        public static SpreaderHost SpreaderHost {
            get {
                try {
                    return _Host == null ? null : _Host.SpreaderHost as SpreaderHost;
                } catch(Exception e) {
                    Tracing.InfoTrace("Spreader.SpreaderHost(), Accessing the spreader API Spreaderhost object. Exception [{0}], Stack [{1}]",e.ToString(),Environment.StackTrace);
                    return null;
                }
            }
        }

        public static MarketDataEditor SpreaderOperation {
            get { return moSpreaderOperations; }
        }

        public static string StackTrace {
            get { return moSpreaderOperations.StackTrace(2, "Custom Strategies Diagnostics"); }
        }

        /// <summary>
        /// Starts pricing calculations for the snapshots.
        /// </summary>
        /// <param name="def">The strategy definition.</param>
        public static SpreaderMarket StartStrategySnapshots(SpreadDefinition def, int piMarketIndex = 0) {

            SpreaderMarket spreaderMarket = null;

            if (def != null && _Host != null)
            {

                if (def.QuotationPricing == QuotationPricing.Undetermined)
                    return spreaderMarket;

                SpreaderExchange spreaderExchange = _Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;

                if (spreaderExchange != null && _Definitions.ContainsKey(def.SyntheticID))
                {

                    SpreaderContract spreaderContract = spreaderExchange.GetSpreaderContract(def);

                    if (spreaderContract == null)
                    {
                        // Try to Create it
                        if (spreaderExchange.AddUpdateSpreadContract(def)) {
                            spreaderContract = spreaderExchange.GetSpreaderContract(def);
                        }
                    }

                    if (spreaderContract != null)
                    {
                        // Only create the market list the first time.
                        if (spreaderContract.CreatedMarkets.Count == 0)
                        {

                            spreaderContract.CreateMarketList();

                            if (spreaderContract.CreatedMarkets.Count > 0) {
                                // An index at or past the count falls back to market 0: with 3
                                // created markets, index 5 uses market 0 and index 2 uses market
                                // 2.
                                spreaderMarket = new SpreaderMarket(Host, spreaderContract, spreaderContract.CreatedMarkets[piMarketIndex < spreaderContract.CreatedMarkets.Count ? piMarketIndex : 0]);
                                spreaderMarket.DepthSubscribe(DepthBuffer.Market, DepthLevels.Best10);
                            }
                        }
                        else
                        {
                            // If the market already exists, we are attempting to restart the subscriptions so, we want all markets
                            spreaderMarket = new SpreaderMarket(Host, spreaderContract, spreaderContract.CreatedMarkets[piMarketIndex < spreaderContract.CreatedMarkets.Count ? piMarketIndex : 0]);
                        }
                    }
                }
            }

            return spreaderMarket;
        }

        /// <summary>
        /// Creates or fetches the strategy market with the given ID through the contract and,
        /// unless pbSubscribeToMarket is false, subscribes it with the given buffer and levels.
        /// Unlike StartStrategySnapshots, it never creates the contract or the market list. Each
        /// missing piece is traced and yields null, as does an exception.
        /// </summary>
        public static SpreaderMarket SubscribeToStrategyMarket(SpreadDefinition def, string pStrategyMarketId, DepthBuffer penBuffer = DepthBuffer.Market, DepthLevels penLevels = DepthLevels.Best10, bool pbSubscribeToMarket = true) {

            SpreaderMarket spreaderMarket = null;

            try {

                if (def != null && _Host != null) {

                    if (def.QuotationPricing == QuotationPricing.Undetermined)
                        return spreaderMarket;

                    SpreaderExchange spreaderExchange = _Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;

                    if (spreaderExchange != null && _Definitions.ContainsKey(def.SyntheticID))
                    {

                        SpreaderContract spreaderContract = spreaderExchange.GetSpreaderContract(def);

                        if (spreaderContract != null) {
                            spreaderMarket = spreaderContract.CreateMarket(pStrategyMarketId) as SpreaderMarket;

                            if (spreaderMarket != null)
                            {
                                if (pbSubscribeToMarket) {
                                    Tracing.InfoTrace("Spreader.SubscribeToStrategyMarket(), Requested susbcription for strategy Market [{0}] of strategy [{1}] ({2},{3})", pStrategyMarketId, def.Description, penBuffer.ToString(), penLevels.ToString());

                                    spreaderMarket.DepthSubscribe(penBuffer, penLevels);
                                }

                            }
                            else {
                                Tracing.InfoTrace("Spreader.SubscribeToStrategyMarket(), Spreader Market was not created for [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);
                            }
                        }
                        else
                        {
                            Tracing.InfoTrace("Spreader.SubscribeToStrategyMarket(), Spreader Contract is not available for [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);
                        }
                    }
                    else
                    {
                        Tracing.InfoTrace("Spreader.SubscribeToStrategyMarket(), Spreader Definition is not available for [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);
                    }
                }
            } catch(Exception e) {
                Tracing.WarnTrace("Spreader.SubscribeToStrategyMarket(), Exception for [{0}] of strategy [{1}] - Error [{2}]", pStrategyMarketId, def.Description, e.ToString());
                return spreaderMarket;
            }

            return spreaderMarket;
        }

        /// <summary>
        /// Ensures the contract's market list exists and returns true when it has markets, whether
        /// built now or earlier. It returns false when the definition is null, pricing is
        /// Undetermined, or the contract or its markets are missing. When psSubscribetoMarketId
        /// matches a created market, a SpreaderMarket for it is subscribed at ten levels.
        /// Exceptions are traced and return the flag as far as it was computed.
        /// </summary>
        public static bool CreateStrategyMarkets(SpreadDefinition def, string psSubscribetoMarketId = null) {

            bool lbHasMarketGeneration = false;
            try {

                if (def != null)
                {

                    if (def.QuotationPricing == QuotationPricing.Undetermined)
                        return false;

                    SpreaderExchange spreaderExchange = _Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;

                    if (spreaderExchange != null && _Definitions.ContainsKey(def.SyntheticID))
                    {

                        SpreaderContract spreaderContract = spreaderExchange.GetSpreaderContract(def);

                        if (spreaderContract != null)
                        {
                            // Only create the market list the first time.
                            if (spreaderContract.CreatedMarkets.Count == 0)
                            {
                                spreaderContract.CreateMarketList();

                                if (spreaderContract.CreatedMarkets.Count > 0)
                                {
                                    Tracing.InfoTrace("Spreader.CreateStrategyMarkets(), {0} Markets created per request for strategy [{1}]", spreaderContract.CreatedMarkets.Count.ToString(), def.Description);
                                    lbHasMarketGeneration = true;
                                }
                                else
                                {
                                    Tracing.InfoTrace("Spreader.CreateStrategyMarkets(), Markets creation requests yielded no market for strategy [{0}]", def.Description);
                                }
                            }
                            else
                            {
                                Tracing.InfoTrace("Spreader.CreateStrategyMarkets(), {0} Markets already available for strategy [{1}]", spreaderContract.CreatedMarkets.Count.ToString(), def.Description);
                                lbHasMarketGeneration = true;
                            }
                        }
                        else
                        {
                            Tracing.InfoTrace("Spreader.CreateStrategyMarkets(), Spreader Contract is not available for strategy [{0}]", def.Description);
                        }
                    
                        if (lbHasMarketGeneration) {
                            if (psSubscribetoMarketId != null) {
                                // j follows lcMarket's position in CreatedMarkets, so the matching
                                // entry is fetched by index.
                                int j = 0;
                                foreach (var lcMarket in spreaderContract.CreatedMarkets) {
                                    if (lcMarket.MarketID == psSubscribetoMarketId) {
                                        SpreaderMarket spreaderStrategyMarket = new SpreaderMarket(Host, spreaderContract, spreaderContract.CreatedMarkets[j]);

                                        if (spreaderStrategyMarket != null) {
                                            spreaderStrategyMarket.DepthSubscribe(DepthBuffer.Market, DepthLevels.Best10);
                                            Tracing.InfoTrace("Spreader.CreateStrategyMarkets(), Requested Subscription for Market [{0}] of Strategy", lcMarket.MarketID, def.Description);
                                        }
                                    }
                                    j++;
                                }
                            }
                        }
                    }
                }


            } catch(Exception e) {
                Tracing.WarnTrace("Spreader.CreateStrategyMarkets(), Exception for strategy [{0}] - Error [{1}]", def.Description, e.ToString());
                return lbHasMarketGeneration;
            }

            return lbHasMarketGeneration;
        }

        /// <summary>
        /// Always calls CreateMarketList, then picks a created market either by exact strategy
        /// market ID or, when orders are given, as the first one whose leg markets all appear among
        /// the orders' markets. Orders on M1, M2 and M3 match a created market with legs M1 and M2,
        /// but not one with legs M1 and M4. Returns null when no selector is given or nothing
        /// matches.
        /// </summary>
        public static SpreaderMarket GetStrategyMarket(SpreadDefinition def, string pStrategyMarketId = null, List<Order>plOrders = null) {

            SpreaderMarket spreaderMarket = null;
             
            try {

                if (def != null && _Host != null) {

                    if (def.QuotationPricing == QuotationPricing.Undetermined)
                        return spreaderMarket;

                    SpreaderExchange spreaderExchange = _Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;

                    if (spreaderExchange != null && _Definitions.ContainsKey(def.SyntheticID)) {

                        SpreaderContract spreaderContract = spreaderExchange.GetSpreaderContract(def);

                        if (spreaderContract != null) {
                            spreaderContract.CreateMarketList();

                            if (spreaderContract.CreatedMarkets.Count > 0) {
                                if (pStrategyMarketId != null) {
                                    for (int i = 0; i < spreaderContract.CreatedMarkets.Count; i++) {
                                        if (spreaderContract.CreatedMarkets[i].MarketID == pStrategyMarketId) {
                                            Tracing.InfoTrace("Spreader.GetStrategyMarket(), Spreader Market created from strategy market details of [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);
                                            return (spreaderMarket = new SpreaderMarket(Host, spreaderContract, spreaderContract.CreatedMarkets[i]));
                                        }
                                    }
                                }
                                else if (plOrders != null) { 
                                    if (plOrders.Count > 0) {

                                            // The dictionary is used as a set, so the same market
                                            // shared by several orders appears once.
                                            Dictionary<string, bool> ldOrderMarkets = new Dictionary<string, bool>(); 
                                        foreach (var lcOrder in plOrders) {
                                            ldOrderMarkets[lcOrder.Market.MarketID] = true;
                                        }

                                        int i = 0;
                                        bool lbMatchingStrategy = false;

                                        // Search created markets for legs that match order markets
                                        foreach (var lcMarkets in spreaderContract.CreatedMarkets) {
                                            var lcLeg = lcMarkets.Legs;

                                            bool lbMatch = true;
                                            for (int j = 0; j < lcLeg.Count; j++) {
                                                 if (!ldOrderMarkets.ContainsKey(lcLeg[j].MarketID)) {
                                                    lbMatch = false;
                                                    break;
                                                 }
                                            }

                                            if (lbMatch) {
                                                lbMatchingStrategy = true;
                                                break;
                                            }
                                            // i stays on the matching market, because the loop
                                            // breaks before this increment.
                                            i++;
                                        }

                                        if (lbMatchingStrategy) {
                                            Tracing.InfoTrace("Spreader.GetStrategyMarket(), Spreader Market search sucessful for strategy [{0}]", def.Description);
                                            return (spreaderMarket = new SpreaderMarket(Host, spreaderContract, spreaderContract.CreatedMarkets[i]));
                                        } else {
                                            Tracing.InfoTrace("Spreader.GetStrategyMarket(), No Spreader Market as search was not successful in created market details for strategy [{0}]", def.Description);
                                        }
                                    }
                                }
                             
                                Tracing.InfoTrace("Spreader.GetStrategyMarket(), No Spreader Market as strategy market id [{0}] was not matched against currently created strategy markets for strategy [{1}]", pStrategyMarketId, def.Description);
                            }
                            else {
                                Tracing.InfoTrace("Spreader.GetStrategyMarket(), No created market details for [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);							
                            }
                        }
                        else {
                            Tracing.InfoTrace("Spreader.GetStrategyMarket(), Spreader Contract is not available for [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);
                        }
                    }
                    else {
                        Tracing.WarnTrace("Spreader.GetStrategyMarket(), Spreader Definition is not available for [{0}] of strategy [{1}]", pStrategyMarketId, def.Description);
                    }
                }

            } catch (Exception e) {
                Tracing.WarnTrace("Spreader.GetStrategyMarket(), Exception for [{0}] of strategy [{1}] - Error [{2}]", pStrategyMarketId, def.Description, e.ToString());
                return spreaderMarket;
            }

            return spreaderMarket;
        }

        /// <summary>
        /// Stops depth updates for the market by resubscribing it with None as both buffer and
        /// levels.
        /// </summary>
        public static void EndStrategySnapshots(SpreaderMarket poSpreaderMarket) {
            if (poSpreaderMarket != null) {
                poSpreaderMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.None);
            }
        }

        /// <summary>
        /// Walks the tree to get the volatile quotation snapshots.
        /// </summary>
        /// <param name="def">The strategy definition.</param>
        /// <returns>The quote snapshot.</returns>
        public static QuoteSnapshot GetStrategySnapshots(SpreadDefinition def, string psSpecificStrategyMarketID = null) {

            QuoteSnapshot quoteSnapshot = new QuoteSnapshot();

            if (def != null && _Host != null)
            {
                if (def.QuotationPricing == QuotationPricing.Undetermined)
                    return quoteSnapshot;

                SpreaderExchange spreaderExchange = _Host.MarketData.Exchanges[def.SpreadGroup] as SpreaderExchange;

                if (spreaderExchange != null && _Definitions.ContainsKey(def.SyntheticID))
                {
                    SpreaderContract spreaderContract = spreaderExchange.GetSpreaderContract(def);

                    if (spreaderContract != null)
                    {
                        if (spreaderContract.CreatedMarkets.Count > 0) {
                            
                            // use the first market by default, unless a specific strategy market is requested
                            int liMarketIndex = 0;

                            if (psSpecificStrategyMarketID != null) {
                                foreach (var lcMarketDetails in spreaderContract.CreatedMarkets) {
                                    if (lcMarketDetails.MarketID == psSpecificStrategyMarketID) {
                                        break;
                                    }
                                    liMarketIndex++;
                                }
                            }

                            // An ID that is not found leaves the index equal to the count, which
                            // falls back to market 0: with 4 markets and no match the index is 4,
                            // and market 0 is used.
                            SpreaderMarket spreaderMarket = new SpreaderMarket(Host, spreaderContract, spreaderContract.CreatedMarkets[liMarketIndex == spreaderContract.CreatedMarkets.Count ? 0 : liMarketIndex]);

                            DepthCalc2 loDepths = new DepthCalc2(spreaderMarket);

                            loDepths.CalcImpliedDepth(10, def);

                            List<PriceQuote> llImpliedBids = new List<PriceQuote>();

                            foreach (var lcPriceQuote in loDepths.ImpliedBids) {
                                // Implied bids are rounded down and offers rounded up against the
                                // strategy market. A missing price becomes the default Price
                                // before rounding.
                                llImpliedBids.Add(new PriceQuote(spreaderMarket, lcPriceQuote.Price.GetValueOrDefault().RoundDown(spreaderMarket), lcPriceQuote.Volume, lcPriceQuote.Side, lcPriceQuote.Type));
                            }

                            List<PriceQuote> llImpliedOffers = new List<PriceQuote>();

                            foreach (var lcPriceQuote in loDepths.ImpliedOffers) {
                                llImpliedOffers.Add(new PriceQuote(spreaderMarket, lcPriceQuote.Price.GetValueOrDefault().RoundUp(spreaderMarket), lcPriceQuote.Volume, lcPriceQuote.Side, lcPriceQuote.Type));
                            }

                            // get the bids and offers of the legs
                            List<DepthCalc2.LegQuotes> llBidQuotes = new List<DepthCalc2.LegQuotes>();

                            foreach (var lcLegQuotes in loDepths.BidQuotes) {
                                llBidQuotes.Add(lcLegQuotes);
                            }

                            List<DepthCalc2.LegQuotes> llOfferQuotes = new List<DepthCalc2.LegQuotes>();

                            foreach (var lcLegQuotes in loDepths.OfferQuotes) {
                                llOfferQuotes.Add(lcLegQuotes);
                            }

                            quoteSnapshot = new QuoteSnapshot(def.QuotationPricing, def.QuotationMethod, llImpliedBids, llImpliedOffers, llBidQuotes, llOfferQuotes, spreaderMarket, def);
                        }
                    }
                }
            }

            return quoteSnapshot;
        }

        /// <summary>
        /// This method should be called from the host during institialization.
        /// </summary>
        /// <param name="host">The host.</param>
        /// <param name="sprdrdef">The spreader configuration.</param>
        public static int InitializeSpreader(Host host, XmlNode sprdrdef, bool pbResetDefinitions = true) {

            if(_Host == null) {
                Tracing.InfoTrace("Spreader.InitializeSpreader(), Initializing Custom Strategies [{0}] [{1}] [{2}]", sprdrdef.Name, sprdrdef.LocalName, sprdrdef.BaseURI);

                _Host = host;
                if (host.SpreaderHost == null) {
                    host.SpreaderHost = new SpreaderHost(host);
                }
                // AddConnectionHandlers subscribes through _Host, so it must follow the assignment
                // above.
                AddConnectionHandlers(host);

                _Host.AccountData.Accounts.AccountComplete += new AccountList.AccountCompleteEventHandler(host_AccountComplete);

                // The SYN exchange is added before LoadCustomStrategies, so strategies in the
                // default group and the AddUpdateSpread fallback find it.
                SpreaderExchange lexch = new SpreaderExchange(_Host, "SYN", "Custom Strategies");
                _Host.MarketData.Exchanges.Add(lexch);

                LoadCustomStrategies(sprdrdef);
                Tracing.InfoTrace("Spreader.InitializeSpreader(), Custom Strategies Initialized. Strategies Loaded. Number of Strategies [{0}]", _Definitions.Count);
            }
            else {
                Tracing.InfoTrace("Spreader.InitializeSpreader(), Custom Strategies strategies are being Reinitialized [{0}] [{1}] [{2}] Definitions Reset [{3}]", sprdrdef.Name, sprdrdef.LocalName, sprdrdef.BaseURI, pbResetDefinitions.ToString());

                LoadCustomStrategies(sprdrdef, pbResetDefinitions);
                Tracing.InfoTrace("Spreader.InitializeSpreader(), Custom Strategies Strategies ReInitialized. Number of Strategies [{0}]", _Definitions.Count);
            }

            _DefinedMarkets = GetMarketsForDefinedStrategies();

            // Retain preloaded definitions in order to indicate to client that additional definitions are available or that there were none at the time of launch
            _InitialDefinitions = new Dictionary<string, SpreadDefinition>(_Definitions);

            return _Definitions.Count;
        }

        /// <summary>
        /// Only checks for a non-empty ID; isCurrentAccountAvailable also checks that the host
        /// knows the account.
        /// </summary>
        public static bool isCurrentAccountValid() {
            return (_CurrentAccountID != null) && (_CurrentAccountID != "");
        }

        /// <summary>
        /// Null when the ID is empty or the host does not know it.
        /// </summary>
        public static Account GetCurrentAccount() {
            if(isCurrentAccountAvailable()) {
                return Host.AccountData.Accounts[_CurrentAccountID];
            }

            return null;
        }

        /// <summary>
        /// When the ID is non-empty, this reads Host.AccountData, so an initialized host is
        /// required.
        /// </summary>
        public static bool isCurrentAccountAvailable() {
            if(isCurrentAccountValid()) {
                if(Host.AccountData.Accounts.Contains(_CurrentAccountID)) {
                    return true;
                }
            }

            return false;
        }

        public static string CurrentAccount {
            get {
                return _CurrentAccountID;
            }
            set {
                _CurrentAccountID = value;
            }
        }

        /// <summary>
        /// Makes the account current and then reads its portfolio and strategy balance with
        /// notifications. The reset flag is false, so the position and working-order caches are not
        /// replaced; only _FilledOrders is, through GetAllSpreaderOrderFills. Returns false for a
        /// null or unknown account.
        /// </summary>
        public static bool GetAccountPortfolio(string psAccountID) {
            if (psAccountID != null) {
                if (_Host != null && _Host.AccountData.Accounts.Contains(psAccountID)) {
                    _CurrentAccountID = psAccountID;
                    GetCurrentPortfolio(psAccountID, true, true);
                    CheckImpliedPositions(psAccountID);

                    return true;
                }
            }

            return false;
        }
        
        /// <summary>
        /// Loads the application templates first, then the definitions from the configuration node,
        /// then registers a contract for each stored definition. Custom-template entries in the
        /// node are skipped, because the creation type passed is None. A definition whose group has
        /// no exchange is moved to the SYN group ID. Registration or validation failures are
        /// posted, but the definition stays loaded.
        /// </summary>
        private static void LoadCustomStrategies(XmlNode poSprdrdef, bool pbResetDefinitions = false) {
            if (pbResetDefinitions) {
               _Definitions.Clear();
            }

            // Get templates that don't depend on having a node in the file in order to be available.
            LoadStrategyTemplates();
            RestoreSpreadDefinitions(poSprdrdef, StrategyTemplate.None, true, StrategyCreation.None);

            foreach (var lcSpreadDef in _Definitions.Values) {

                // fall back to the default group when the strategy's exchange does not exist
                Exchange lcExchange = Host.MarketData.Exchanges[lcSpreadDef.SpreadGroup];

                if (lcExchange == null) { 
                    SpreaderExchange lcSpreaderExchange = new SpreaderExchange(_Host, "SYN", "Custom Strategies");
                    Tracing.ErrorTrace("Spreader.LoadCustomStrategies(), Exchange does not exist for spread group '{0}'. Adding the strategy to the default group.", lcSpreadDef.SpreadGroup);
                    lcSpreadDef.SpreadGroup = lcSpreaderExchange.ExchangeID;
                    lcExchange = lcSpreaderExchange;
                }

                SpreaderExchange exchange = lcExchange as SpreaderExchange;

                if (exchange == null) {
                    Tracing.ErrorTrace("Spreader.LoadCustomStrategies(), Exchange '{0}' is not a synthetic exchange. Strategy will not be restored.", lcSpreadDef.SpreadGroup);
                    continue;
                }

                // AddUpdateSpreadContract returns false for a contract it cannot build; the
                // definition is only reported, not removed.
                if (exchange.AddUpdateSpreadContract(lcSpreadDef))
                {
                    Tracing.InfoTrace("Spreader.LoadCustomStrategies(), Spread definition processed: Exchange: {0}, Strategy: {1}", exchange, lcSpreadDef);
                }
                else
                {
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Spread definition [" + lcSpreadDef.Description + "] is invalid. Spread contract could not be updated."));
                }

                // Validation runs after contract registration, so an invalid definition is still
                // registered and only reported to the user.
                if (lcSpreadDef.Validate != "")
                {
                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Spread definition failed Validation upon loading [" + lcSpreadDef.Description + "]"));
                }
            }
        }

        /// <summary>
        /// Reads snipertemplates.xml from the directory of the calling assembly, if the file
        /// exists. Each SpreadGroups/SpreadGroup element is restored as a Custom template created
        /// from application XML. The final trace reports how many definitions the file added, and a
        /// missing file adds none.
        /// </summary>
        private static void LoadStrategyTemplates() {
            Tracing.InfoTrace("Spreader.LoadStrategyTemplates(), Loading template definitions.");
            int liStartingSchemaCount = _Definitions.Count;

            XmlDocument lcTemplates = new XmlDocument();

            // The assembly's CodeBase is a URI, so it is converted to a local path before the
            // directory is taken.
            string lcFilePath = Path.GetDirectoryName(new Uri(Assembly.GetCallingAssembly().CodeBase).LocalPath) + "\\snipertemplates.xml";

            if (File.Exists(lcFilePath)) {
                lcTemplates.Load(lcFilePath);

                XmlNodeList llSpreadGroups = lcTemplates.SelectNodes("SpreadGroups/SpreadGroup");

                foreach (XmlNode lcTemplate in llSpreadGroups) {
                    if (lcTemplate != null) {
                        // int.MinValue is the only failure result of RestoreSpreadDefinitions; in
                        // template mode it is returned only for a null node.
                        if (RestoreSpreadDefinitions(lcTemplate, StrategyTemplate.Custom, true, StrategyCreation.ApplicationXml) != int.MinValue) {
                            Tracing.InfoTrace("Spreader.LoadStrategyTemplates(), Template Definition Resource added/updated [{0}] - Current Strategy Definitions Count [{1}]", new object[] { lcTemplate.OuterXml.ToString(), _Definitions.Count });
                        }
                        else {
                            Tracing.WarnTrace("Spreader.LoadStrategyTemplates(), Template Definition [{0}] Not Restored.", new object[] { lcTemplate.OuterXml.ToString() });
                        }
                    }
                    else {
                        Tracing.WarnTrace("Spreader.LoadStrategyTemplates(), Template Node SpreadGroup for Definition [{0}] Not Located.", new object[] { lcTemplate.OuterXml.ToString() });
                    }
                }
            }

            Tracing.InfoTrace("Spreader.LoadStrategyTemplates(), Number of template definitions added [{0}]", new object[] { _Definitions.Count - liStartingSchemaCount });
        }

        /// <summary>
        /// Parses one configuration or template node into definitions and returns the growth of
        /// _Definitions; replacements add zero, and a null or unusable node gives int.MinValue. A
        /// template node is used as given. Otherwise the ClientSpreader or SpreadGroup node is
        /// located, its Spread entries are saved as an import schema, and non-SYN spread groups
        /// become new SpreaderExchanges. A failure in one Spread is traced and the others continue.
        /// </summary>
        public static int RestoreSpreadDefinitions(XmlNode sprdrdef, StrategyTemplate penStrategyTemplateType = StrategyTemplate.None, bool pbRestoreStrategyWorkingOrders = true, StrategyCreation penStrategyCreationType = StrategyCreation.None) {
            if (sprdrdef == null) {
                return int.MinValue;
            }

            XmlNode lspdrnode;

            // A template node represents the strategy group itself
            if(penStrategyTemplateType != StrategyTemplate.None) {
                  lspdrnode = sprdrdef;
                  moSpreaderOperations.Label("User Defined Template: [<sniper>" + lspdrnode.InnerXml + "</sniper>]");
            } else {
                // descendant-or-self lets callers pass the document, any ancestor, or the
                // ClientSpreader node itself.
                lspdrnode = sprdrdef.SelectSingleNode("descendant-or-self::ClientSpreader");
                if(lspdrnode == null) {
                    lspdrnode = sprdrdef.SelectSingleNode("descendant-or-self::SpreadGroup");
                    if(lspdrnode == null) {
                        return int.MinValue;
                    }
                }

                PrepareImportSchema(lspdrnode);
            }

            // Add all the exchanges
            XmlNodeList llSpreadGroup = lspdrnode.SelectNodes("child::SpreadGroup");

            foreach (XmlElement lxmlspreadgrp in llSpreadGroup) {
                string lsGrpId = lxmlspreadgrp.GetAttribute("id");
                string lsDesc = lxmlspreadgrp.GetAttribute("descr");

                // Skip synthetic (custom strategy) exchanges
                if (lsGrpId != "SYN") {
                    // An existing exchange with the same ID is left untouched and only traced.
                    if (_Host.MarketData.Exchanges.Contains(lsGrpId)) {
                        Tracing.ErrorTrace("Spreader.RestoreSpreadDefinitions(), Unable to restore spread group '{0}', because an exchange already exists with the same id.", lsGrpId);
                    } else {
                        SpreaderExchange lsprdrexch = new SpreaderExchange(_Host, lsGrpId, lsDesc);
                        _Host.MarketData.Exchanges.Add(lsprdrexch);
                    }
                }
            }

            // Add spread strategy definitions.
            int iSchemaCount = _Definitions.Count();

            // Only direct Spread children are restored, which matches the layout
            // SaveSpreaderSettings writes under ClientSpreader.
            XmlNodeList llSpreadGroupChild = lspdrnode.SelectNodes("child::Spread");

            foreach(XmlNode lxmlspresdof in llSpreadGroupChild) {

            string synthid = "";

            try {

                // Both id and Template are required; entries missing either are skipped without a
                // trace.
                if(lxmlspresdof.Attributes["id"] == null) {
                    continue;
                }

                if (lxmlspresdof.Attributes["Template"] == null) {
                    continue;
                }
            
                // Custom templates are accepted only when loading the application template file,
                // so a Custom entry in user configuration is ignored.
                if (lxmlspresdof.Attributes["Template"].Value == "Custom" && penStrategyCreationType != StrategyCreation.ApplicationXml) {
                    continue;
                }

                synthid   = lxmlspresdof.Attributes["id"].Value;

                string ls = lxmlspresdof.Attributes["Template"].Value;

                if (ls != "None") {
                    // A template ID must be exactly eight characters, each a digit or a letter
                    // after lower-casing. That matches the eight hex digits GetUniqueSpreadID
                    // produces from a description.
                    if (synthid.Length != 8) {
                        continue;
                    }

                    bool failDigits = false;
                    var lowerCased = synthid.ToLower();
                    for (int i = 0; i < lowerCased.Length; ++i) {
                        var c = lowerCased[i];
                        if ((!char.IsDigit(c)) && ((c < 'a') || (c > 'z'))) {
                            failDigits = true;
                        }
                    }
                        if (failDigits) {
                            continue;
                        }
                    
                    // A template without a Description attribute throws here, and the catch below
                    // reports the entry.
                    string desc = lxmlspresdof.Attributes["Description"].Value;

                    // Templates must carry the ID derived from their description
                    if (synthid != GetUniqueSpreadID(desc))
                        continue;
                }

                SpreadDefinition lsprdrdef = new SpreadDefinition(synthid);

                // Records where the definition came from; the Creation log line and the template
                // forcing below use it.
                lsprdrdef.Creation = penStrategyCreationType;

                if(lxmlspresdof.Attributes["MarketGeneration"] != null) {
                    string val = lxmlspresdof.Attributes["MarketGeneration"].Value;
                    if(val != null && val != "") {
                        MarketGeneration lemarketgeneration;
                        // An unparsable value leaves the definition's default MarketGeneration.
                        if(Enum.TryParse<MarketGeneration>(val, out lemarketgeneration)) {
                            lsprdrdef.MarketGeneration = lemarketgeneration;
                        }
                    }
                }

                if(lxmlspresdof.Attributes["StrategyFormula"] != null) {
                    string val = lxmlspresdof.Attributes["StrategyFormula"].Value;
                    if(val != null && val != "") {
                        lsprdrdef.StrategyFormula = val;
                    }
                }
                
                if(lxmlspresdof.Attributes["StrategyFormulaOverride"] != null) {
                    string val = lxmlspresdof.Attributes["StrategyFormulaOverride"].Value;
                    if(val != null && val != "") {
                        // Only true, in any letter case, sets the flag; any other value sets it to
                        // false.
                        lsprdrdef.StrategyFormulaOverride = (val.ToLower() == "true") ? true : false;
                    }
                }

                if(lxmlspresdof.Attributes["Template"] != null) {
                    string val = lxmlspresdof.Attributes["Template"].Value;
                    if(val != null && val != "") {
                        StrategyTemplate lects;
                        if(Enum.TryParse<StrategyTemplate>(val, out lects)) {
                            lsprdrdef.Template = lects;
                        }
                    }

                    // Everything from the application template file becomes a Custom template,
                    // whatever the attribute says, which also protects it from being overwritten
                    // below.
                    if (penStrategyCreationType == StrategyCreation.ApplicationXml) {
                        lsprdrdef.Template = StrategyTemplate.Custom;
                    }
                }

                if(lxmlspresdof.Attributes["Description"] != null) {
                    string val = lxmlspresdof.Attributes["Description"].Value;
                    if(val != null && val != "") {
                        // Template nodes always take the description. Configuration entries that
                        // are templates only have their description checked against the ID, and a
                        // mismatch skips the entry; only non-template entries take it.
                        if(penStrategyTemplateType != StrategyTemplate.None) {
                            lsprdrdef.Description = val;
                        } else {
                                if (ls != "None") {
                                    if (lsprdrdef.SyntheticID != GetUniqueSpreadID(val)) {
                                        continue;
                                    }
                                } else {
                                    lsprdrdef.Description = val;
                                }
                        }
                    }
                }

                // Restores the remaining configurable settings from the Spread element's
                // attributes using the shared context.
                ConfigUtil.RestoreConfigSettings(lsprdrdef, lxmlspresdof, false, _CContext);

                // Legs
                XmlNodeList llLegs = lxmlspresdof.SelectNodes("child::Leg");

                foreach (XmlElement lxmlLeg in llLegs) {
                    string exchid = lxmlLeg.GetAttribute("ExchangeID");
                    string contrid = lxmlLeg.GetAttribute("ContractID");
                    string marketid = lxmlLeg.GetAttribute("MarketID");
                    // Each leg is created from its three IDs and then receives its own
                    // configurable settings from the Leg element.
                    SpreadLegDefinition lspreadleg = new SpreadLegDefinition(exchid, contrid, marketid);

                    ConfigUtil.RestoreConfigSettings(lspreadleg, lxmlLeg, false, _CContext);

                    lsprdrdef.AddLeg(lspreadleg);
                }

                // BackOut strategy
                XmlNode lxmlBackout = sprdrdef.SelectSingleNode("child::BackOut");
                
                // BackOut and AdvancedPricing are looked up as children of sprdrdef, the node
                // passed in, not of the Spread element. They are therefore found in the layout
                // GetCurrentStrategySettings produces, where both sit beside the Spread element.
                if(lxmlBackout != null) {
                    ConfigUtil.RestoreConfigSettings(lsprdrdef.BackoutStrategy, lxmlBackout, false, _CContext);
                }

                // Advanced pricing parameters
                XmlNode lxmlAdvancedPricing = sprdrdef.SelectSingleNode("child::AdvancedPricing");
                
                if(lxmlAdvancedPricing != null) {
                    ConfigUtil.RestoreConfigSettings(lsprdrdef.QuotationPricingParameters, lxmlAdvancedPricing, false, _CContext);
                }

                if(lxmlspresdof.Attributes["PricingTrigger"] != null) {
                    string val = lxmlspresdof.Attributes["PricingTrigger"].Value;
                    if(val != null && val != "") {
                        // Only true, in any letter case, sets the flag; anything else leaves the
                        // default.
                        if(val.ToLower() == "true") {
                            lsprdrdef.PricingTrigger = true;
                        }
                    }
                }

                if(lsprdrdef.Creation != StrategyCreation.None) {
                    moSpreaderOperations.Label("Spreader.RestoreSpreadDefinitions(), Strategy [" + lsprdrdef.Description + "] ID [" + lsprdrdef.SyntheticID + "] Creation [" + lsprdrdef.Creation.ToString() + "]");
                }

                // Overwrites existing definitions of the same template type
                if (_Definitions.ContainsKey(lsprdrdef.SyntheticID)) {
                    // don't overwrite custom templates
                    if (_Definitions[lsprdrdef.SyntheticID].Template == StrategyTemplate.Custom) {
                        continue;
                    }

                    // A stored entry of the same template type is replaced and re-enabled, which
                    // also brings back a soft-deleted strategy. A different template type keeps
                    // the stored entry and silently drops the new one.
                    if (_Definitions[lsprdrdef.SyntheticID].Template == lsprdrdef.Template) {

                        moSpreaderOperations.Label("Spreader.RestoreSpreadDefinitions(), Updated Spread Definition: <xml><SpreadGroup id=\"SYN\" descr=\"Custom Strategies\">" + lxmlspresdof.OuterXml + (lxmlBackout == null ? "" : lxmlBackout.OuterXml) + (lxmlAdvancedPricing == null ? "" : lxmlAdvancedPricing.OuterXml) + "</SpreadGroup></xml>");
                        lsprdrdef.Enabled = true;
                        _Definitions[lsprdrdef.SyntheticID] = lsprdrdef;

                    }

                } else {
                    // Adds new definition
                    moSpreaderOperations.Label("Spreader.RestoreSpreadDefinitions(), Added New Spread Definition: <xml><SpreadGroup id=\"SYN\" descr=\"Custom Strategies\">" + lxmlspresdof.OuterXml + (lxmlBackout == null ? "" : lxmlBackout.OuterXml) + (lxmlAdvancedPricing == null ? "" : lxmlAdvancedPricing.OuterXml) + "</SpreadGroup></xml>");
                    _Definitions.Add(lsprdrdef.SyntheticID, lsprdrdef);
                }
                
            } catch(Exception ee) {
                Tracing.WarnTrace("Spreader.RestoreSpreadDefinitions(), Failed Restoring Strategy. SynthID [{0}] XML [{1}] Error [{2}]", synthid, "<xml><SpreadGroup id=\"SYN\" descr=\"Custom Strategies\">" + lxmlspresdof.OuterXml + "</SpreadGroup></xml>", ee);
            }
            }

            // Subscribers get one notification per call, with a null definition, rather than one
            // per definition, even when nothing changed.
            OnDefinitionsUpdated(null, DefinitionsUpdatedEventArgs.UpdateType.New);

            return _Definitions.Count - iSchemaCount;
        }

        /// <summary>
        /// Concatenates the outer XML of every Spread below the node inside a SYN SpreadGroup
        /// wrapper and logs the result. When at least one entry was found, it is saved through
        /// PersistImportSchema. Returns the number of entries found, also when an exception occurs.
        /// </summary>
        public static int PrepareImportSchema(XmlNode poStrategies) {
            int liSchemasCount = 0;

            try {
                if (poStrategies != null) {

                    string lsStrategiesImportSchema = "<xml><SpreadGroup id=\"SYN\" descr=\"Custom Strategies\">";

                    // generate a file from strategy definitions
                    foreach (XmlNode lxmlStrat in poStrategies.SelectNodes("descendant::Spread")) {

                        if (lxmlStrat.Name == "Spread") {
                            liSchemasCount++;
                            lsStrategiesImportSchema += lxmlStrat.OuterXml;
                        }
                    }

                    if (liSchemasCount > 0) {

                        lsStrategiesImportSchema += "</SpreadGroup></xml>";

                        moSpreaderOperations.Label("Defined Strategies: " + lsStrategiesImportSchema);

                        PersistImportSchema(lsStrategiesImportSchema);
                    }
                    else {
                        moSpreaderOperations.Label("Defined Strategies: NONE");
                    }
                }
            }
            catch (Exception poEx) {
                Tracing.WarnTrace("Spreader.PrepareImportSchema(), Exception while preparing defined strategies for import. Number read [{0}]. Error: [{1}]", new object[] { liSchemasCount.ToString(), poEx.ToString() });
                return liSchemasCount;
            }

            return liSchemasCount;
        }

        /// <summary>
        /// Parses the text back into a document, creates the data-path folder if needed, and
        /// overwrites StrategiesImportSchema.sns there. Nothing is written for empty text or
        /// without a host, and failures are only traced.
        /// </summary>
        private static void PersistImportSchema(string psImportSchema) {
            XmlDocument loOrdersDocument = new XmlDocument();
            try {
                if (psImportSchema != null && psImportSchema.Trim() != "" && _Host != null) {
                    loOrdersDocument.LoadXml(psImportSchema);

                    string lsStrategyOrderDirPath = _Host.AccountData.Host.GetDataPath() + mcstrStrategyWorkingOrdersLocalDir;
                    DirectoryInfo lcWorkingOrdersDir = new DirectoryInfo(lsStrategyOrderDirPath);

                    if (lcWorkingOrdersDir == null || lcWorkingOrdersDir.Exists == false) {
                        lcWorkingOrdersDir.Create();
                    }

                    string lsStrategyWorkingOrdersLocalFile = lsStrategyOrderDirPath + "\\StrategiesImportSchema.sns";

                    loOrdersDocument.Save(lsStrategyWorkingOrdersLocalFile);
                }
            }
            catch (Exception loe) {
                Tracing.WarnTrace("Spreader.PersistImportSchema(), Fail to save Strategies Import Schema for document [{0}]: Error [{1}]", loOrdersDocument.Name, loe);
            }
        }

        // Restores persisted strategy working orders without subscribing to their markets
        public static int RestoreStrategyWorkingOrders(XmlNode poParentNode) {
            if (poParentNode == null) {
                Tracing.WarnTrace("Spreader.RestoreStrategyWorkingOrders(), No parent document. Server and/or local-file not available. " + System.Environment.StackTrace);
                return -1;
            }

            int liNumRestoredWorkingOrders = 0;

            foreach (XmlNode lcXmlNode in poParentNode.SelectNodes("descendant::WorkingOrder")) {

                string lsDefinitionID = "";
                if (lcXmlNode.Attributes["DefinitionID"] != null) {
                    lsDefinitionID = lcXmlNode.Attributes["DefinitionID"].Value;
                }

                if (lsDefinitionID != "") {
                    string lsId = "";
                    if (lcXmlNode.Attributes["OrderID"] != null) {
                        lsId = lcXmlNode.Attributes["OrderID"].Value;
                    }

                    string lsMarket = "";
                    if (lcXmlNode.Attributes["MarketID"] != null) {
                        lsMarket = lcXmlNode.Attributes["MarketID"].Value;
                    }

                    string lsContract = "";
                    if (lcXmlNode.Attributes["ContractID"] != null) {
                        lsContract = lcXmlNode.Attributes["ContractID"].Value;
                    }

                    string lsExchange = "";
                    if (lcXmlNode.Attributes["ExchangeID"] != null) {
                        lsExchange = lcXmlNode.Attributes["ExchangeID"].Value;
                    }

                    string lsAccount = "";
                    if (lcXmlNode.Attributes["AccountID"] != null) {
                        lsAccount = lcXmlNode.Attributes["AccountID"].Value;
                    }

                    BuySell lenSide = BuySell.Neutral;
                    if (lcXmlNode.Attributes["Side"] != null) {
                        // Any side text other than Buy restores as Sell. Only a missing attribute
                        // leaves Neutral, which rejects the order below.
                        lenSide = (lcXmlNode.Attributes["Side"].Value == "Buy" ? BuySell.Buy : BuySell.Sell);
                    }

                    int liQuantity = -1;
                    if (lcXmlNode.Attributes["Quantity"] != null) {
                        // Convert.ToInt32 throws on text that is not a number, and no catch
                        // surrounds this loop, so the exception leaves the method.
                        liQuantity = Convert.ToInt32(lcXmlNode.Attributes["Quantity"].Value);
                    }

                    Price? lnPrice = null;
                    if (lcXmlNode.Attributes["Price"] != null) {
                        lnPrice = Price.FromInvariant(lcXmlNode.Attributes["Price"].Value);
                    }

                    int liTotalFillVolume = 0;
                    if (lcXmlNode.Attributes["CurrentFilledVolume"] != null) {
                        liTotalFillVolume = Convert.ToInt32(lcXmlNode.Attributes["CurrentFilledVolume"].Value);
                    }

                    DateTime ldPersistTime = DateTime.MinValue;
                    if (lcXmlNode.Attributes["PersistTime"] != null) {
                        // A missing time stays MinValue, while a present but unparsable one
                        // becomes MaxValue, so the two cases remain distinguishable.
                        if (!DateTime.TryParse(lcXmlNode.Attributes["PersistTime"].Value, out ldPersistTime)) {
                            ldPersistTime = DateTime.MaxValue;
                        }
                    }

                    DateTime ldOrderSubmitTime = DateTime.MinValue;
                    if (lcXmlNode.Attributes["SubmitTime"] != null) {
                        if (!DateTime.TryParse(lcXmlNode.Attributes["SubmitTime"].Value, out ldOrderSubmitTime)) {
                            ldOrderSubmitTime = DateTime.MaxValue;
                        }
                    }

                    // -1 is the marker left by a missing Quantity attribute.
                    if (lenSide != BuySell.Neutral && lnPrice != null && !(liQuantity == -1)) {
                        Account lcAccount = _Host.AccountData.Accounts[lsAccount];

                        // Create strategy market
                        SpreaderMarket loMarket = null;

                    // Without the definition or its contract the market stays null; the order is
                    // still restored, and only a trace notes the missing market.
                    if(_Definitions.ContainsKey(lsDefinitionID)) {
                        SpreadDefinition lcDef = _Definitions[lsDefinitionID];

                        SpreaderExchange lcExchange = _Host.MarketData.Exchanges[lcDef.SpreadGroup] as SpreaderExchange;

                        SpreaderContract lcContract = lcExchange.GetSpreaderContract(lcDef);

                        if(lcContract != null) {
                            loMarket = (SpreaderMarket)lcContract.CreateMarket(lsMarket);
                        }
                    }
                    
                    if(loMarket != null) {
                            Tracing.InfoTrace("Spreader.RestoreStrategyWorkingOrders(), Created Spread Market [{0}] with ID [{1}] for Contract [{2}]", new object[] { loMarket.Display.Description(),
                                   loMarket.MarketID, loMarket.Contract.ContractID });
                    } else {
                        Tracing.WarnTrace("Spreader.RestoreStrategyWorkingOrders(), No Spread Market [{0}] for Contract [{1}]", lsMarket, lsContract);
                    }

                        // Create order message to be sent to host
                        MsgOrderUpdateD loOrderMessage = new MsgOrderUpdateD();
                        loOrderMessage.UniqueID          = lsId;
                        loOrderMessage.ExchangeID        = lsExchange;
                        loOrderMessage.MarketID          = lsMarket;
                        loOrderMessage.AccountID         = lsAccount;
                        // Status, price type, time type, activation and source are set to fixed
                        // values here, because none of them is persisted.
                        loOrderMessage.Status            = OrderStatus.Working;
                        loOrderMessage.Change            = OrderChange.Working;
                        loOrderMessage.BuySell           = lenSide;
                        loOrderMessage.WorkingVolume     = liQuantity;
                        loOrderMessage.NewVolume         = liQuantity;
                        loOrderMessage.TotalFillVolume   = liTotalFillVolume;
                        // Remaining volume: Quantity 5 with CurrentFilledVolume 2 restores as 3.
                        // Quantity holds the working volume that SaveStrategyWorkingOrders wrote.
                        loOrderMessage.CurrentVolume     = liQuantity - liTotalFillVolume;
                        loOrderMessage.NewLimitPrice     = lnPrice;
                        loOrderMessage.CurrentLimitPrice = lnPrice;
                        loOrderMessage.PriceType         = PriceType.Limit;
                        loOrderMessage.TimeType          = TimeType.Day;
                        loOrderMessage.ActivationType    = ActivationType.AtMarket;
                        // The definition ID goes into Tag, which RestoredWorkingOrders later
                        // checks against _Definitions.
                        loOrderMessage.Tag               = lsDefinitionID;
                        loOrderMessage.Time              = ldPersistTime;
                        loOrderMessage.SubmitTime        = ldOrderSubmitTime;
                        loOrderMessage.OrderSource       = OrderSource.Strategy;
                        loOrderMessage.AppType           = ApplicationType.API;
                        loOrderMessage.ATSRegulatoryID   = Convert.ToInt32(ATSRegulatoryIDType.CLPSubmodel10).ToString();

                        // Add working order to the restored working orders
                        _RestoredWorkingOrders[lsId] = new SpreaderOrder(_Host, lcAccount, loMarket, loOrderMessage);
                        Tracing.InfoTrace("Spreader.RestoreStrategyWorkingOrders(), Working Order restored from persistance: " + lenSide + " " + liQuantity + " @ " + lnPrice + " - MarketID [" + lsMarket + "]  DefinitionID [" + lsDefinitionID + "] OrderID [" + lsId + "] AccountID [" + lsAccount + "]");

                        liNumRestoredWorkingOrders++;
                    }
                }
            }

            return liNumRestoredWorkingOrders;
        }
        
        /// <summary>
        /// Loads StrategyWorkingOrdersLocal.xml from the data-path folder. A missing folder or
        /// unreadable file returns an empty document, whose DocumentElement is null, rather than
        /// throwing.
        /// </summary>
        public static XmlDocument GetStrategyWorkingOrdersFromFile() {
            XmlDocument loOrdersDocument = new XmlDocument();
            try {
                string lsStrategyOrderDirPath = _Host.AccountData.Host.GetDataPath() + mcstrStrategyWorkingOrdersLocalDir;
                DirectoryInfo lcWorkingOrdersDir = new DirectoryInfo(lsStrategyOrderDirPath);

                if (lcWorkingOrdersDir == null || lcWorkingOrdersDir.Exists == false) {
                    return loOrdersDocument;
                }

                string lsStrategyWorkingOrdersLocalFile = lsStrategyOrderDirPath + "\\StrategyWorkingOrdersLocal.xml";

                try {
                    loOrdersDocument.Load(lsStrategyWorkingOrdersLocalFile);
                }
                catch (Exception) {
                    return loOrdersDocument;
                }

            }
            catch (Exception loe) {
                Tracing.WarnTrace("Spreader.GetStrategyWorkingOrdersFromFile(), Fail to retrieve Strategy Orders from local file. Exception [{0}] ", loe);
                return loOrdersDocument;
            }
            return loOrdersDocument;
        }

        /// <summary>
        /// Writes the document to StrategyWorkingOrdersLocal.xml only when it holds WorkingOrder
        /// elements or pbForceIO is set, creating the folder if needed. Returns the element count,
        /// so a forced write of an empty document returns 0 while still overwriting the file. Any
        /// exception returns 0.
        /// </summary>
        public static int SaveStrategyWorkingOrdersToFileIO(XmlDocument poDocument, bool pbForceIO = false) {
            int liCounterOrders = 0;

            try {
                if (poDocument != null && _Host != null) {
                    XmlElement lsSpreadOrdersElement = poDocument.DocumentElement;

                    if (lsSpreadOrdersElement != null) {
                        XmlNodeList llOrders = lsSpreadOrdersElement.GetElementsByTagName("WorkingOrder");

                        // The single | evaluates both operands, which gives the same result as ||
                        // for bools.
                        if (llOrders.Count > 0 | pbForceIO) {
                            liCounterOrders = llOrders.Count;

                            string lsStrategyOrderDirPath = _Host.AccountData.Host.GetDataPath() + mcstrStrategyWorkingOrdersLocalDir;
                            DirectoryInfo lcWorkingOrdersDir = new DirectoryInfo(lsStrategyOrderDirPath);

                            if (lcWorkingOrdersDir == null || lcWorkingOrdersDir.Exists == false) {
                                lcWorkingOrdersDir.Create();
                            }

                            string lsStrategyWorkingOrdersLocalFile = lsStrategyOrderDirPath + "\\StrategyWorkingOrdersLocal.xml";

                            poDocument.Save(lsStrategyWorkingOrdersLocalFile);

                            if (pbForceIO) {
                                Tracing.InfoTrace("Spreader.SaveStrategyWorkingOrdersToFileIO(), Cleared Local Strategy Orders File. NumElems [{0}] File [{1}] ForceIO [{2}]", new object[]{ liCounterOrders, lsStrategyWorkingOrdersLocalFile, pbForceIO.ToString() });
                            }
                        }
                    }
                }
            }
            catch (Exception loe) {
                Tracing.WarnTrace("Spreader.SaveStrategyWorkingOrdersToFileIO(), Fail to save Local Strategy Orders for file [{0}]: Error [{1}]", new object[]{ poDocument.Name, loe });
                return 0;
            }

            return liCounterOrders;
        }

        /// <summary>
        /// Only acts for users in the strategy-quotes role. If non-pricing-trigger working orders
        /// exist, the orders are written to the local file; otherwise a file that still lists
        /// orders is overwritten with an empty one. Returns the saved count, the forced-clear
        /// result, or 0.
        /// </summary>
        public static int SaveStrategyWorkingOrdersToFile() {
            int liCounterOrders = 0;

            try {
                if (Host != null && Host.UserData.InRoleStrategyQuotes) {
                    if (HasStrategyWorkingOrders()) {

                        XmlDocument loWorkingOrdersLocalFile = new XmlDocument();
                        XmlNode lsSettingsNodeRoot = loWorkingOrdersLocalFile.CreateElement("UserSettings");
                        loWorkingOrdersLocalFile.AppendChild(lsSettingsNodeRoot);

                        // SaveStrategyWorkingOrders writes every SpreaderHost working order,
                        // pricing-trigger ones included; the check above only decides whether
                        // anything is saved.
                        XmlNode lsNodeElem = SaveStrategyWorkingOrders(lsSettingsNodeRoot);

                        if (lsNodeElem != null) {
                            liCounterOrders = SaveStrategyWorkingOrdersToFileIO(loWorkingOrdersLocalFile);
                        }
                    }
                    else {
                        if (GetNumberOfStrategyWorkingOrdersFromLocalFile() > 0) {
                            // clear file once the last order has disappeared
                            liCounterOrders = ClearStrategyWorkingOrdersLocalFile();
                        }
                    }
                }

                return liCounterOrders;
                
            }
            catch (Exception loe) {
                Tracing.WarnTrace("Spreader.SaveStrategyWorkingOrdersToFile(), Error in saving Custom Strategies working orders to local file. Exception [{0}]", loe);
                return 0;
            }
        }

        /// <summary>
        /// Overwrites the local file with an empty UserSettings root. The result is the forced
        /// write's element count, normally 0, or -1 if something throws before that write returns.
        /// </summary>
        public static int ClearStrategyWorkingOrdersLocalFile() {
            int liLocalOrderCounter = -1;

            try {
                XmlDocument loWorkingOrdersLocalFile = new XmlDocument();
                //Need to clear the file of orders
                XmlNode lsSettingsNodeRoot = loWorkingOrdersLocalFile.CreateElement("UserSettings");
                loWorkingOrdersLocalFile.AppendChild(lsSettingsNodeRoot);

                // Force a file clear
                liLocalOrderCounter = SaveStrategyWorkingOrdersToFileIO(loWorkingOrdersLocalFile, true);

                if (_Host != null && _Host.UserData != null) {
                    Tracing.InfoTrace("Spreader.ClearStrategyWorkingOrdersLocalFile(), User [{0}] cleared all working orders from local file. Remaining Orders [{1}].", new object[]{ _Host.UserData.Username, liLocalOrderCounter.ToString() });
                }
            }
            catch (Exception poe) {
                Tracing.InfoTrace("Spreader.ClearStrategyWorkingOrdersLocalFile(), Exception clearing all working orders from local file. Remaining Orders [{0}]. Exception [{1}]", new object[]{ liLocalOrderCounter.ToString(), poe.ToString() });
                return liLocalOrderCounter;
            }

            return liLocalOrderCounter;
        }

        /// <summary>
        /// Counts WorkingOrder elements anywhere in the local file; a missing or unreadable file
        /// counts 0.
        /// </summary>
        public static int GetNumberOfStrategyWorkingOrdersFromLocalFile() {
            int liWorkingOrdersCounter = 0;

            XmlDocument loWorkingOrdersFromFile = GetStrategyWorkingOrdersFromFile();

            if (loWorkingOrdersFromFile != null) {
                XmlElement loWorkingOrdersFromFileElement = loWorkingOrdersFromFile.DocumentElement;

                if (loWorkingOrdersFromFileElement != null) {
                    XmlNodeList llOrders = loWorkingOrdersFromFileElement.GetElementsByTagName("WorkingOrder");
                    liWorkingOrdersCounter = llOrders.Count;
                }
            }

            return liWorkingOrdersCounter;
        }

        /// <summary>
        /// Uses the same role and order checks as the local save, but stores the document in the
        /// master user's settings under the SniperWorkingOrders name. A false return from
        /// SaveUserSettings is traced as an oversized document, and exceptions return false.
        /// </summary>
        public static bool SaveStrategyWorkingOrdersToServer() {
            bool lbStrategyWorkingOrderSaved = false;

            try {
                if (Host != null && Host.UserData.InRoleStrategyQuotes) {
                    if (HasStrategyWorkingOrders()) {

                        XmlDocument loWorkingOrdersClientFileToServer = new XmlDocument();
                        XmlNode lsSettingsNodeRoot = loWorkingOrdersClientFileToServer.CreateElement("UserSettings");
                        loWorkingOrdersClientFileToServer.AppendChild(lsSettingsNodeRoot);

                        XmlNode lsNodeElem = SaveStrategyWorkingOrders(lsSettingsNodeRoot);

                        // Mirror the working orders on the server
                        if (lsNodeElem != null) {
                            if (Host.UserData.MasterUser.SaveUserSettings(loWorkingOrdersClientFileToServer, mcstrCUSTOMSTRATEGIESWORKINGORDERS)) {
                                lbStrategyWorkingOrderSaved = true;
                                Tracing.InfoTrace("Spreader.SaveStrategyWorkingOrdersToServer(), User [{0}] saved Custom Strategies working orders: [{1}]", new object[]{ Host.UserData.Username, lsNodeElem.OuterXml });
                            }
                            else {
                                Tracing.WarnTrace("Spreader.SaveStrategyWorkingOrdersToServer(), User [{0}] did not save Custom Strategies working orders. Order file is too big: [{1}]", new object[]{ Host.UserData.Username, lsNodeElem.OuterXml });
                            }
                        }
                    }
                }

                return lbStrategyWorkingOrderSaved;
            }
            catch (Exception loe) {
                Tracing.ErrorTrace("Spreader.SaveStrategyWorkingOrdersToServer(), Error in saving Custom Strategies working orders to server. Exception [{0}]", new object[]{ loe });
                return false;
            }
        }
        /// <summary>
        /// Appends ClientSpreader and User elements holding one WorkingOrder per SpreaderHost
        /// working order, each with one Leg element per leg of its definition, and returns the
        /// parent. RestoreStrategyWorkingOrders reads back the OrderID, DefinitionID, market,
        /// contract, exchange and account IDs, Side, Quantity, CurrentFilledVolume, Price,
        /// PersistTime and SubmitTime; the rest is for display. Each order's contract must be a
        /// SpreaderContract, or the cast throws.
        /// </summary>
        public static XmlNode SaveStrategyWorkingOrders(XmlNode poParentNode) {
            if (poParentNode == null) {
                Tracing.ErrorTrace("Spreader.SaveStrategyWorkingOrders(), Argument poParentNode is null.");
                return null;
            }

            if (_Host == null) {
                Tracing.WarnTrace("Spreader.SaveStrategyWorkingOrders(), No Host available to save strategy working orders.");
                return null;							 	
            }
          
            XmlElement loCSpreaderNode = poParentNode.OwnerDocument.CreateElement("ClientSpreader");

            XmlElement lsCSpreaderUserNode = loCSpreaderNode.OwnerDocument.CreateElement("User");
            
            lsCSpreaderUserNode.SetAttribute("UserName", _Host.UserData.Username);
            lsCSpreaderUserNode.SetAttribute("UserID"  , _Host.UserData.UserID  );

            foreach (var lcWorkingOrderKVP in SpreaderHost.WorkingOrders()) {
                SpreaderOrder                 lcSpreaderOrder = lcWorkingOrderKVP.Value.Order;
                DALLEDEX.T4Spreader.API.SpreaderContract lcSpreadContract = (DALLEDEX.T4Spreader.API.SpreaderContract)lcWorkingOrderKVP.Value.Order.Market.Contract;

                XmlElement lsCSpreaderWorkingOrderNode = lsCSpreaderUserNode.OwnerDocument.CreateElement("WorkingOrder");

                lsCSpreaderWorkingOrderNode.SetAttribute("OrderID", lcWorkingOrderKVP.Key);
                lsCSpreaderWorkingOrderNode.SetAttribute("DefinitionID", lcSpreadContract.SpreadDefinition.SyntheticID);
                lsCSpreaderWorkingOrderNode.SetAttribute("Strategy", lcSpreadContract.SpreadDefinition.Description);

                lsCSpreaderWorkingOrderNode.SetAttribute("Market", lcWorkingOrderKVP.Value.Order.Market.Display.Description());
                lsCSpreaderWorkingOrderNode.SetAttribute("MarketID", lcWorkingOrderKVP.Value.Order.Market.MarketID);
                lsCSpreaderWorkingOrderNode.SetAttribute("ContractID", lcWorkingOrderKVP.Value.Order.Market.Contract.ContractID);
                lsCSpreaderWorkingOrderNode.SetAttribute("ExchangeID", lcWorkingOrderKVP.Value.Order.ExchangeID);

                lsCSpreaderWorkingOrderNode.SetAttribute("Side", (lcWorkingOrderKVP.Value.Order.BuySell == BuySell.Buy ? "Buy" : "Sell"));
                // Quantity is the remaining working volume, which becomes the restored order's new
                // volume.
                lsCSpreaderWorkingOrderNode.SetAttribute("Quantity", lcWorkingOrderKVP.Value.Order.WorkingVolume.ToString());
                lsCSpreaderWorkingOrderNode.SetAttribute("CurrentFilledVolume", lcWorkingOrderKVP.Value.Order.TotalFillVolume.ToString());
                lsCSpreaderWorkingOrderNode.SetAttribute("DisplayPrice", Price.ToDisplay(lcWorkingOrderKVP.Value.Order.Market, lcWorkingOrderKVP.Value.Order.WorkingPrice));
                // Price is written in invariant form, so Price.FromInvariant can read it back
                // under any culture. DisplayPrice and CashPrice are informational only.
                lsCSpreaderWorkingOrderNode.SetAttribute("Price", Price.ToInvariant(lcWorkingOrderKVP.Value.Order.WorkingPrice));
                lsCSpreaderWorkingOrderNode.SetAttribute("CashPrice", lcWorkingOrderKVP.Value.Order.WorkingPrice.GetValueOrDefault().ToCash(lcWorkingOrderKVP.Value.Order.Market).ToString());

                lsCSpreaderWorkingOrderNode.SetAttribute("Account", lcWorkingOrderKVP.Value.Order.Account.AccountName);
                lsCSpreaderWorkingOrderNode.SetAttribute("AccountID", lcWorkingOrderKVP.Value.Order.Account.AccountID);

                // PersistTime is the save time, not an order time. Both times use a day-month-year
                // text format that the restore reads back with DateTime.TryParse.
                lsCSpreaderWorkingOrderNode.SetAttribute("PersistTime", HighResolutionDateTime.Now.ToString("dd MMM yyyy HH:mm:ss.fff"));
                lsCSpreaderWorkingOrderNode.SetAttribute("SubmitTime", lcWorkingOrderKVP.Value.Order.SubmitTime.ToString("dd MMM yyyy HH:mm:ss.fff"));

                /* Include Legs */
                SpreadDefinition lcSpreadDef = GetStrategy(lcSpreadContract.SpreadDefinition.SyntheticID);
                
                if (lcSpreadDef != null) {
                    foreach (var lcSpreadLegDef in lcSpreadDef.Legs) {
                        XmlElement lsCSpreaderWorkingOrderLeg = lsCSpreaderWorkingOrderNode.OwnerDocument.CreateElement("Leg");

                        lsCSpreaderWorkingOrderLeg.SetAttribute("ExchangeID", lcSpreadLegDef.ExchangeID);
                        lsCSpreaderWorkingOrderLeg.SetAttribute("ContractID", lcSpreadLegDef.ContractID);
                       
                        if (!String.IsNullOrEmpty(lcSpreadLegDef.MarketID)) {
                            lsCSpreaderWorkingOrderLeg.SetAttribute("MarketID", lcSpreadLegDef.MarketID);
                        }

                        lsCSpreaderWorkingOrderLeg.SetAttribute("Side", (lcSpreadLegDef.LegSide == BuySell.Buy ? "Buy" : "Sell"));
                        lsCSpreaderWorkingOrderLeg.SetAttribute("TradeRatio", lcSpreadLegDef.TradeRatio.ToString());
                        // Leg totals scale the strategy quantity by the ratio: ratio 2 with
                        // working volume 3 gives 6.
                        lsCSpreaderWorkingOrderLeg.SetAttribute("TotalQuantity", (lcSpreadLegDef.TradeRatio * lcWorkingOrderKVP.Value.Order.WorkingVolume).ToString());
                        lsCSpreaderWorkingOrderLeg.SetAttribute("TotalCurrentFilledVolume", (lcSpreadLegDef.TradeRatio * lcWorkingOrderKVP.Value.Order.TotalFillVolume).ToString());

                        lsCSpreaderWorkingOrderNode.AppendChild(lsCSpreaderWorkingOrderLeg);
                    }
                }

                lsCSpreaderUserNode.AppendChild(lsCSpreaderWorkingOrderNode);
            }

            loCSpreaderNode.AppendChild(lsCSpreaderUserNode);
            poParentNode.AppendChild(loCSpreaderNode);

            return poParentNode;
        }

        /// <summary>
        /// Replaces the ClientSpreader child with a new one holding a SpreadGroup element for each
        /// enabled SpreaderExchange and a Spread element for each enabled, non-template definition.
        /// All of them are siblings, so RestoreSpreadDefinitions finds them with child::SpreadGroup
        /// and child::Spread. Disabled definitions and templates are not written, so they are
        /// absent after the next load. An error in one definition is traced, and the others are
        /// still saved.
        /// </summary>
        public static void SaveSpreaderSettings(XmlNode sprdrdef) {

            if(sprdrdef == null) {
                Tracing.ErrorTrace("Spreader.SaveSpreadDefinitions(), Argument sprdrdef is null.");
                return;
            }

            if(_Host == null) {
                Tracing.WarnTrace("Spreader.SaveSpreadDefinitions(), No Host available to save strategy definitions.");
                return;
            }
            
            XmlNode lnCurrentNodes = sprdrdef.SelectSingleNode("descendant-or-self::ClientSpreader");

            // Only the first ClientSpreader that is found is removed before the new one is
            // appended.
            if(lnCurrentNodes != null) {
                 sprdrdef.RemoveChild(lnCurrentNodes);
            }

            XmlNode n = sprdrdef.OwnerDocument.CreateElement("ClientSpreader");
            sprdrdef.AppendChild(n);

            // Add all spread groups.
            foreach(Exchange l in _Host.MarketData.Exchanges) {
                if(l is SpreaderExchange) {
                    if (l.Enabled) {
                        XmlElement sg = n.OwnerDocument.CreateElement("SpreadGroup");
                        sg.SetAttribute("id", l.ExchangeID);
                        sg.SetAttribute("descr", l.Description);
                        n.AppendChild(sg);
                    }
                }
            }

            // Add spread groups with custom spread strategy definitions.
            foreach(var l in _Definitions.Values) {
                
                try {
                    if (l.Enabled) {
                        if (l.Template.Equals(StrategyTemplate.None)) {
                            XmlElement sd = n.OwnerDocument.CreateElement("Spread");

                            sd.SetAttribute("id", l.SyntheticID);

                            // SaveConfigSettings writes the configurable settings as attributes.
                            // The four attributes after it are set explicitly, and
                            // RestoreSpreadDefinitions needs the Template attribute to accept the
                            // entry.
                            ConfigUtil.SaveConfigSettings(l, sd, false, false, _CContext, true);
                            sd.SetAttribute("MarketGeneration", l.MarketGeneration.ToString());
                            sd.SetAttribute("StrategyFormula", l.StrategyFormula);
                            sd.SetAttribute("StrategyFormulaOverride", l.StrategyFormulaOverride.ToString());
                            // The value written is always None, since templates are filtered out
                            // above.
                            sd.SetAttribute("Template", l.Template.ToString());

                            foreach (var sl in l.Legs) {
                                XmlElement leg = n.OwnerDocument.CreateElement("Leg");

                                leg.SetAttribute("ExchangeID", sl.ExchangeID);
                                leg.SetAttribute("ContractID", sl.ContractID);

                                if (!String.IsNullOrEmpty(sl.MarketID)) {
                                    leg.SetAttribute("MarketID", sl.MarketID);
                                }

                                ConfigUtil.SaveConfigSettings(sl, leg, false, false, _CContext, true);

                                sd.AppendChild(leg);
                            } 

                            // These BackOut and AdvancedPricing elements are filled in but not
                            // appended: SaveConfigSettings above already writes both settings inside
                            // the Spread element, where RestoreSpreadDefinitions reads them back.
                            XmlElement bkout    = n.OwnerDocument.CreateElement("BackOut");
                            ConfigUtil.SaveConfigSettings(l.BackoutStrategy             , bkout, false, false, _CContext, true);

                            XmlElement advPrice = n.OwnerDocument.CreateElement("AdvancedPricing");
                            ConfigUtil.SaveConfigSettings(l.QuotationPricingParameters  , advPrice, false, false, _CContext, true);

                            n.AppendChild(sd);
                        }
                    }
                }
                catch(Exception ex) {
                    Tracing.ErrorTrace("Spreader.SaveSpreadDefinitions(), Error: {0}", ex);
			    }
            }

            Tracing.InfoTrace("Spreader.SaveSpreadDefinitions(): Persisted Definitions [{0}] ", _Definitions.Count);
        }

        /// <summary>
        /// Builds a standalone document for one strategy: a SYN SpreadGroup root holding the Spread
        /// element with its legs, then BackOut and AdvancedPricing as siblings. That is the layout
        /// RestoreSpreadDefinitions reads when given a SpreadGroup as a template node. Value-type
        /// properties are copied by reflection, and the backout and pricing settings are written
        /// explicitly. Returns null for a null definition or on any exception.
        /// </summary>
        public static XmlDocument GetCurrentStrategySettings(SpreadDefinition poSpreadDefinition) {
            if (poSpreadDefinition == null) {
                Tracing.ErrorTrace("Spreader.CreateSpreaderSettings(), Argument poSpreadDefinition is null.");
                return null;
            }

            try {
                XmlDocument loCurStrategySettings = new XmlDocument();

                XmlElement loElemSpreadGroup = loCurStrategySettings.CreateElement("SpreadGroup");
                loElemSpreadGroup.SetAttribute("id", "SYN");
                loElemSpreadGroup.SetAttribute("descr", "Custom Strategies");
                loCurStrategySettings.AppendChild(loElemSpreadGroup);

                XmlElement loElemSpread = loCurStrategySettings.CreateElement("Spread");
                loElemSpread.SetAttribute("id", poSpreadDefinition.SyntheticID);
                loElemSpread.SetAttribute("Description", poSpreadDefinition.Description);
                // Spread properties
                GetConfigurableProperties(poSpreadDefinition, ref loElemSpread);

                foreach (var lcSpreadLegDef in poSpreadDefinition.Legs) {
                    XmlElement loElemLeg = loCurStrategySettings.CreateElement("Leg");
                    loElemLeg.SetAttribute("ExchangeID", lcSpreadLegDef.ExchangeID);
                    loElemLeg.SetAttribute("ContractID", lcSpreadLegDef.ContractID);

                    if (!String.IsNullOrEmpty(lcSpreadLegDef.MarketID)) {
                        loElemLeg.SetAttribute("MarketID", lcSpreadLegDef.MarketID);
                    }

                    // Leg spread properties
                    GetConfigurableProperties(lcSpreadLegDef, ref loElemLeg);
                    loElemSpread.AppendChild(loElemLeg);
                }

                XmlElement loElemBackoutStrategy = loCurStrategySettings.CreateElement("BackOut");
                loElemBackoutStrategy.SetAttribute("Enabled"        , poSpreadDefinition.BackoutStrategy.Enabled        ? "true" : "false");
                loElemBackoutStrategy.SetAttribute("OnlyWhenOpening", poSpreadDefinition.BackoutStrategy.OnlyWhenOpening? "true" : "false");
                loElemBackoutStrategy.SetAttribute("EnabledPulls"   , poSpreadDefinition.BackoutStrategy.EnabledPulls   ? "true" : "false");
                loElemBackoutStrategy.SetAttribute("AtMarketPrice"  , poSpreadDefinition.BackoutStrategy.AtMarketPrice  ? "true" : "false");
                loElemBackoutStrategy.SetAttribute("AtTOBPrice"     , poSpreadDefinition.BackoutStrategy.AtTOBPrice     ? "true" : "false");
                loElemBackoutStrategy.SetAttribute("DialogDisplay"  , poSpreadDefinition.BackoutStrategy.DialogDisplay  ? "true" : "false");

                XmlElement loElemAdvancedPricing = loCurStrategySettings.CreateElement("AdvancedPricing");
                // Advanced pricing parameters
                loElemAdvancedPricing.SetAttribute("Leg", poSpreadDefinition.QuotationPricingParameters.Leg.ToString());
                loElemAdvancedPricing.SetAttribute("PricingParametersMethod", poSpreadDefinition.QuotationPricingParameters.PricingParametersMethod.ToString());
                loElemAdvancedPricing.SetAttribute("TickValueOverride", poSpreadDefinition.QuotationPricingParameters.TickValueOverride.ToString());
                // Optional overrides are written only when set. The custom format writes no
                // exponent and no trailing zeros, and invariant formatting keeps a dot as the
                // decimal separator.
                if (poSpreadDefinition.QuotationPricingParameters.MinPriceIncrementOverride != null)
                    loElemAdvancedPricing.SetAttribute("MinPriceIncrementOverride", poSpreadDefinition.QuotationPricingParameters.MinPriceIncrementOverride.Value.ToString("0.#############################", System.Globalization.NumberFormatInfo.InvariantInfo));
                if (poSpreadDefinition.QuotationPricingParameters.DecimalsOverride != null)
                    loElemAdvancedPricing.SetAttribute("DecimalsOverride", poSpreadDefinition.QuotationPricingParameters.DecimalsOverride.Value.ToString("0", System.Globalization.NumberFormatInfo.InvariantInfo));
                loElemAdvancedPricing.SetAttribute("IncludeLegImpliedPrices", poSpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices ? "true" : "false");
                loElemAdvancedPricing.SetAttribute("PriceCodeDisabled", poSpreadDefinition.QuotationPricingParameters.PriceCodeDisabled ? "true" : "false");
                loElemAdvancedPricing.SetAttribute("SamplingRate", poSpreadDefinition.QuotationPricingParameters.SamplingRate.ToString());
                loElemAdvancedPricing.SetAttribute("SubscriptionRate", poSpreadDefinition.QuotationPricingParameters.SubscriptionRate.ToString());
                loElemAdvancedPricing.SetAttribute("TradeMatchingInterval", poSpreadDefinition.QuotationPricingParameters.TradeMatchingInterval.ToString());
                loElemAdvancedPricing.SetAttribute("EnableDueToSpreadMatching", poSpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching.ToString());
                loElemAdvancedPricing.SetAttribute("QuotationScaleFactor", poSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor.ToString());
                loElemAdvancedPricing.SetAttribute("ImpliedPriceInversion", poSpreadDefinition.QuotationPricingParameters.ImpliedPriceInversion.ToString());

                loElemSpreadGroup.AppendChild(loElemSpread);
                loElemSpreadGroup.AppendChild(loElemBackoutStrategy);
                loElemSpreadGroup.AppendChild(loElemAdvancedPricing);
                
                return loCurStrategySettings;
            }
            catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// For an IConfigurable object carrying exactly one ConfigurableAttribute, writes each
        /// public property as an attribute named after the property, using ToString, but only when
        /// the value is a value type; strings and other reference types are skipped. A null value
        /// or a property without a getter throws, and GetCurrentStrategySettings turns that into a
        /// null document.
        /// </summary>
        private static void GetConfigurableProperties(object poConfigurableObject, ref XmlElement poXmlNode) {
            if (poConfigurableObject is IConfigurable) {
                if (poXmlNode != null) {
                    object[] attrs = poConfigurableObject.GetType().GetCustomAttributes(typeof(ConfigurableAttribute),
                                                                                       true);
                    
                    if (attrs.Length == 1) {
                        ConfigurableAttribute attr = attrs[0] as ConfigurableAttribute;
                        var lcProperties = poConfigurableObject.GetType().GetProperties();

                        for (int i = 0; i < lcProperties.Length; i++) {
                            PropertyInfo pi = lcProperties[i];

                            if (pi.GetGetMethod().GetParameters().Length == 0) {
                                object val = pi.GetValue(poConfigurableObject, null);

                                if (val.GetType().IsValueType) {
                                    string s = val.ToString();
                                    poXmlNode.SetAttribute(pi.Name, s);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The event is dropped when no synthetic ID is given; the strategy order is passed through
        /// unchecked.
        /// </summary>
        public static void RaiseBackOutEvent(BackOutStrategyArgs.BackoutType pType, BackOutStrategyArgs.BackoutExecutionState pExecutionState, string psSyntheticID, Order poStrategyOrder, long pTag = 0) {
            if (psSyntheticID != null) {
                OnBackOutStrategy(pType, pExecutionState, psSyntheticID, poStrategyOrder, pTag);
            }
        }

        /// <summary>
        /// Both IDs are required; otherwise no event is raised.
        /// </summary>
        public static void RaisePricingEvent(PricingEventArgs.EventType pType, string psSyntheticID, string psMarketId,  Order poStrategyOrder, long pTag = 0, string pDesc = "") {
            if (psSyntheticID != null && psMarketId != null) {
                OnPricingEvent(pType, psSyntheticID, psMarketId, poStrategyOrder, pTag, pDesc);
            }
        }

        /// <summary>
        /// Completes a reconnection. It acts only while the state is Reconnected: it runs
        /// Host_Connected again now that account data is complete, then marks the state Connected
        /// with a new session time, so later account completions are ignored.
        /// </summary>
        private static void host_AccountComplete(Account poAccount) {
            if (_ConnectionState == ConnectionState.Reconnected) {
                SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Connected. Account Complete."));
                Host_Connected();

                _ConnectionState = ConnectionState.Connected;
                _ConnectionTime = HighResolutionDateTime.Now;
            }
        }

        /// <summary>
        /// Marks the initial session start, so trades before this time count as previous-session
        /// trades. Login failure is then handled as a disconnection and login success as a
        /// connection.
        /// </summary>
        private static void AddConnectionHandlers(Host poHost) {
            if (poHost != null) {
                
                _ConnectionState = ConnectionState.Connected;
                _ConnectionTime = HighResolutionDateTime.Now;

                _Host.LoginFailure += new Host.LoginFailureEventHandler(Host_Disconnecting);
                _Host.LoginSuccess += new Host.LoginSuccessEventHandler(Host_Connected);
            }
        }

        private static void RemoveConnectionHandlers(Host poHost) {
            if (poHost != null) {
                // Removing a new delegate over the same static method detaches the one added
                // earlier, because delegates compare by target and method.
                _Host.LoginFailure -= new Host.LoginFailureEventHandler(Host_Disconnecting);
                _Host.LoginSuccess -= new Host.LoginSuccessEventHandler(Host_Connected);
                _ConnectionState = ConnectionState.Disconnected;
            }
        }

        /// <summary>
        /// After a failed or lost login, resets all caches from whatever the host still holds
        /// (first call). It then re-reads fills with notifications without comparing (second call),
        /// which also replaces _FilledOrders.
        /// </summary>
        private static void Host_Disconnecting(LoginResult penLoginResult) {
            _ConnectionState = ConnectionState.Disconnected;
            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification((penLoginResult == LoginResult.Disconnect ? "Unexpected " : "") + "Disconnection. Positions and Trades may have changed since last connection."));

            if (isCurrentAccountAvailable()) {
                GetCurrentPortfolio(_CurrentAccountID, false, false, true, false);
                GetCurrentPortfolio(_CurrentAccountID, false, true, false, false);
            }
        }
        
        /// <summary>
        /// Sets the state to Reconnected, which host_AccountComplete waits for, starts a new
        /// session time, and refreshes the current account's portfolio and implied strategy
        /// positions.
        /// </summary>
        private static void Host_Connected() {
            _ConnectionState = ConnectionState.Reconnected;
            _ConnectionTime = HighResolutionDateTime.Now;

            SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Connected. Positions and Trades may have changed since disconnection."));

            if (isCurrentAccountAvailable()) {
                // Reset internal portfolio, if no changes, then get the filled order fills of the custom spreaders
                if (!GetCurrentPortfolio(_CurrentAccountID, false, false, true, true)) {
                    GetCurrentPortfolio(_CurrentAccountID, false, true);
                }
       
                // Update any spread positions that have gone missing due to divergence resulting from disconnect and change of events
                RefreshSpreadPositions(_CurrentAccountID);
            }
        }

        // Re-initializes synthetically generated strategy positions, not to be confused with position updates from normal exchange
        private static void RefreshSpreadPositions(string psAccountID) {
            // Runs only when the cached open positions are non-empty, and re-initializes each
            // implied position in the account that is a SpreaderPosition.
            if (_OpenPositions.Count > 0) {
                if (psAccountID != null && Host.AccountData.Accounts.Contains(psAccountID)) {
                    var lcAccount = Host.AccountData.Accounts[psAccountID];

					foreach (DALLEDEX.APIPlus.Position lcPosition in lcAccount.Positions) {
                        if (lcPosition.IsImplied) {
                            SpreaderPosition lcSpreaderPosition = lcPosition as SpreaderPosition;
                                if (lcSpreaderPosition != null) {
                                    SpreaderHost.PostMessage(moSpreaderOperations.LabelWithNotification("Strategy Position Refreshed [" + lcPosition.Market.Display.Description() + "]"));

									lcSpreaderPosition.InitPosition(false);
                                }
                        }
                    }
                }
            }
        }
    }
}
