/*
 * Wraps a numeric expression with an ID, an index and plot settings so callers can evaluate it per
 * data index. A null expression makes GetValue return null, and a null plot config keeps the
 * default PlotConfig instance.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// This class decorates an expression with ID to differentiate it from 
	/// other Functions.
	/// </summary>
	internal class Function
	{
		public string ID = String.Empty;
		public int Index = 0;
		public PlotConfig PlotConfig = new PlotConfig();
		
		private NumValueRef mFuncExpr = null;

		public Function(string id, int index, NumValueRef funcexpr, PlotConfig plotconfig)
		{
			this.ID = id;
			this.Index = index;
			this.mFuncExpr = funcexpr;
			if (plotconfig != null)
			{
				this.PlotConfig = plotconfig;
			}
		}

		public double? GetValue(int index)
		{
			if (this.mFuncExpr != null)
			{
				return this.mFuncExpr.GetNumValue(index);
			}
			return null;
		}

		public int GetAggregation()
		{
			return mFuncExpr.GetAggregation();
		}
	}
}
