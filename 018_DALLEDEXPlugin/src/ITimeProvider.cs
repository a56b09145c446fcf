using System;
using System.Linq;

namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Provides access to a session-adjusted universal time in the context of a market.
   /// </summary>
   /// <remarks>
   /// The Time provider is useful if you want to plot data based upon passing market data
   /// in real-time that would normally not create update events.  The intent is to disseminate
   /// time events that you can use to fill out a time-based data source independently
   /// from the normal quote event streaming.  For example, if the market has a bid quote of
   /// 95-00 and it stops streaming quote events, regardless of whether the price does not
   /// change, the Time Provider event will allow you to create a line that has an updated
   /// timestamp that would otherwise freeze at the last recorded quote event.
   /// </remarks>
   public interface ITimeProvider
   {
      /// <summary>
      /// Gets the latest time event from the ITimeProvider.
      /// </summary>
      DateTime SystemTime { get; }
   }
}
