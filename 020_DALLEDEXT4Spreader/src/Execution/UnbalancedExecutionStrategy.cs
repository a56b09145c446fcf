/*
 * Builds an execution plan that re-balances a spread position. For each leg whose fills leave a
 * positive unbalanced quantity, it starts at the leg's current best bid or offer and steps the
 * price one tick at a time. It keeps the last price at which hitting that quantity still lets the
 * spread's implied price meet the order price. Fills supplies the unbalanced quantities and each
 * leg's existing fill quotes, and Market.PriceCalc turns per-leg quotes into a spread price.
 * IsTriggerPrice decides whether that spread price is acceptable. The result holds one quote
 * ladder per leg, empty where nothing is placed.
 */
using System;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.T4Spreader.Quoting;

namespace DALLEDEX.T4Spreader.Execution
{
	internal class UnbalancedExecutionStrategy : ExecutionStrategy
	{
		public UnbalancedExecutionStrategy(SpreaderMarket market, BuySell orderside, Price? orderPrice, int orderqty, FillCalc fills)
			: base(market, orderside, orderPrice, orderqty, fills)
		{ }

		public UnbalancedExecutionStrategy(SpreaderMarket market, SpreaderOrder order, FillCalc fills)
			: base(market, order, fills)
		{ }

		/// <summary>
		/// Returns an array of exactly legCount entries, indexed like Market.LegMarkets. A
		/// caller-supplied log is appended to; otherwise a fresh one is created for this market.
		/// </summary>
		public override PriceQuotes[] GetExecutionPlan(ExecutionPlanLog log = null)
		{
			if (log == null)
			{
				log = new ExecutionPlanLog(Market);
			}
			log.Append("Unbalanced Strategy");
			int legCount = Market.SpreadDefinition.Legs.Count;

			int[] unbalancedQuantities = Fills.GetUnbalancedQtys();

			if (Tracing.TraceStrategyBalanceData)
			{
				string unbalancedQtysText = "";

				foreach (int q in unbalancedQuantities)
				{
					unbalancedQtysText += (q.ToString() + " ");
				}

				Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] Unbalanced Qtys [" + unbalancedQtysText.Trim() + "]");
			}

			PriceQuotes[] orderHitPriceLadderQuotesByLeg = new PriceQuotes[legCount];

