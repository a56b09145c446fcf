/*
 * Tracks strategy orders in two ConcurrentDictionary maps keyed by the order's UniqueID: one for
 * orders being worked, each wrapped in a SpreaderWorkingOrder, and one for orders that have fills.
 * ReviseOrder and PullOrder reach a working order only through the first map, so an order must
 * have gone through WorkOrder first, and FinishOrder drops it again. Messages go to
 * SendAPIMessages either at once on the caller's thread or, for an asynchronous post, through a
 * queue that one background thread drains. Dispose halts the working orders and closes that queue.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Execution;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader
{
    /// <summary>
    /// The spreader host set as Host.SpreaderHost before Spreader.InitializeSpreader: it makes the
    /// positions of strategy markets, keeps the strategy orders being worked and those filled,
    /// hands each strategy order to a SpreaderWorkingOrder that legs it into the real markets,
    /// and posts the spreader's own messages (depth, trades, order updates, notifications) into
    /// the Host as if they came from the server.
    /// </summary>
    public class SpreaderHost : APIPlus.SpreaderHost
    {
        private readonly Host moHost;
        private readonly ConcurrentDictionary<string, SpreaderWorkingOrder> mdWorkingOrders = new ConcurrentDictionary<string, SpreaderWorkingOrder>();
        private readonly ConcurrentDictionary<string, SpreaderOrder> mdFilledOrders = new ConcurrentDictionary<string, SpreaderOrder>();
        /// <summary>
        /// Each item is one batch handed to SendAPIMessages in a single call; only the asynchronous
        /// PostMessage path adds to it.
        /// </summary>
        private readonly BlockingCollection<Message[]> moPostQueue = new BlockingCollection<Message[]>();
        private readonly Thread moPostThread;
        private bool mbDisposed;

        public SpreaderHost(Host poHost)
        {
            moHost = poHost;
            // A background thread does not keep the process alive, so batches still queued when
            // the process ends may never be sent.
            moPostThread = new Thread(PostThread) { IsBackground = true, Name = "SpreaderHost.Post" };
            moPostThread.Start();
        }

        public Host Host()
        {
            return moHost;
        }

        #region Positions and orders

        public override APIPlus.Position CreatePosition(Host poHost, Account poAccount, Market poMarket)
        {
            SpreaderMarket loMarket = poMarket as SpreaderMarket;
            if (loMarket == null)
            {
                // Any market that is not a SpreaderMarket, including null, yields no position, and
                // the caller receives null.
                Tracing.ErrorTrace("SpreaderHost.CreatePosition(), Market [{0}] is not a Custom Strategies market.", poMarket == null ? "<null>" : poMarket.MarketID);
                return null;
            }
            return new SpreaderPosition(poHost, poAccount, loMarket);
        }

        /// <summary>Starts working a new strategy order through its leg markets.</summary>
        internal void WorkOrder(SpreaderOrder poOrder)
        {
            SpreaderWorkingOrder loWorkingOrder = new SpreaderWorkingOrder(poOrder);
            // The entry is added before WorkOrder runs. A second order with the same UniqueID is
            // refused and logged, and the first one keeps working.
            if (!mdWorkingOrders.TryAdd(poOrder.UniqueID, loWorkingOrder))
            {
                Tracing.ErrorTrace("SpreaderHost.WorkOrder(), [{0}], The order is already working.", poOrder.UniqueID);
                return;
            }
            try
            {
                loWorkingOrder.WorkOrder();
            }
            catch (Exception ex)
            {
                // On failure the entry is removed again, so later ReviseOrder or PullOrder calls
                // for this order only trace that it is not working.
                Tracing.ErrorTrace("SpreaderHost.WorkOrder(), [{0}], Error: {1}", poOrder.UniqueID, ex);
                SpreaderWorkingOrder loRemoved;
                mdWorkingOrders.TryRemove(poOrder.UniqueID, out loRemoved);
            }
        }

        internal void ReviseOrder(SpreaderOrder poOrder)
        {
            SpreaderWorkingOrder loWorkingOrder;
            if (mdWorkingOrders.TryGetValue(poOrder.UniqueID, out loWorkingOrder))
                loWorkingOrder.ReviseOrder();
            else
                Tracing.ErrorTrace("SpreaderHost.ReviseOrder(), [{0}], The order is not working.", poOrder.UniqueID);
        }

        internal void PullOrder(SpreaderOrder poOrder)
        {
            SpreaderWorkingOrder loWorkingOrder;
            if (mdWorkingOrders.TryGetValue(poOrder.UniqueID, out loWorkingOrder))
                loWorkingOrder.PullOrder();
            else
                Tracing.ErrorTrace("SpreaderHost.PullOrder(), [{0}], The order is not working.", poOrder.UniqueID);
        }

        /// <summary>Records a strategy order that has (new) fills.</summary>
        internal void AddOrder(SpreaderOrder poOrder)
        {
            // The indexer adds or overwrites, so repeated fill reports keep one entry per
            // UniqueID, holding the latest object.
            mdFilledOrders[poOrder.UniqueID] = poOrder;
        }

        /// <summary>Forgets a strategy order whose fills were all busted.</summary>
        internal void RemoveOrder(SpreaderOrder poOrder)
        {
            SpreaderOrder loRemoved;
            mdFilledOrders.TryRemove(poOrder.UniqueID, out loRemoved);
        }

        /// <summary>
        /// The strategy order is complete (its working order has already unsubscribed its legs):
        /// it is no longer worked.
        /// </summary>
        internal void FinishOrder(SpreaderOrder poOrder)
        {
            SpreaderWorkingOrder loRemoved;
            mdWorkingOrders.TryRemove(poOrder.UniqueID, out loRemoved);
        }

        /// <summary>
        /// Returns the live dictionary rather than a copy, so a caller that adds or removes entries
        /// changes which orders this host revises, pulls and halts.
        /// </summary>
        internal ConcurrentDictionary<string, SpreaderWorkingOrder> WorkingOrders()
        {
            return mdWorkingOrders;
        }

        public ConcurrentDictionary<string, SpreaderOrder> FilledOrders()
        {
            return mdFilledOrders;
        }

        /// <summary>True when a strategy order of the strategy is being worked.</summary>
        public bool ContractWorkingOrders(string psSyntheticID)
        {
            // Enumerating a ConcurrentDictionary does not throw when other threads change it, so
            // the answer reflects the map at some point during the scan. Orders whose market is
            // not a SpreaderMarket are ignored.
            foreach (KeyValuePair<string, SpreaderWorkingOrder> kvp in mdWorkingOrders)
            {
                SpreaderMarket loMarket = kvp.Value.Order.Market as SpreaderMarket;
                if (loMarket != null && loMarket.SpreadDefinition.SyntheticID == psSyntheticID)
                    return true;
            }
            return false;
        }

        #endregion

        #region Messages

        public void PostMessage(Message poMessage)
        {
            PostMessage(poMessage, MessagePost.Synchronous);
        }

        internal void PostMessage(Message poMessage, MessagePost penPost)
        {
            if (poMessage == null)
                return;
            // Only this overload can queue a message. The public PostMessage(Message) always
            // passes Synchronous, so it sends on the caller's thread, and a null message is
            // dropped in both cases.
            if (penPost == MessagePost.Asynchronous)
                Enqueue(new Message[] { poMessage });
            else
                SendAPIMessages(new Message[] { poMessage });
        }

        public void PostMessages(IEnumerable<Message> poMessages)
        {
            // The sequence is copied to an array first, so a null or empty sequence sends nothing.
            // Otherwise the whole batch goes out synchronously in one call.
            Message[] loMessages = poMessages == null ? null : new List<Message>(poMessages).ToArray();
            if (loMessages != null && loMessages.Length > 0)
                SendAPIMessages(loMessages);
        }

        private void Enqueue(Message[] poMessages)
        {
            try
            {
                // After Dispose, CompleteAdding makes Add throw InvalidOperationException. The
                // flag skips most such calls, and the catch covers a call that races with Dispose.
                if (!mbDisposed)
                    moPostQueue.Add(poMessages);
            }
            catch (InvalidOperationException)
            {
                // Disposed meanwhile: the messages are no longer wanted.
            }
        }

        private void PostThread()
        {
            try
            {
                // GetConsumingEnumerable blocks while the queue is empty and ends only after
                // CompleteAdding, once every queued batch has been sent. Batches therefore go out
                // one at a time in the order they were queued.
                foreach (Message[] loMessages in moPostQueue.GetConsumingEnumerable())
                    SendAPIMessages(loMessages);
            }
            catch (ObjectDisposedException)
            {
            }
        }

        #endregion

        public override void Dispose()
        {
            if (mbDisposed)
                return;
            mbDisposed = true;
            // Each working order is halted before the map is cleared; a second Dispose returns at
            // once through the flag.
            foreach (KeyValuePair<string, SpreaderWorkingOrder> kvp in mdWorkingOrders)
                kvp.Value.HaltOrder();
            mdWorkingOrders.Clear();
            // The post thread sends the batches already queued and then exits; asynchronous posts
            // made after this point are discarded.
            moPostQueue.CompleteAdding();
        }
    }
}
