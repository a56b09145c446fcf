/*
 * Builds synthetic spread market descriptions from a contract's spread definition by gathering the
 * real markets behind each leg and combining them. BuildMarkets validates the definition, asks the
 * market data host for each leg's market or full outright market list, then blocks on mSyncLock
 * while the load callbacks fill the per-leg queues, remove entries from the pending lists and
 * pulse the monitor. When loading ends, the method matches leg markets according to the
 * definition's MarketGeneration mode, records every chosen leg market in the caller's dictionary
 * and turns each combination into a MsgMarketDetails through CreateMarketDetails. The leg queues,
 * filter IDs, pending lists and failure flag are shared between BuildMarkets and the callbacks,
 * and are read and written under the same lock during loading. CreateMarketDetails and
 * CreateSpreaderMarketID are static and depend only on their arguments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using System.Threading;

namespace DALLEDEX.T4Spreader {
    internal class MarketBuilder {
        private SpreaderContract  mContract;
        private SpreadDefinition  mSpreadDefinition;

        /// <summary>
        /// One queue of candidate markets per leg, indexed like SpreadDefinition.Legs; the load
        /// callbacks fill it and BuildMarkets drains it.
        /// </summary>
        private Queue<Market>[]   mLegMarkets;
        /// <summary>
        /// Per-leg key the callbacks use to route a loaded market or list to its legs: the list's
        /// FilterID for whole-contract legs, or the leg's MarketID; an empty key matches nothing.
        /// </summary>
        private string[]          mLegMarketFilterID;
        /// <summary>
        /// Guards the queues, pending lists and mIsFailed, and is also the monitor that
        /// BuildMarkets waits on and the callbacks pulse.
        /// </summary>
        private readonly object   mSyncLock = new object();

        /// <summary>
        /// Loads still outstanding; BuildMarkets keeps waiting while either list is non-empty.
        /// </summary>
        private List<MarketLoader>     mPendingMarketLoaders = new List<MarketLoader>();
        private List<MarketList>       mPendingMarketLists   = new List<MarketList>();

        /// <summary>
        /// Set by a failed load, a loader with no market, a timeout or a leg left without markets;
        /// any of these makes BuildMarkets return an empty array.
        /// </summary>
        private bool mIsFailed = false;

        public MarketBuilder(SpreaderContract contract) {
            mContract = contract;
            mSpreadDefinition = mContract.SpreadDefinition;
        }

        /// <summary>Construct new markets from the spread definition based on underlying market lists.
        /// </summary>
        public MsgMarketDetails[] BuildMarkets(ref Dictionary<string, LegMarket> underlyingmarkets, ref SpreadDefinitionValidationResult penValidationResult) {
            // The validation result is handed back through the ref parameter, and the second
            // argument is true only for SequentialCalendars; an invalid spread yields an empty
            // array, not null.
            if ((penValidationResult = SpreadDefinition.ValidateSpread(mSpreadDefinition, mSpreadDefinition.MarketGeneration == MarketGeneration.SequentialCalendars)) != SpreadDefinitionValidationResult.OK) {
                Tracing.InfoTrace("MarketBuilder.BuildMarkets(), [{0}], Spread definition is not valid: \"{1}\". Aborting spread market creation.", mContract.ContractID, mSpreadDefinition.Validate);
                return new MsgMarketDetails[0];
            }

            // Both arrays are rebuilt on every call, so a builder keeps only the queues of its
            // latest build.
            mLegMarkets        = new Queue<Market>[mSpreadDefinition.Legs.Count];
            mLegMarketFilterID = new string[mSpreadDefinition.Legs.Count];

            for (int i = 0; i < mLegMarkets.Length; i++) {
                mLegMarkets[i] = new Queue<Market>();
                mLegMarketFilterID[i] = String.Empty;
            }

            // Stays true only when every leg names a specific MarketID; then exactly one spread
            // market is built from one market per leg.
            bool isUsingAllMarkets = true;
            // Holding the lock while subscribing makes callbacks from other threads wait until
            // Monitor.Wait releases it; handlers invoked inline below re-enter the lock, which
            // Monitor allows on the same thread.
            lock (mSyncLock) {
                mIsFailed = false;
                mPendingMarketLists.Clear();
                mPendingMarketLoaders.Clear();
                // start loading underlying markets
                for (int i = 0;i < mSpreadDefinition.Legs.Count && !mIsFailed;i++) {
                    SpreadLegDefinition leg = mSpreadDefinition.Legs[i];

                    // No MarketID means the leg may use any outright market of its contract, so
                    // the contract's whole market list is loaded.
                    if (String.IsNullOrEmpty(leg.MarketID)) {
                        isUsingAllMarkets = false;
                        // If the contract is not found, nothing is queued for the leg and the
                        // per-leg check after loading marks the build failed.
                        Contract contractLoading = Spreader.Host.MarketData.GetContract(leg.ExchangeID, leg.ContractID);
                        if (contractLoading != null) {
                            MarketList list                           = contractLoading.OutrightMarkets;
                            // The filter ID must be stored before the handler can run, because
                            // MarketListComplete matches lists to legs through it.
                            mLegMarketFilterID[i]                     = list.FilterID;
                            list.MarketListComplete                  += MarketListComplete;
                            // A list that is already complete is handled at once instead of being
                            // added to the pending lists and waited on.
                            if (list.Complete) {
                                // Market List has already been loaded so handle it now
                                MarketListComplete(list);
                            } else {
                                mPendingMarketLists.Add(list);
                            }
                        }
                    } else {
                        MarketLoader loader                     = Spreader.Host.MarketData.GetMarket(leg.ExchangeID, leg.ContractID, leg.MarketID, false, null);
                        // The leg's MarketID doubles as its filter so MarketLoader_MarketLoaded
                        // can match the loaded market's ID to this leg.
                        mLegMarketFilterID[i]                   = leg.MarketID;
                        loader.MarketLoaded                    += MarketLoader_MarketLoaded;
                        loader.MarketLoadFailed                += MarketLoader_MarketLoadFailed;
                        if (loader.Complete) {
                            // Market has already been loaded so handle it now
                            MarketLoader_MarketLoaded(loader);
                        } else {
                            mPendingMarketLoaders.Add(loader);
                        }
                    }
                }

                // wait for market markets to complete loading
                int  waitTimeouts = 0;
                // Monitor.Wait releases the lock for up to a second so callbacks can run; the loop
                // ends on failure or when nothing is pending.
                while (!mIsFailed && (mPendingMarketLists.Count > 0 || mPendingMarketLoaders.Count > 0)) {
                    // Wait returns false on a timeout; timeouts accumulate without being reset by
                    // pulses, so ten of them (about ten seconds) abort the build.
                    if (!Monitor.Wait(mSyncLock, 1000)){
                        if (mPendingMarketLists.Count > 0 || mPendingMarketLoaders.Count > 0) {
                            waitTimeouts++;
                            if (waitTimeouts >= 10) {
                                Tracing.ErrorTrace("MarketBuilder.BuildMarkets(), [{0}], Timed out waiting for underlying markets to load. Aborting market creation.", mContract.ContractID);
                                mIsFailed = true;
                                break;
                            } else {
                                if (waitTimeouts == 1) {
                                    Tracing.ErrorTrace("MarketBuilder.BuildMarkets(), [{0}], Waiting for contract to complete initialization.", mContract.ContractID);
                                } else {
                                    Tracing.ErrorTrace("MarketBuilder.BuildMarkets(), [{0}], Still waiting for contract to complete initialization. ~{1} seconds have elapsed.", mContract.ContractID, waitTimeouts);
                                }
                            }
                        }
                    }
                }
            }

            // check that we have loaded markets for all legs
            for (int i = 0;i < mSpreadDefinition.Legs.Count;i++) {
                // Every leg needs at least one market; an empty queue covers a missing contract,
                // an empty list or a market that never matched.
                if (mLegMarkets[i].Count == 0) {
                    mIsFailed = true;
                    SpreadLegDefinition leg = mSpreadDefinition.Legs[i];
                    Tracing.InfoTrace("MarketBuilder.BuildMarkets(), [{0}], No markets loaded for leg {0}. ExchangeID: {1}, ContractID: {2}, MarketID: {3}", mContract.ContractID, leg.ExchangeID, leg.ContractID, String.IsNullOrEmpty(leg.MarketID) ? "n/a" : leg.MarketID);
                }
            }
            // ensure everything is linking up.
            if (mIsFailed) {
                Tracing.InfoTrace("MarketBuilder.BuildMarkets(), [{0}], Failure loading underlying leg markets. Aborting spread market creation.", mContract.ContractID);
                return new MsgMarketDetails[0];
            }

            List<MsgMarketDetails> markets = new List<MsgMarketDetails>();
            // In this mode each queue holds exactly one market, because MarketLoader_MarketLoaded
            // enqueues only into an empty queue.
            if (isUsingAllMarkets) {
                // create spreader market with all markets.
                List<LegMarket>  tmpLegMarkets = new List<LegMarket>();
                for (int i = 0;i < mSpreadDefinition.Legs.Count;i++) {
                    LegMarket tmpLegMarket = new LegMarket(mSpreadDefinition.Legs[i], mLegMarkets[i].Dequeue());
                    tmpLegMarkets.Add(tmpLegMarket);
                    // The caller's dictionary is keyed by MarketID, so a market used by several
                    // spreads keeps only the last LegMarket stored for it.
                    underlyingmarkets[tmpLegMarket.Market.MarketID] = tmpLegMarket;
                }
                MsgMarketDetails tmpMarket = CreateMarketDetails(mContract, tmpLegMarkets.ToArray());
                if (tmpMarket != null) {
                    markets.Add(tmpMarket);
                }
            } else {
                // Logs every queue's contents before matching, numbering queues and markets from
                // 1.
                Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Queue Matching [{0}] Mode ({1})", mSpreadDefinition.Description, mSpreadDefinition.MarketGeneration.ToString());

                int lnCount = 0;
                foreach (Queue<Market> q in mLegMarkets) { 
                    lnCount++;
                    int lncount = 0;
                    foreach (Market m in q) {
                        lncount++;
                        Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Queue {0} : Leg Market {1} [{2}]", lnCount.ToString(), lncount.ToString(), m.MarketID);                    
                    }
                }

                // With two legs, every pair whose first-leg expiry is strictly earlier than the
                // second-leg expiry becomes a spread; for example, expiries 1,2,3 on both legs
                // give 1/2, 1/3 and 2/3, while equal expiries are never paired.
                if (mSpreadDefinition.MarketGeneration == MarketGeneration.SequentialCalendars && mSpreadDefinition.Legs.Count == 2) {
                    int  iPairIndex = 0;

                    List<LegMarket> legs = new List<LegMarket>();
                    // ToArray copies the queues in their order, so the nested loops leave the
                    // queues themselves untouched.
                    Market [] lmm1 = mLegMarkets[0].ToArray();
                    Market[] lmm2 = mLegMarkets[1].ToArray();

                    for (int i = 0; i < lmm1.Length; i ++) {  
                        for (int j = 0; j < lmm2.Length; j ++) {
                            if (lmm1[i].ExpiryDate < lmm2[j].ExpiryDate ) {
                                legs.Add(new LegMarket(mSpreadDefinition.Legs[0], lmm1[i]));
                                legs.Add(new LegMarket(mSpreadDefinition.Legs[1], lmm2[j]));
                            }
                        }
                    }

                    // create Calendar Spread Market.
                    for (int i = 0; i < legs.Count;i += 2) {
                        // Pairs are stored flat in legs: even indexes hold the first leg, odd
                        // indexes the second.
                        underlyingmarkets[legs[i].Market.MarketID]     = legs[i];
                        underlyingmarkets[legs[i + 1].Market.MarketID] = legs[i + 1];
                        MsgMarketDetails tmpMarket = CreateMarketDetails(mContract, new LegMarket[] { legs[i], legs[i + 1] });
                        if (tmpMarket != null) {
                            markets.Add(tmpMarket);
                            Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Calendar Spread {0} : [{1}] [{2}] Desc [{3}] Mode ({4})", (++iPairIndex).ToString(), legs[i].Market.MarketID, legs[i + 1].Market.MarketID, mSpreadDefinition.Description, mSpreadDefinition.MarketGeneration.ToString());
                        } else {
                            Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Not Built Calendar Spread {0} : [{1}] [{2}] Desc [{3}] Mode ({4})", (++iPairIndex).ToString(), legs[i].Market.MarketID, legs[i + 1].Market.MarketID, mSpreadDefinition.Description, mSpreadDefinition.MarketGeneration.ToString());
                        }
                            
                    }
                }
                // create spreader market by matching markets with the same expiry date across all legs
                else if (mSpreadDefinition.MarketGeneration == MarketGeneration.AllAdjacentExpiries || mSpreadDefinition.MarketGeneration == MarketGeneration.NearestAdjacentExpiries && mSpreadDefinition.Legs.Count > 2) {
                    int iMarketIndex = 0;

                    // The first target expiry is the latest front expiry across the legs; any
                    // empty queue sets it to -1 and skips matching.
                    int tmpNextExpiry = -1;
                    for (int i = 0; i < mSpreadDefinition.Legs.Count; i++) {
                        if (mLegMarkets[i].Count > 0) {
                            int MarketExpiry = mLegMarkets[i].Peek().ExpiryDate;
                            tmpNextExpiry = Math.Max(tmpNextExpiry, MarketExpiry);
                        } else {
                            tmpNextExpiry = -1;
                            break;
                        }
                    }

                    // Each pass drops markets earlier than the target, takes those equal to it and
                    // sets the next target to the latest next front; for example, leg A 1,2,3 and
                    // leg B 2,3 start at target 2, A drops 1, and spreads form at 2 and then 3.
                    // Walking front to back finds matches only when each queue is in ascending
                    // expiry order.
                    while (tmpNextExpiry >= 0) { 
                        int tmpNextTest = -1;

                        List<LegMarket> tmpLegMarkets = new List<LegMarket>();
                        for (int i = 0; i < mSpreadDefinition.Legs.Count; i++) {
                            while (mLegMarkets[i].Count > 0 && mLegMarkets[i].Peek().ExpiryDate < tmpNextExpiry) {
                                mLegMarkets[i].Dequeue();
                            }
                            // A queue exhausted while catching up ends all generation.
                            if (mLegMarkets[i].Count == 0) {
                                tmpNextTest = -1;
                                break;
                            }

                            if (mLegMarkets[i].Peek().ExpiryDate == tmpNextExpiry) {
                                tmpLegMarkets.Add(new LegMarket(mSpreadDefinition.Legs[i], mLegMarkets[i].Dequeue()));
                                if (mLegMarkets[i].Count > 0) {
                                    tmpNextTest = Math.Max(tmpNextTest, mLegMarkets[i].Peek().ExpiryDate);
                                } else {
                                    tmpNextTest = -1;
                                }
                            } else {
                                // This leg's front is later than the target, so no spread forms
                                // this pass and the next target is raised to at least that expiry.
                                tmpNextTest = Math.Max(tmpNextTest, mLegMarkets[i].Peek().ExpiryDate);
                            }
                        }

                        tmpNextExpiry = tmpNextTest;
                        // A spread is built only when every leg supplied a market for the current
                        // target expiry.
                        if (tmpLegMarkets.Count == mSpreadDefinition.Legs.Count) {
                            String LinkMarkets = "";
                            for (int i = 0; i < mSpreadDefinition.Legs.Count; i++) {
                                LinkMarkets = LinkMarkets + "[" + tmpLegMarkets[tmpLegMarkets.Count - mSpreadDefinition.Legs.Count + i].Market.MarketID + "] ";
                            }
                            Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Queue Spread {0} : {1} Desc [{2}] Mode ({3})", (++iMarketIndex).ToString(), LinkMarkets, mSpreadDefinition.Description, mSpreadDefinition.MarketGeneration.ToString());
                            foreach (LegMarket tmpLegMarket in tmpLegMarkets) {
                                underlyingmarkets[tmpLegMarket.Market.MarketID] = tmpLegMarket;
                            }
                            MsgMarketDetails tmpMarket = CreateMarketDetails(mContract, tmpLegMarkets.ToArray());
                            if (tmpMarket != null) {
                                markets.Add(tmpMarket);
                            }
                        }
                    }
                }
                // create spreader market by only matching closest expiry dates.
                else if (mSpreadDefinition.MarketGeneration == MarketGeneration.NearestAdjacentExpiries) {
                    // Reached for NearestAdjacentExpiries with two legs, the case with more legs
                    // being handled above; the two fronts are merged like sorted lists.
                    int iPairIndex = 0;

                    List<LegMarket>  legs = new List<LegMarket>();
                    Queue<Market>    lmm1 = mLegMarkets[0];
                    Queue<Market>    lmm2 = mLegMarkets[1];

                    // The starting queue sizes bound the passes; the inner check stops pairing
                    // once either queue is empty.
                    int lnCount1 = lmm1.Count;
                    int lnCount2 = lmm2.Count;
                    for (int i = 0; i < lnCount1; i ++) {  
                        for (int j = 0; j < lnCount2; j++) {
                            if (lmm1.Count > 0 && lmm2.Count > 0) {
                                // Equal fronts are consumed together; otherwise the earlier market
                                // is consumed and paired with the other leg's front, which stays
                                // queued. For example, A 1,3 and B 2,3 give 1/2, then 3/2, then
                                // 3/3.
                                if (lmm1.Peek().ExpiryDate == lmm2.Peek().ExpiryDate) {
                                    legs.Add(new LegMarket(mSpreadDefinition.Legs[0], lmm1.Dequeue()));
                                    legs.Add(new LegMarket(mSpreadDefinition.Legs[1], lmm2.Dequeue()));
                                } else if (lmm1.Peek().ExpiryDate < lmm2.Peek().ExpiryDate) {
                                    legs.Add(new LegMarket(mSpreadDefinition.Legs[0], lmm1.Dequeue()));
                                    // Peek leaves the later market in place, so one market can
                                    // appear in several pairs; once either queue empties, the
                                    // other queue's remaining markets go unpaired.
                                    legs.Add(new LegMarket(mSpreadDefinition.Legs[1], lmm2.Peek()));
                                } else {
                                    legs.Add(new LegMarket(mSpreadDefinition.Legs[0], lmm1.Peek()));
                                    legs.Add(new LegMarket(mSpreadDefinition.Legs[1], lmm2.Dequeue()));
                                }
                            }
                        }
                    }

                    // create Calendar Spread Market.
                    for (int i = 0; i < legs.Count; i += 2) {
                        // A market reused across pairs overwrites its dictionary entry each time.
                        underlyingmarkets[legs[i].Market.MarketID]     = legs[i];
                        underlyingmarkets[legs[i + 1].Market.MarketID] = legs[i + 1];     
                        MsgMarketDetails tmpMarket = CreateMarketDetails(mContract, new LegMarket[]{legs[i], legs[i + 1]});
                        if (tmpMarket != null) {
                            markets.Add(tmpMarket);
                        }
                        Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Queue Spread {0} : [{1}] [{2}] Desc [{3}] Mode ({4})", (++iPairIndex).ToString(), legs[i].Market.MarketID, legs[i + 1].Market.MarketID, mSpreadDefinition.Description, mSpreadDefinition.MarketGeneration.ToString());
                    }
                }
                // create spreader market by pairing markets in sequence across all legs
                else if (mSpreadDefinition.MarketGeneration == MarketGeneration.SequentialExpiries) {
                    // Markets are paired purely by position, so the k-th market of every leg forms
                    // the k-th spread regardless of expiry.
                    int iSpreadIndex = 0;

                    // the number of spreads is limited by the shortest leg queue
                    int tmpMaximumMarketSpreadCount = int.MaxValue;
                    for (int i = 0; i < mSpreadDefinition.Legs.Count; i++) {
                        // Queues of 3, 5 and 4 markets, for example, give three spreads; the extra
                        // markets are left unused.
                        tmpMaximumMarketSpreadCount     = Math.Min(tmpMaximumMarketSpreadCount, mLegMarkets[i].Count);
                    }

                    for (int i = 0; i < tmpMaximumMarketSpreadCount; i++) {
                        // Load next set of spread markets into a list
                        List<LegMarket> tmpLegMarkets = new List<LegMarket>();
                        for (int j = 0; j < mSpreadDefinition.Legs.Count; j++) {
                            tmpLegMarkets.Add(new LegMarket(mSpreadDefinition.Legs[j], mLegMarkets[j].Dequeue()));
                        }

                        String LinkMarkets = "";
                        for (int s = 0; s < mSpreadDefinition.Legs.Count; s++) {
                            LinkMarkets = LinkMarkets + "[" + tmpLegMarkets[tmpLegMarkets.Count - mSpreadDefinition.Legs.Count + s].Market.MarketID + "] ";
                        }
                        Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Queue Spread {0} : {1} Desc [{2}] Mode ({3})", (++iSpreadIndex).ToString(), LinkMarkets, mSpreadDefinition.Description, mSpreadDefinition.MarketGeneration.ToString());

                        if (tmpLegMarkets.Count == mSpreadDefinition.Legs.Count) {
                            foreach (LegMarket tmpLegMarket in tmpLegMarkets) {
                                underlyingmarkets[tmpLegMarket.Market.MarketID] = tmpLegMarket;
                            }
                            MsgMarketDetails tmpMarket = CreateMarketDetails(mContract, tmpLegMarkets.ToArray());
                            if (tmpMarket != null) {
                                markets.Add(tmpMarket);
                            }
                        }
                    }
                }
            }



            int iDebug = 0;
            // Logs each built market with its leg market IDs joined by " | ".
            foreach (MsgMarketDetails market in markets) {
                String legMarkets = " ";
                for (int i = 0; i < market.Legs.Count; i++) {
                    legMarkets = legMarkets + market.Legs[i].MarketID + " | ";
                }
                // Trim removes the leading space so TrimEnd can strip the final '|' separator.
                legMarkets = legMarkets.Trim().TrimEnd(new char[] {'|'});
                Tracing.InfoTrace("MarketBuilder.BuildMarkets(), Market Details {0}: Mode [{1}] Desc [{2}] Exp [{3}] LegMarketIDs [{4}]", (++iDebug).ToString(), mSpreadDefinition.MarketGeneration, market.Description, market.ExpiryDate, legMarkets);
            }


            return markets.ToArray();
        }
        /// <summary>
        /// Unsubscribes, clears the pending entry and flags failure without pulsing, so a waiting
        /// BuildMarkets sees the failure once its current one-second wait ends.
        /// </summary>
        private void MarketLoader_MarketLoadFailed(MarketLoader poMarketLoader) {
            lock (mSyncLock) {
                poMarketLoader.MarketLoaded     -= MarketLoader_MarketLoaded;
                poMarketLoader.MarketLoadFailed -= MarketLoader_MarketLoadFailed;
                mPendingMarketLoaders.Remove(poMarketLoader);
                mIsFailed = true;
            }
        }
        private void MarketLoader_MarketLoaded(MarketLoader poMarketLoader) {
            lock (mSyncLock) {
                // Both handlers are removed so this loader cannot call into the builder again.
                poMarketLoader.MarketLoaded     -= MarketLoader_MarketLoaded;
                poMarketLoader.MarketLoadFailed -= MarketLoader_MarketLoadFailed;
                mPendingMarketLoaders.Remove(poMarketLoader);

                // A loader that reports completion without a market counts as a failure.
                if (poMarketLoader.Market == null) {
                    mIsFailed = true;
                } else {
                    for (int i = 0;i < mSpreadDefinition.Legs.Count;i++) {
                        // The market goes into every leg whose filter equals its ID and whose
                        // queue is still empty, so a repeated callback cannot add it twice.
                        if (!String.IsNullOrEmpty(mLegMarketFilterID[i]) && mLegMarketFilterID[i] == poMarketLoader.Market.MarketID && mLegMarkets[i].Count == 0) {
                            mLegMarkets[i].Enqueue(poMarketLoader.Market);
                        }
                    }
                }

                // Wakes BuildMarkets so it rechecks the pending lists and the failure flag.
                Monitor.PulseAll(mSyncLock);
            }
        }
        private void MarketListComplete(MarketList poMarketList) {
            lock (mSyncLock) {
                poMarketList.MarketListComplete -= MarketListComplete;
                mPendingMarketLists.Remove(poMarketList);

                // The list's Sorted order becomes the queue order that the expiry-matching modes
                // walk front to back.
                IEnumerable<Market> loMarkets = poMarketList.Sorted;
                for (int i = 0; i < mSpreadDefinition.Legs.Count; i++) {
                    // Each leg whose filter matches this list and whose queue is still empty
                    // receives every market in the list.
                    if (!String.IsNullOrEmpty(mLegMarketFilterID[i]) && mLegMarketFilterID[i] == poMarketList.FilterID && mLegMarkets[i].Count == 0) {
                        foreach (Market market in loMarkets) {
                            mLegMarkets[i].Enqueue(market);
                            Tracing.InfoTrace("MarketBuilder.MarketListComplete(), [{0}], Added market '{1}' to leg {2}. Spread now has {3} markets.", mContract.ContractID, market.MarketID, i, mLegMarkets[i].Count);
                        }
                    }
                }

                Monitor.PulseAll(mSyncLock);
            }
        }

        /// <summary>
        /// Builds the ID from the contract and the leg markets in their given order, then
        /// delegates.
        /// </summary>
        public static MsgMarketDetails CreateMarketDetails(SpreaderContract contract, LegMarket[] legmarkets) {
            return CreateMarketDetails(CreateSpreaderMarketID(contract, legmarkets), contract, legmarkets);
        }
        /// <summary>
        /// Copies the spread contract's identity as a synthetic outright, takes pricing fields from
        /// a single chosen leg, takes each date as the earliest across the legs, then applies any
        /// configured pricing overrides.
        /// </summary>
        public static MsgMarketDetails CreateMarketDetails(string marketid, SpreaderContract contract, LegMarket[] legmarkets) {
            MsgMarketDetails market = new MsgMarketDetails();
            StringBuilder legMarkets = new StringBuilder();

            // spreader market mMarketDetails.
            market.MarketID      = marketid;

            market.ExchangeID    = contract.ExchangeID;
            market.ContractID    = contract.ContractID;
            market.ContractType  = ContractType.Synthetic;
            market.MarketRef     = "";
            market.Disabled      = !contract.Enabled;
            market.OrderTypes    = (int) (OrderType.Limit | OrderType.Market);
            market.StrategyType  = StrategyType.Outright;
            market.Details       = "";
            bool sameexpiry    = true;

            // The configured leg number is 1-based; a number past the last leg falls back to the
            // first, so with two leg markets a setting of 3 gives index 2, which is reset to 0.
            int tradedatumleg = contract.SpreadDefinition.QuotationPricingParameters.Leg - 1;
            if (tradedatumleg >= legmarkets.Length) {
                tradedatumleg = 0;
            }

            // The dates start from the first leg, and the loop lowers them for each later leg.
            market.ExpiryDate           = legmarkets[0].Market.ExpiryDate;
            market.LastTradingDate      = legmarkets[0].Market.LastTradingDate;
            market.DelistDate           = legmarkets[0].Market.DelistDate;
            market.ExchangeDelistDate   = legmarkets[0].Market.ExchangeDelistDate;
            for (int i = 0; i < legmarkets.Length; i++) {
                LegMarket legmarket = legmarkets[i];
                // Each leg's ratio is the integer value of its LegSide times its TradeRatio.
                market.Legs.Add(i, legmarket.Market.MarketID, (int) legmarket.LegDefinition.LegSide * legmarket.LegDefinition.TradeRatio, legmarket.Market.MarketRef, "", null, 0);
                if (i == tradedatumleg) {
                    market.MinPriceIncrement   = legmarket.Market.MinPriceIncrement;
                    market.Decimals            = legmarket.Market.Decimals;
                    market.SetPriceCode(legmarket.Market.PriceCode, legmarket.Market.PriceCode);
                    market.RealDecimals        = legmarket.Market.RealDecimals;
                    market.StrategyRatio       = legmarket.Market.StrategyRatio;
                    // Tick value is point value times minimum increment times the leg multiplier,
                    // with the multiplier forced to 1 for Ratio quotation; point value 10,
                    // increment 0.25 and multiplier 2 give 5, or 2.5 under Ratio.
                    decimal tickvalue          = legmarket.Market.PointValue * (decimal) legmarket.Market.MinPriceIncrement * ((contract.SpreadDefinition.QuotationMethod == QuotationMethod.Ratio) ? 1M : legmarket.LegDefinition.LegMultiplier);
                    market.SetTickValue((double) tickvalue, (double) tickvalue);
                    market.VolumeIncrement = legmarket.Market.VolumeIncrement;
                }
                if (i + 1 < legmarkets.Length) {
                    // Stays true only if every adjacent pair of legs shares an expiry, which means
                    // all legs share it.
                    sameexpiry &= legmarket.Market.ExpiryDate == legmarkets[i + 1].Market.ExpiryDate;
                }

                if (i > 0) {
                    market.ExpiryDate = Math.Min(market.ExpiryDate, legmarket.Market.ExpiryDate);
                    market.LastTradingDate = legmarket.Market.LastTradingDate < market.LastTradingDate ? legmarket.Market.LastTradingDate : market.LastTradingDate;
                    market.DelistDate = legmarket.Market.DelistDate < market.DelistDate ? legmarket.Market.DelistDate : market.DelistDate;
                    market.ExchangeDelistDate = legmarket.Market.ExchangeDelistDate < market.ExchangeDelistDate ? legmarket.Market.ExchangeDelistDate : market.ExchangeDelistDate;
                }

                legMarkets.Append(legmarket.Market.MarketID);
                legMarkets.Append(", ");
            }
            // Overrides apply only under the Override method, and each applies only when its value
            // is positive or present; the tick value override passes 0 as its second argument.
            if (contract.SpreadDefinition.QuotationPricingParameters.PricingParametersMethod == PricingParametersMethod.Override) {
                if (contract.SpreadDefinition.QuotationPricingParameters.TickValueOverride.GetValueOrDefault() > 0M){
                    double value = (double) contract.SpreadDefinition.QuotationPricingParameters.TickValueOverride.GetValueOrDefault();
                    market.SetTickValue(value, 0d);
                }
                if (contract.SpreadDefinition.QuotationPricingParameters.MinPriceIncrementOverride.GetValueOrDefault() > 0M) {
                    market.SetMinPriceIncrement(new Price(contract.SpreadDefinition.QuotationPricingParameters.MinPriceIncrementOverride.GetValueOrDefault()));
                }
                if (contract.SpreadDefinition.QuotationPricingParameters.DecimalsOverride != null) {
                    int decimals = decimal.ToInt32(contract.SpreadDefinition.QuotationPricingParameters.DecimalsOverride.Value);
                    market.SetDecimals(decimals);
                }
                if (contract.SpreadDefinition.QuotationPricingParameters.PriceCodeDisabled) {
                    market.SetPriceCode("0", "");
                }
            }
            // One shared expiry gives the contract description plus the first leg's expiry text;
            // otherwise the description lists each leg's contract and expiry joined by " - ".
            if (sameexpiry) {
                market.Description = String.Format("{0} {1}", contract.Display.Description(true), legmarkets[0].Market.Display.ShortDescription(false));
            } else {
                List<string> legdescs = new List<string>();
                for (int i = 0; i < legmarkets.Length; i++) {
                    LegMarket legmarket = legmarkets[i];
                    legdescs.Add(String.Format("{0} {1}", legmarket.Market.Contract.ContractID, legmarket.Market.Display.ShortDescription(false)));
                }

                market.Description   = String.Join(" - ", legdescs.ToArray());
            }
            market.VTT               = "";
            market.Changed           = false;

            Tracing.InfoTrace("MarketBuilder.CreateMarketDetails(), [{0}], Creating new spreader market from Leg [{1}] - Legs: {2} - PointValue [{3}] MinPriceIncrement [{4}] Decimals [{5}] Expiry [{6}] LastTrade [{7}] Delist [{8}]", contract.ContractID, (tradedatumleg + 1).ToString(), legMarkets.ToString().Trim().Trim(new char[]{','}), market.PointValue, market.MinPriceIncrement, market.Decimals, market.ExpiryDate.ToString(), market.LastTradingDate.ToString(), market.DelistDate.ToString());

            return market;
        }
        /// <summary>
        /// Produces exchange_contract_leg1_leg2..., so the same markets in a different leg order
        /// give a different ID.
        /// </summary>
        public static string CreateSpreaderMarketID(SpreaderContract contract, LegMarket[] legmarkets) {
            StringBuilder sb = new StringBuilder();

            sb.Append(contract.ExchangeID);
            sb.Append('_');
            sb.Append(contract.ContractID);
            foreach (LegMarket legmarket in legmarkets) {
                sb.Append('_');
                sb.Append(legmarket.Market.MarketID);
            }

            return sb.ToString();
        }

    }
}
