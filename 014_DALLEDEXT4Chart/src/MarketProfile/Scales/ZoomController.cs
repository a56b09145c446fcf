/*
 * Turns a pixel drag into a zoom value. The drag is scaled by the limit range, AccelerationFactor
 * and PixelIncrement, then added to StartValue. The result is optionally snapped, clamped to the
 * limits and handed to the callback.
 */
using System;
using System.Windows.Forms;

using DALLEDEX.T4Grid;


namespace DALLEDEX.T4Chart.MarketProfile.Scales
{
	internal class ZoomController
	{
		public readonly float TopLimit;
		public readonly float BottomLimit;
		
		public readonly float PixelIncrement;
		public readonly bool FixedIncrement;
		public readonly float AccelerationFactor;
		public readonly float StartValue;
		public readonly ZoomUpdateHandler mUpdateHandler;
		public ZoomController(float top,float bott,float incr,bool fixedincr,float af,float start,ZoomUpdateHandler callback)
		{
			this.TopLimit=top;
			this.BottomLimit=bott;
			this.PixelIncrement=incr;
			this.FixedIncrement=fixedincr;
			this.AccelerationFactor=af;
			this.StartValue=start;
			this.mUpdateHandler=callback;
		}
		
		public void UpdateZoom(float pixdelta)
		{
			if(mUpdateHandler==null)
			{
				Tracing.ErrorTrace("ZoomLimit.UpdateZoom(), Callback is not set.");
			}
			// Example: limits 10 and 0, increment 0.5, factor 2, start 3 and a 33 pixel drag give
			// 3.3, then 1.65, then 3.3, so val is about 6.3.
			float delta = pixdelta / (TopLimit-BottomLimit);
			delta /= AccelerationFactor;
			delta /= PixelIncrement;
			float val = StartValue + delta;
			
			// Snapping subtracts the remainder, so about 6.3 becomes 6.0.
			if(FixedIncrement)
				val -= val % PixelIncrement;
			
			val = Math.Min(TopLimit,val);
			val = Math.Max(BottomLimit,val);
			
			mUpdateHandler(val);
		}		
		
		public delegate void ZoomUpdateHandler(float newzoomvalue);
	}
}
