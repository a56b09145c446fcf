/*
 * Tracks a set of market loaders until each one has either produced a market or failed, handing
 * every loaded market to the owning MiniMarket and raising MarketLoadComplete when no loader is
 * left pending. Loaders that are already complete are handled in the constructor; the rest are
 * subscribed to and finish through the event handlers, which route to AddMarket or FailMarket.
 * Both paths unsubscribe the loader and remove it from the pending list. CancelLoad detaches every
 * pending loader and drops the MiniMarket reference, so markets that load afterwards are not
 * added.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.MiniMarket
{
    public class MarketLoaderManager
    {
        private MiniMarket mMiniMarket;
        private List<MarketLoader> mMarketLoaders = new List<MarketLoader>();
        /// <summary>
        /// Orders markets by the position of their IDs in the loader array passed in, not by the
        /// order in which they load.
        /// </summary>
        private MarketSorter mMarketSorter;

        public event EventHandler MarketLoadComplete;

        //CONSTRUCTOR
        public MarketLoaderManager(MiniMarket minimarket, MarketLoader[] mktloaders)
        {
            mMiniMarket = minimarket;
            lock (mktloaders.SyncRoot)
            {
                mMarketLoaders.AddRange(mktloaders);

                ArrayList list = new ArrayList();
                foreach (MarketLoader mktloader in mktloaders)
                    list.Add(mktloader.MarketID);
                mMarketSorter = new MarketSorter((string[])list.ToArray(typeof(string)));

                // When every loader is already complete, the pending count reaches zero in this
                // loop and MarketLoadComplete is raised before the constructor returns. With an
                // empty array it is not raised at all.
                foreach (MarketLoader mktloader in mktloaders)
                {
                    if (mktloader.Complete)
                    {
                        if (mktloader.Market != null)
                            AddMarket(mktloader);
                        else
                            FailMarket(mktloader);
                    }
                    else
                    {
                        mktloader.MarketLoaded += new MarketLoader.MarketLoadedEventHandler(mktloader_MarketLoaded);
                        mktloader.MarketLoadFailed += new MarketLoader.MarketLoadFailedEventHandler(mktloader_MarketLoadFailed);
                    }
                }
            }
        }

        public IComparer<DALLEDEX.APIPlus.Market> MarketSorter { get { return mMarketSorter; } }
        public int MarketsRemaining { get { lock (mMarketLoaders) return mMarketLoaders.Count; } }

        /// <summary>
        /// This method can be called to cancel pending market loading. NOTE: This must be called to prevent memory leaks
        /// if the parent MiniMarket is being shutdown before all markets are loaded!
        /// </summary>
        public void CancelLoad()
        {
            // Afterwards MarketsRemaining is 0, and MarketLoadComplete is not raised for the
            // cancelled loaders.
            mMiniMarket = null;
            lock (mMarketLoaders)
            {
                foreach (MarketLoader mktloader in mMarketLoaders)
                {
                    mktloader.MarketLoaded -= new MarketLoader.MarketLoadedEventHandler(mktloader_MarketLoaded);
                    mktloader.MarketLoadFailed -= new MarketLoader.MarketLoadFailedEventHandler(mktloader_MarketLoadFailed);
                }
                mMarketLoaders.Clear();
            }
        }

        private void AddMarket(MarketLoader marketloader)
        {
            // Removing a newly made delegate works because delegates with the same target and
            // method compare equal; for a loader handled in the constructor these removals do
            // nothing.
            marketloader.MarketLoaded -= new MarketLoader.MarketLoadedEventHandler(mktloader_MarketLoaded);
            marketloader.MarketLoadFailed -= new MarketLoader.MarketLoadFailedEventHandler(mktloader_MarketLoadFailed);

            lock (mMarketLoaders)
            { mMarketLoaders.Remove(marketloader); }

            if (mMiniMarket != null)
                mMiniMarket.AddMarket(marketloader.Market);

            // The event fires when removing this loader leaves the count at zero, whether the last
            // loader loaded or failed.
            if (mMarketLoaders.Count == 0)
                OnMarketLoadComplete();
        }

        private void FailMarket(MarketLoader marketloader)
        {
            marketloader.MarketLoaded -= new MarketLoader.MarketLoadedEventHandler(mktloader_MarketLoaded);
            marketloader.MarketLoadFailed -= new MarketLoader.MarketLoadFailedEventHandler(mktloader_MarketLoadFailed);

            lock (mMarketLoaders)
                mMarketLoaders.Remove(marketloader);

            Tracing.ErrorTrace("MarketLoaderManager.FailMarket(), Failed to load market. MarketID: {0}", marketloader.MarketID);
            if (mMarketLoaders.Count == 0)
                OnMarketLoadComplete();
        }

        private void OnMarketLoadComplete()
        {
            if (MarketLoadComplete != null)
                MarketLoadComplete(this, new EventArgs());
        }

        private void mktloader_MarketLoaded(MarketLoader poMarketLoader)
        {
            AddMarket(poMarketLoader);
        }

        private void mktloader_MarketLoadFailed(MarketLoader poMarketLoader)
        {
            FailMarket(poMarketLoader);
        }
    }
}