			// Every leg gets a ladder on its hitting side, the side Util.OpposingSide derives from
			// the leg side and the order side. Legs that are balanced, or that have no entry in
			// unbalancedQuantities, still return an empty ladder rather than null.
			for (int leg_idx = 0; leg_idx < legCount; leg_idx++)
			{
				BuySell legOrderHittingSide;
				legOrderHittingSide = Util.OpposingSide(Market.LegMarkets[leg_idx].LegDefinition.LegSide, OrderSide);

				orderHitPriceLadderQuotesByLeg[leg_idx] = new PriceQuotes(Market, legOrderHittingSide);

				if (leg_idx < unbalancedQuantities.Length && unbalancedQuantities[leg_idx] > 0)
				{
					LegMarket legMarket = Market.LegMarkets[leg_idx];
					MarketDepth legMarketDepth = legMarket.Market.GetDepth();
					// This scratch matrix is rebuilt for each unbalanced leg, and every leg in it
					// starts with only its existing fills. The test quote of one leg therefore
					// never enters the pricing of another leg.
					PriceQuotes[] legQuotes = new PriceQuotes[legCount];

					for (int i = 0; i < legCount; i++)
					{
						BuySell buySell;
						buySell = Util.OpposingSide(Market.LegMarkets[i].LegDefinition.LegSide, OrderSide);

						legQuotes[i] = new PriceQuotes(Market, buySell);
						// copy the fill quotes into the temp matrix
						legQuotes[i].Add(Fills[i]);
					}

					Price? currentTestPrice = null;
					Price? testPrice = null;

					// The search starts at the touch price the leg order would hit: best offer
					// when buying, best bid when selling. The implied-inclusive book is used only
					// when the spread asks for implied prices and the leg market supports that
					// order type. If neither side branch sets a price, the loop below is skipped
					// and the leg gets no quote.
					if (Market.SpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices && legMarket.Market.IsOrderTypeSupported(OrderType.LimitWithImplied))
					{
						if (legOrderHittingSide == BuySell.Buy)
						{
							testPrice = legMarketDepth.BestOfferWithImplied.Price;
						}
						else if (legOrderHittingSide == BuySell.Sell)
						{
							testPrice = legMarketDepth.BestBidWithImplied.Price;
						}
					}
					else
					{
						if (legOrderHittingSide == BuySell.Buy)
						{
							testPrice = legMarketDepth.BestOffer.Price;
						}
						else if (legOrderHittingSide == BuySell.Sell)
						{
							testPrice = legMarketDepth.BestBid.Price;
						}
					}

					if (Tracing.TraceStrategyBalanceData)
					{
						Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] LegMarket [" + legMarket.Market.MarketID + "] BestOffer [" + legMarketDepth.BestOffer.Volume + "@" + legMarketDepth.BestOffer.Price + "] BestOfferWithImplied [" + legMarketDepth.BestOfferWithImplied.Volume + "@" + legMarketDepth.BestOfferWithImplied.Price + "] BestBid [ " + legMarketDepth.BestBid.Volume + "@" + legMarketDepth.BestBid.Price + "] BestBidWithImplied [ " + legMarketDepth.BestBidWithImplied.Volume + "@" + legMarketDepth.BestBidWithImplied.Price + "]");
					}

					Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] LegMarket [" + legMarket.Market.MarketID + "] BestOffer [" + legMarketDepth.BestOffer.Volume + "@" + legMarketDepth.BestOffer.Price + "] BestOfferWithImplied [" + legMarketDepth.BestOfferWithImplied.Volume + "@" + legMarketDepth.BestOfferWithImplied.Price + "] BestBid [ " + legMarketDepth.BestBid.Volume + "@" + legMarketDepth.BestBid.Price + "] BestBidWithImplied [ " + legMarketDepth.BestBidWithImplied.Volume + "@" + legMarketDepth.BestBidWithImplied.Price + "]");
					// look for the best leg offer that will trigger the spread order to hit the specified spread trigger price

					Price? lastValidTestPrice = null;
					Price? triggeredPrice = null;
					int trigger_test_price_direction = 1;

					// step through the leg test prices
					int iterations = 0;

					// The pre-increment caps the search at 999 passes. Each pass prices the spread
					// with the current test price. While the result triggers, the price is
					// remembered and moved one increment; the first failing price ends the search,
					// so lastValidTestPrice is the last price that passed.
					while (testPrice != null && ++iterations < 1000)
					{
						// apply slop
						Price? testPriceWithSlopOnAggressor = testPrice.Value.AddIncrements(legMarket.Market, -1 * ((int)legOrderHittingSide * Market.LegMarkets[leg_idx].LegDefinition.SlopTicks));

						// apply payup
						if (Market.LegMarkets[leg_idx].LegDefinition.PayupTicks > 0)
						{
							testPriceWithSlopOnAggressor = testPriceWithSlopOnAggressor.Value.AddIncrements(legMarket.Market, -1 * ((int)legOrderHittingSide * Market.LegMarkets[leg_idx].LegDefinition.PayupTicks));
						}

						PriceQuotes legOrderitems = new PriceQuotes(Market, legOrderHittingSide);
						// copy the fill quotes into the temp matrix
						legOrderitems.Add(Fills[leg_idx]);
						// add the sizer quote, with the current test price
						legOrderitems.Add(new PriceQuote(Market, testPriceWithSlopOnAggressor, unbalancedQuantities[leg_idx], legOrderHittingSide));
						// This replaces the leg's entry on every pass, so only the current test
						// quantity and price sit beside the fills.
						legQuotes[leg_idx] = legOrderitems;

						// call the pricer and measure
						IPriceCalc pricer = Market.PriceCalc;
						PriceQuote[] legQuotesAsSpreadSide;
						// Each leg collapses to one quote at its average price and total volume.
						// The pricer therefore sees this leg's fills plus the test quantity as a
						// single position per leg.
						legQuotesAsSpreadSide = legQuotesAsSpreadSide = legQuotes.Select(q => new PriceQuote(Market, q.AveragePrice, q.TotalVolume, q.Side)).ToArray();
						currentTestPrice = pricer.ComputeImpliedPrice(OrderSide, legQuotesAsSpreadSide, true);

						if (Tracing.TraceStrategyBalanceData)
						{
							Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] Leg [" + leg_idx + "] LegMarket [" + legMarket.Market.MarketID + "] LegSide [" + legOrderHittingSide + "] LegTestPrice [" + testPrice.Value.ToString() + "] OrderSide [" + OrderSide + "] OrderTicks [" + OrderPrice.Value.ToString() + "] OrderHitPriceTicks [" + currentTestPrice.Value.ToString() + "] Iteration [" + iterations + "]");
						}
						Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] Leg [" + leg_idx + "] LegMarket [" + legMarket.Market.MarketID + "] LegSide [" + legOrderHittingSide + "] LegTestPrice [" + testPrice.Value.ToString() + "] OrderSide [" + OrderSide + "] OrderTicks [" + OrderPrice.Value.ToString() + "] OrderHitPriceTicks [" + currentTestPrice.Value.ToString() + "] Iteration [" + iterations + "]");

