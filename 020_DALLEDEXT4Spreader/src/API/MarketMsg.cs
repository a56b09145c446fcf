using System;
using DALLEDEX.Messages;

namespace DALLEDEX.T4Spreader.API {
	internal class MarketMsg<T> where T : Message {
		T mMessage;

		/// <summary>
		/// Starts in the same state ClearMessage leaves: no message, MinValue time, sequence zero.
		/// </summary>
		public MarketMsg() {
		}

		public MarketMsg(T msg) {
			Message = msg;
		}

		/// <summary>
		/// Clears a message and set last posted time to min value and last posted 
        /// sequence number to zero.
		/// </summary>
		public void ClearMessage() {
			mMessage = default(T);
			LastPostedTime = DateTime.MinValue;
			LastPostedSeq = 0L;
		}

		public T Message {
			get { return mMessage; }
			set { mMessage = value; }
		}

		public DateTime LastPostedTime { get; set; }
		public long LastPostedSeq { get; set; }
		/// <summary>
		/// ClearMessage leaves this unchanged, so the trade date survives a cleared message.
		/// </summary>
		public DateTime TradeDate { get; set; }
	}
}
