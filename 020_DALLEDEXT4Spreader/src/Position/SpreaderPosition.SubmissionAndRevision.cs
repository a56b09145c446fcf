#region Using directives.
// ----------------------------------------------------------------------------
using System;
using System.Collections.Generic;

using DALLEDEX;
using DALLEDEX.T4Spreader.Execution;
using DALLEDEX.T4Spreader.Execution.Report;

using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
#endregion

namespace DALLEDEX.T4Spreader.Position
{
	/// <summary>
	/// Builds revision and pull messages for the spreader orders of one position, grouped per
	/// executing login, and passes each accepted order to the spreader host.
	/// </summary>
	public class SpreaderPositionRevision : PositionRevision
    {
		/// <summary>
		/// Maximum orders per message; once a message holds this many, a new one is started for the
		/// same login.
		/// </summary>
		private const int MAX_BATCH_ORDERS = 16;

		public SpreaderPositionRevision(Host host, SpreaderPosition position)
            : base(host, position)
        {
        }

        public override OrderSendResult Revise()
        {
			Tracing.InfoTrace("SpreaderPositionRevision.Revise()");

			OrderSendResult result = OrderSendResult.Success;
			// All work runs under the host write lock. The finally block releases it even when an
			// exception turns the result into FailureHost.
			Host.EnterWriteLock("SpreaderPositionRevision.Revise()");

			try
			{
				// Orders being revised
				OrderList.UpdateList lstRevOrders = new OrderList.UpdateList(Position.Account, Position.Market);

				Dictionary<string, MsgOrderRevision2> msgdict = new Dictionary<string, MsgOrderRevision2>();

				List<MsgOrderRevision2> msgBatchList = new List<MsgOrderRevision2>();

				for (int iReviseOrder = 0; iReviseOrder < this.Count; iReviseOrder++)
				{
					var revise = this[iReviseOrder];
					revise.User = this.Host.UserData.MasterUser;
					SpreaderOrder spred = revise.Order as SpreaderOrder;
					// Items whose order is not a SpreaderOrder are skipped without error and get
					// no message.
					if (spred == null)
					{
						continue;
					}

					string loginID = spred.ExecutingLoginID;
					MsgOrderRevision2 msg_rev = null;

					// Example: 20 revisions for one login and 3 for another give messages of 16
					// and 4 for the first and one of 3 for the second. A full message is dropped
					// from the lookup but stays in msgBatchList.
					if (msgdict.TryGetValue(loginID, out msg_rev))
					{
						//+++ Checks sizing of the package
						if (msg_rev.Count >= MAX_BATCH_ORDERS)
						{
							msg_rev = null;
							msgdict.Remove(loginID);
						}
					}

					// The message is created before CreateRevise runs, so a login whose revisions
					// are all rejected still gets an empty message.
					if (msg_rev == null)
					{
						msg_rev = new MsgOrderRevision2();
						msg_rev.AccountID = Position.Account.AccountID;
						msg_rev.MarketID = Position.Market.MarketID;
						msg_rev.ExchangeID = Position.Market.Exchange.ExchangeID;
						msg_rev.AppType = ApplicationType.T4Spreader;
						msg_rev.ATSRegulatoryID = Convert.ToInt32(ATSRegulatoryIDType.NonAtsExchange).ToString(); ;
						msg_rev.Time = HighResolutionDateTime.Now;
						msgBatchList.Add(msg_rev);
						msgdict[loginID] = msg_rev;
					}


					// Only orders whose CreateRevise returns true join the message and the update
					// list.
					if (spred.CreateRevise(revise))
					{
						spred.AddRevisionOrder(msg_rev);
						lstRevOrders.Add(spred);
					}
				}


				// The position is updated with all revised orders before any of them is passed to
				// the host.
				Position.UpdateOrders(lstRevOrders);

				foreach (SpreaderOrder order in lstRevOrders)
				{
					Spreader.SpreaderHost.ReviseOrder(order);
				}

			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderPositionRevision.Revise(), Error: {0}", ex);
				result = OrderSendResult.FailureHost;
			}
			finally
			{
				Host.ExitLock("SpreaderPositionRevision.Revise()");
			}
			return result;
        }

