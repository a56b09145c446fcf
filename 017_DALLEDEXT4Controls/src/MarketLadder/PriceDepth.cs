using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
	/// <summary>
	/// A two sided price and depth value. Useful for when we need to return a binary tuple.
	/// </summary>
	/// <remarks>Consider replacing with Tuple&lt;,&gt; when/if all our platforms use .Net Framework 4.0</remarks>
	internal class PriceDepth
	{
		#region Fields

		public readonly DepthType Type;
		public readonly Price? Price;
		public readonly int Volume;
		
		#endregion
		#region Constructors
		
		public PriceDepth(DepthType type, Price? price, int volume)
		{
			Type = type;
			Price = price;
			Volume = volume;
		}

		#endregion
		#region Properties

		/// <summary>
		/// A zero volume counts as empty even when a price is present.
		/// </summary>
		public bool IsEmpty => Price == null || Volume == 0;

		#endregion
		#region Methods

		public override string ToString()
		{
			// Example output: "Bid 10@price".
			return string.Format("{0} {1}@{2}", Type, Volume, Price);
		}

		#endregion
	}
}
