namespace DALLEDEX.T4Chart.UserObjects
{
	using System;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using System.Collections.Generic;
	using System.Collections;

	using DALLEDEX;
	using DALLEDEX.T4Grid.Configuration;
	using DALLEDEX.T4Grid.Types;
	using DALLEDEX.T4Chart.Util;

	/// <summary>
	/// Used for creating selection rectangles.
	/// </summary>
	class SelectionRect : UserObject
	{
		// The rectangle used.
		private Rectangle mRect;

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="panel"></param>
		/// <param name="startpt"></param>
		/// <param name="endpt"></param>
		public SelectionRect(ChartPanel panel, AnchorPoint startpt, AnchorPoint endpt)
			: base(panel, StudyMarket.Primary, startpt, endpt, new ObjectHandle(new Point(0, 0), 1))
		{
			// A selection rect is created already selected, so its drag handle is live from the
			// start.
			ObjectState = ObjectState.Selected;
		} // SelectionRect

		/// <summary>
		/// Tests which objects the selection rect contacts.
		/// </summary>
		/// <param name="objs"></param>
		/// <returns></returns>
		public UserObject[] TestObjects(IEnumerable<UserObject> objs)
		{
			ArrayList objects = new ArrayList();
			// Each range is normalized so a rectangle dragged right-to-left or bottom-to-top still
			// gives valid ranges for the intersection tests.
			TimeRange primtime = TimeRange.Normalized();
			Range<double> primrange = ValueRange.Normalized();
			Range<double> secrange = GetSecondaryValueRange().Normalized();
			foreach (UserObject obj in objs)
			{
				// Skip the selection rect.
				if (obj is SelectionRect) continue;

				TimeRange otime = obj.TimeRange.Normalized();
				Range<double> orange = obj.ValueRange.Normalized();
				// Time is always compared in the primary scale, but values are compared in the
				// scale of the object's own market.
				if (obj.Market == StudyMarket.Primary)
				{
					if (primtime.Intersects(otime))
					{
						if (primrange.Intersects(orange))
						{
							objects.Add(obj);
						}
					}
				}
				else
				{
					if (primtime.Intersects(otime))
					{
						if (secrange.Intersects(orange))
						{
							objects.Add(obj);
						}
					}
				}

			}
			return (UserObject[])objects.ToArray(typeof(UserObject));
		} // TestObjects

		/// <summary>
		/// Gets the secondary value range.
		/// </summary>
		/// <returns></returns>
		private Range<double> GetSecondaryValueRange()
		{
			Range<double> r = Range<double>.Empty;
			// With no secondary study the range stays empty, so objects that are not in the
			// primary market are never matched.
			if (Panel != null && Panel.SecondaryStudy != null)
			{
				foreach (AnchorPoint pt in Points)
				{
					Point sz = GetAnchorPointPosition(pt);
					AnchorPoint sec = Panel.GetMouseAnchorPoint(StudyMarket.Secondary,
						sz.X, sz.Y, false, false);
					// A point that cannot be mapped into the secondary scale (MinValue time) is
					// left out instead of widening the range.
					if (sec != null && sec.Time != DateTime.MinValue)
					{
						r = r.Expanded(sec.Value);
					}
				}
			}
			return r;
		} // GetSecondaryValueRange

		public override ChartTool Type
		{
			get
			{
				// Reported as the pointer tool because this rectangle exists only for selection.
				return ChartTool.Pointer;
			} // get
		} // Type

		protected override void OnPaint(PaintArgs p)
		{
			using (DisposableCollection disp = new DisposableCollection())
			{
				// Create the pen used for rendering the lines.
				Pen pen = new Pen(Color.FromArgb(60, 0, 0, 255));
				pen.DashStyle = DashStyle.Dash;
				disp.Add(pen);

				// Create the brush used for rendering.
				Brush brush = new SolidBrush(Color.FromArgb(10, 0, 0, 255));
				disp.Add(brush);

				// Determine the points.
				int p1x = (int)Math.Round((float)p.TimeScale.GetTimePosition(Points[0].Time), 0);
				int p2x = (int)Math.Round((float)p.TimeScale.GetTimePosition(Points[1].Time), 0);
				int p1y = (int)Math.Round((float)p.ValueScale.ValuePosition(Points[0].Value), 0);
				int p2y = (int)Math.Round((float)p.ValueScale.ValuePosition(Points[1].Value), 0);

				// The bounds for the rectangle.
				int x = p1x <= p2x ? p1x : p2x;
				int y = p1y <= p2y ? p1y : p2y;
				int w = Math.Abs(p1x - p2x);
				int h = Math.Abs(p1y - p2y);

				// Create the rectangle.
				mRect = new Rectangle(x, y, w, h);

				// Draw the selection rectangle.
				p.Graphics.DrawRectangle(pen, mRect);
				p.Graphics.FillRectangle(brush, mRect);
			} // using
		} // OnPaint

		protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
		{
			int id = (int)handle.Id();
			// The anchor is rebuilt from the raw position with the same false,false flags used by
			// the other queries here, instead of using newpt.
			AnchorPoint pt = GetPositionAnchorPoint(newpos.X, newpos.Y, false, false);
			switch (id)
			{
				case 1:
					Points[0] = pt;
					break;
				case 2:
					Points[1] = pt;
					break;
			} // switch
		} // OnMoveHandle
	} // SelectionRect
} // DALLEDEX.T4Chart.UserObjects