        /// <summary>
        /// Follows the same per-login batching, locking and update-then-host order as Revise, using
        /// pull messages and CreatePull.
        /// </summary>
        public override OrderSendResult Pull()
        {
			Tracing.InfoTrace("SpreaderPositionRevision.Pull()");

            OrderSendResult result = OrderSendResult.Success;
			Host.EnterWriteLock("SpreaderPositionRevision.Pull()");

			try
			{
				// Orders being pulled
				OrderList.UpdateList lstPulledOrders = new OrderList.UpdateList(Position.Account, Position.Market);

				Dictionary<string, MsgOrderPull2> msgdict = new Dictionary<string, MsgOrderPull2>();

				List<MsgOrderPull2> msgBatchList = new List<MsgOrderPull2>();

				for (int iPullOrder = 0; iPullOrder < this.Count; iPullOrder++)
				{
					var revise = this[iPullOrder];
					revise.User = this.Host.UserData.MasterUser;
					SpreaderOrder spred = revise.Order as SpreaderOrder;
					if (spred != null)
					{

						string loginID = spred.ExecutingLoginID;
						MsgOrderPull2 msg_pull = null;

						if (msgdict.TryGetValue(loginID, out msg_pull))
						{
							//+++ Checks sizing of the package
							if (msg_pull.Count >= MAX_BATCH_ORDERS)
							{
								msg_pull = null;
								msgdict.Remove(loginID);
							}
						}

						if (msg_pull == null)
						{
							msg_pull = new MsgOrderPull2();
							msg_pull.AccountID = Position.Account.AccountID;
							msg_pull.MarketID = Position.Market.MarketID;
							msg_pull.ExchangeID = Position.Market.Exchange.ExchangeID;
							msg_pull.AppType = ApplicationType.T4Spreader;
							msg_pull.ATSRegulatoryID = Convert.ToInt32(ATSRegulatoryIDType.NonAtsExchange).ToString(); ;
							msg_pull.Time = HighResolutionDateTime.Now;
							msgBatchList.Add(msg_pull);
							msgdict[loginID] = msg_pull;
						}


						if (spred.CreatePull(revise))
						{
							spred.AddPullOrder(msg_pull);
							lstPulledOrders.Add(spred);
						}
					}
				}

				Position.UpdateOrders(lstPulledOrders);

				foreach (SpreaderOrder order in lstPulledOrders)
				{
					Spreader.SpreaderHost.PullOrder(order);
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderPositionRevision.Pull(), Error: {0}", ex);
				result = OrderSendResult.FailureHost;
			}
			finally
			{
				Host.ExitLock("SpreaderPositionRevision.Pull()");
			}
            return result;
        }

		[Obsolete("This method is no longer suppported.", false)]
        public override OrderSendResult StatusRequest()
        {
			Tracing.InfoTrace("SpreaderPositionRevision.StatusRequest()");
			OrderSendResult result = OrderSendResult.Success;

			Host.EnterWriteLock("SpreaderPositionRevision.StatusRequest()");

			try
			{
				Tracing.ErrorTrace("SpreaderPositionRevision.StatusRequest(), NOT IMPLEMENTED");
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderPositionRevision.StatusRequest(), Error: {0}", ex);
			}
			finally
			{
				Host.ExitLock("SpreaderPositionRevision.StatusRequest()");
			}

            return result;
        }
    }

    public class SpreaderPositionSubmission : PositionSubmission
    {
		private const int MAX_BATCH_ORDERS = 16;

		public SpreaderPositionSubmission(Host host, SpreaderPosition position)
            : base(host, position)
        {
        }

		public override OrderSendResult Submit()
        {
			Tracing.InfoTrace("SpreaderPositionSubmission.Submit()");

            OrderSendResult result = OrderSendResult.Success;
			Host.EnterWriteLock("SpreaderPositionSubmission.Sumbit()");

			try
			{
				// Linked submissions must fit in one message, because each message below gets its
				// own OrdersLinked value. A larger linked batch throws before any order is built
				// and is reported as FailureHost.
				if (this.OrderLink != OrderLink.None && this.Count > MAX_BATCH_ORDERS)
				{
					throw new Exception(String.Format("SpreaderPositionSubmission.Submit(), Batch size cannot be > {0} if OrderLink <> None", MAX_BATCH_ORDERS));
				}


				// Orders being submitted
				OrderList.UpdateList lstSubOrders = new OrderList.UpdateList(Position.Account, Position.Market);

				List<MsgOrderSubmission2> lstMsgSub = new List<DALLEDEX.Messages.MsgOrderSubmission2>();

                // Unlike revisions, submissions are not grouped by login. Orders fill one message
                // at a time, and a new message starts every 16 orders, so 40 orders give messages
                // of 16, 16 and 8.
                MsgOrderSubmission2 msg = null;
				for (int iSubmitOrder = 0; iSubmitOrder < this.Count; iSubmitOrder++)
				{
					var add = this[iSubmitOrder];
					add.User = this.Host.UserData.MasterUser;

					if (msg != null && msg.Count >= MAX_BATCH_ORDERS)
					{
						msg = null;
					}

					if (msg == null)
					{
						msg = new DALLEDEX.Messages.MsgOrderSubmission2();
						msg.AccountID = Position.Account.AccountID;
						msg.MarketID = Position.Market.MarketID;
						msg.ExchangeID = Position.Market.Exchange.ExchangeID;
						msg.Time = HighResolutionDateTime.Now;
						msg.OrderLink = base.OrderLink;
						// A new value per message means orders in different messages never share a
						// link value.
						msg.OrdersLinked = Guid.NewGuid().ToString();
						msg.OrderSource = this.OrderSource;
						msg.OrderSourceMethod = this.OrderSourceMethod;
						msg.UserName = base.Host.UserData.Username;
						msg.AppType = this.AppType;
						msg.ATSRegulatoryID = this.ATSRegulatoryID;
						lstMsgSub.Add(msg);
					}

					// Each submission gets a new SpreaderOrder, which CreateSubmit fills from the
					// request. The order is then attached to the current message as Working.
					SpreaderOrder order = new SpreaderOrder(base.Host, Position.Account, Position.Market, null);
					order.CreateSubmit(add, OrderSource, OrderSourceMethod, AppType, ATSRegulatoryID);
					lstSubOrders.Add(order);
					order.AddSubmissionOrder(msg, ActivationType.Working);
				}

				// Orders are added to the position as a group before any is recorded in
				// moSubmittedOrders and worked through the host.
				Position.AddOrders(lstSubOrders);

				foreach (SpreaderOrder order in lstSubOrders)
				{
					moSubmittedOrders.Add(order);

					Spreader.SpreaderHost.WorkOrder(order);
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderPositionSubmission.Submit(), Error: {0}", ex);
				result = OrderSendResult.FailureHost;
			}
			finally
			{
				Host.ExitLock("SpreaderPositionSubmission.Sumbit()");
			}

			return result;
        }
    }
}