						// adjust price
						if (IsTriggerPrice(OrderSide, OrderPrice, currentTestPrice))
						{
							// The first triggering spread price is kept as the reference for every
							// later comparison in this leg's search.
							if (triggeredPrice == null)
							{
								triggeredPrice = currentTestPrice;
							}
							else
							{
								// For a buy order, a later spread price lower than the reference
								// flips the step direction to -1; for a sell order, a higher one
								// does. Example: a buy first triggers at 10 and the next pass
								// gives 9, so later steps go the other way. The direction is never
								// set back to 1 for this leg.
								if (OrderSide == BuySell.Buy)
								{
									if (triggeredPrice.Value > currentTestPrice.Value)
									{
										trigger_test_price_direction = -1;
										Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] Leg [" + leg_idx + "] LegMarket [" + legMarket.Market.MarketID + "] LegSide [" + legOrderHittingSide + "] OrderSide [" + OrderSide + "] - Reversed Testing Direction [" + trigger_test_price_direction.ToString() + "]");
									}
								}
								else
								{
									if (triggeredPrice.Value < currentTestPrice.Value)
									{
										trigger_test_price_direction = -1;
										Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] Leg [" + leg_idx + "] LegMarket [" + legMarket.Market.MarketID + "] LegSide [" + legOrderHittingSide + "] OrderSide [" + OrderSide + "] - Reversed Testing Direction [" + trigger_test_price_direction.ToString() + "]");
									}
								}
							}
							lastValidTestPrice = testPrice;
							// The step is one increment times the hitting side's integer value
							// times the current direction.
							testPrice = testPrice.Value.AddIncrements(legMarket.Market, (int)legOrderHittingSide * trigger_test_price_direction);
						}
						else
						{
							break;
						}
					}

					// Only legs where at least the starting price triggered get a quote, placed at
					// the unadjusted last valid test price for the full unbalanced quantity. If
					// the first test fails, the ladder stays empty.
					if (lastValidTestPrice != null)
					{
						orderHitPriceLadderQuotesByLeg[leg_idx].Add(new PriceQuote(Market, lastValidTestPrice, unbalancedQuantities[leg_idx], legOrderHittingSide));
						Tracing.InfoTrace("UnbalancedExecutionStrategy::GetExecutionPlan - Market [" + Market.MarketID + "] LegMarket [" + Market.LegMarkets[leg_idx].Market.MarketID + "] PriceQuote Added - DisplayPrice [" + Price.ToDisplay(Market, lastValidTestPrice) + "] DecimalPrice [" + lastValidTestPrice.ToString() + " ] VolToBalance [" + unbalancedQuantities[leg_idx].ToString() + "] Side [" + legOrderHittingSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg_idx].WaitForFullVolume.ToString() + "] Slop [" + Market.LegMarkets[leg_idx].LegDefinition.SlopTicks.ToString() + "] Payup [" + Market.LegMarkets[leg_idx].LegDefinition.PayupTicks.ToString() + "]");
					}
				}
			}

			return orderHitPriceLadderQuotesByLeg;
		}
	}
}
