/*
 * Holds a mutable snapshot of a spreader order's state: its times, its change and pending-response
 * flags, its status and volumes, its routing names and the order's current prices and sizes. One
 * constructor builds a neutral update. The other starts from an order's latest Update but stamps a
 * fresh time and clears the change flags. SubmitTime and the Current fields start null under both
 * constructors.
 */
using System;

namespace DALLEDEX.T4Spreader.Position
{
    public class SpreaderOrderUpdate
    {
        #region Constructors

        #region No Parameters
        /// <summary>
        /// Text fields start as empty strings rather than null, volumes at zero and enums at None.
        /// </summary>
        public SpreaderOrderUpdate()
        {
            Time = HighResolutionDateTime.Now;
            // Reuses the single clock reading so that Time and ExchangeTime match exactly.
            ExchangeTime = Time;
            Change = Messages.OrderChange.None;
            ResponsePending = Messages.ResponsePending.None;
            Status = DALLEDEX.OrderStatus.None;
            StatusDetail = "";
            WorkingVolume = 0;
            TotalFillVolume = 0;
            ExchangeSvr = "";
            AccountSvr = "";
            UserSvr = "";
            UserName = "";
        } 
        #endregion
        #region One Parameters
        /// <summary>
        /// Status, volumes and routes are copied from order.Update, while time, Change and
        /// ResponsePending start fresh; order and its Update must be non-null.
        /// </summary>
        public SpreaderOrderUpdate(SpreaderOrder order)
        {
            Time = HighResolutionDateTime.Now;
            ExchangeTime = Time;
            Change = Messages.OrderChange.None;
            ResponsePending = Messages.ResponsePending.None;

            Status = order.Update.Status;
            StatusDetail = order.Update.StatusDetail;
            WorkingVolume = order.Update.WorkingVolume;
            TotalFillVolume = order.Update.TotalFillVolume;
            ExchangeSvr = order.Update.ExchangeSvr;
            AccountSvr = order.Update.AccountSvr;
            UserSvr = order.Update.UserSvr;
            UserName = order.Update.UserName;
        }
        #endregion
        #endregion
        #region Properties

        #region From Actual Order Update

        #region Times

        /// <summary>
        /// Nullable because neither constructor sets it.
        /// </summary>
        public DateTime? SubmitTime { get; set; }

        public DateTime Time { get; set; }

        public DateTime ExchangeTime { get; set; }

        #endregion

        #region Change

        public Messages.OrderChange Change { get; set; }

        public Messages.ResponsePending ResponsePending { get; set; }

        #endregion

        #region Status

        public DALLEDEX.OrderStatus Status { get; set; }

        public string StatusDetail { get; set; }

        public int WorkingVolume { get; set; }

        public int TotalFillVolume { get; set; }

        #endregion

        #region Routes

        public string ExchangeSvr { get; set; }

        public string AccountSvr { get; set; }

        public string UserSvr { get; set; }

        public string UserName { get; set; }

        #endregion

        #endregion
        #region Current Order Defintion

        /// <summary>
        /// Null in these fields means no current value has been assigned.
        /// </summary>
        public Price? CurrentLimitPrice { get; set; }

        public Price? CurrentStopPrice { get; set; }

        public int? CurrentVolume { get; set; }

        public int? CurrentMaxShow { get; set; }

        #endregion

        #endregion
    }
}
