using System;

namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Describes the market state at a particular date and time.
   /// </summary>
   /// <remarks>
   /// Markets usually go throught these states in the order of enumeration during a trading cycle.
   /// Some may go through all states, and others may skip some states.  <see cref="MarketState"/>
   /// </remarks>
    public interface IMarketState
    {
      /// <summary>
      /// Gets the trade date the this state is in effect.
      /// </summary>
      DateTime TradeDate {get;}

      /// <summary>
      /// Gets the time at which this state takes affect.
      /// </summary>
      DateTime Time { get; }

      /// <summary>
      /// Gets the state.
      /// </summary>
      MarketState State { get; }
    }
}
