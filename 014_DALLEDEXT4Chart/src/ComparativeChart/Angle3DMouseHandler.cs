/*
 * Turns a horizontal mouse drag into a new 3D view angle or bar depth for the chart, computed each
 * time from the values captured at construction, so each move depends only on the pointer's offset
 * from the start point. Redrawing starts once the offset passes the threshold, and the other mouse
 * callbacks do nothing.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Chart.ComparativeChart
{
	/// <summary>
	/// Handles mouse dragging that changes the 3D view of the chart.
	/// </summary>
	internal sealed class Angle3DMouseHandler : IMouseHandler
	{
		public enum MouseMode { Angle, Depth }

		public bool Activated = false;

		private MouseMode mMode;
		private ComparativeChart mChart;
		private RectangleF mPlotrect;
		private Point mStartPoint;
		private int mStartAngle;
		private int mStartDepth;
		private int mStartSpacing;

		public Angle3DMouseHandler(ComparativeChart chart, RectangleF plotrect, Point startpt, MouseMode mode)
		{
			mMode = mode;
			mChart = chart;
			mPlotrect = plotrect;
			mStartPoint = startpt;
			mStartAngle = mChart.View3DProperties.Angle;
			mStartDepth = mChart.View3DProperties.BarDepth;
			mStartSpacing = mChart.View3DProperties.DepthSpacing;
		}

		public void MouseMove(MouseEventArgs e)
		{
			if(mMode == MouseMode.Angle)
			{
				// Five pixels make one unit: a 30-pixel drag gives dx 6, which exceeds 5, so Angle
				// becomes the start angle plus 6.
				double dx = ((double)(e.X - mStartPoint.X)) / 5;
				if(Math.Abs(dx) > 5) Activated = true;

				if(Activated == false) return;
				mChart.View3DProperties.Angle = mStartAngle + (int)dx;

				mChart.DoRefresh(false);
			}
			else if(mMode == MouseMode.Depth)
			{
				double dy = ((double)(e.X - mStartPoint.X)) / 5;
				// Depth is assigned before the threshold check, so it changes even before
				// refreshing begins.
				mChart.View3DProperties.BarDepth = mStartDepth + (int)dy;
				if(Math.Abs(dy) > 5) Activated = true;

				if(Activated == false) return;
				mChart.DoRefresh(false);
			}
		}

		public void MouseDown(MouseEventArgs e)
		{
		}

		public void MouseUp(MouseEventArgs e)
		{
		}

		public void MouseLeave(EventArgs e)
		{
		}

		public void Cancel()
		{
		}
	}
}
