/*
 * Orders TPO values by TradeDate, then by Time, then by Price, with null sorting before any TPO.
 * TPOCollection uses it as its default ordering.
 */
using System;
using System.Collections;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.MarketProfile.Scales;


namespace DALLEDEX.T4Chart.MarketProfile.Collections
{
	internal sealed class TPOComparer : IComparer
	{
		/// <summary>
		/// Shared instance behind the static CompareTPOs helper.
		/// </summary>
		public static readonly TPOComparer instance = new TPOComparer();

		public static int CompareTPOs(TPO tpox, TPO tpoy)
		{
			return instance.Compare(tpox, tpoy);
		}
		
		public int Compare (TPO tpox, TPO tpoy)
		{
			int ret = 0;
			if(tpox != null && tpoy != null)
			{
				ret = tpox.TradeDate.CompareTo(tpoy.TradeDate);
				if(ret == 0)
				{
					ret = tpox.Time.CompareTo(tpoy.Time);
					if(ret == 0)
					{
						return tpox.Price.CompareTo(tpoy.Price);
					}
				}
			}
			else
			{
				if(tpox == null && tpoy == null)
				{
					return 0;
				}
				else if (tpox == null && tpoy != null)
				{
					return -1;
				}
				else if (tpox != null && tpoy == null)
				{
					return 1;
				}

			}
			return ret;
		}
		//compare two TPO's
		public int Compare(object x,object y)
		{
			// The as casts turn non-TPO arguments into null, so they compare like null.
			TPO tpox = x as TPO;
			TPO tpoy = y as TPO;
			return Compare (tpox,tpoy);
		}
	}
}
