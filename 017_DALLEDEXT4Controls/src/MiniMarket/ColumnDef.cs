/*
 * Immutable pairing of a Market with the ColumnType shown for it, fixed at construction.
 */
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.MiniMarket
{
	internal class ColumnDef
	{
		public readonly Market Market;
        public readonly ColumnType ColumnType;

		public ColumnDef(Market mkt, ColumnType typ)
		{
            Market = mkt;
            ColumnType = typ;
		}
	}
}
