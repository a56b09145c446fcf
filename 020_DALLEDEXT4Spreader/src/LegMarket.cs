/*
 * Immutable pair of a spread leg definition and a Market. The constructor stores both references
 * unchecked, and the properties only read them.
 */
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader
{
    public class LegMarket
    {
        private readonly SpreadLegDefinition mLegDefinition;
        private readonly Market mMarket;
        public SpreadLegDefinition LegDefinition { get { return mLegDefinition; } }
        public Market Market { get { return mMarket; } }
        public LegMarket(SpreadLegDefinition legdef, Market market)
        {
            mLegDefinition = legdef;
            mMarket = market;
        }
    }
}
