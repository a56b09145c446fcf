namespace DALLEDEX.T4Chart.UserObjects
{
	using System;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using System.ComponentModel;
	using DALLEDEX.T4Grid.Configuration;
	using DALLEDEX.T4Grid.Types;
	using DALLEDEX.T4Chart.Util;

	/// <summary>
	/// Draws an Andrews Pitchfork on the chart.
	/// <para>
	/// Developed by Alan Andrews in the 1960's. Basic pitchfork construction is done by first constructing a trend
	/// line connecting the initial turning point with the swing point. An identical line is then drawn by starting
	/// at the middle of this trend line connecting the initial turning point and the swing point. A line connecting
	/// the two trend lines together is then drawn from the swing point to the projected mid-point of the two
	/// previously constructed trend lines with the intersection of the trend lines forming the base of the
	/// pitchfork. Three fork lines are then constructed using the two trend lines with the same distance between
	/// each.
	/// </para>
	/// </summary> 
	[Configurable("Andrews Pitchfork", "Draws an Andrews Pitchfork on the chart.", UserDefaults = true)]
	internal class Pitchfork : UserObject, IConfigurable
	{
		/// <summary>
		/// Determines the type of pitchfork to draw.
		/// </summary>
		public enum PitchforkType
		{
			/// <summary>
			/// The default Andrews pitchfork strategy.
			/// </summary>
			Andrews,

			/// <summary>
			/// Draws a pitchfork using Bill Schiff's interpretation.
			/// </summary>
			Schiff,

			/// <summary>
			/// Draws a pitchfork using Bill Schiff's modified interpretation.
			/// </summary>
			[Description("Modified Schiff")]
			ModifiedSchiff,
		} // PitchforkType

		/// <summary>
		/// Selects which of the three constructions OnPaint draws; ObjectName also reports this
		/// choice.
		/// </summary>
		private PitchforkType mPitchforkType = PitchforkType.Andrews;

		private Color mLineColor = Color.Red;
		private int mLineThickness = 1;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public Pitchfork() : base()
		{

		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="chart"></param>
		/// <param name="market"></param>
		/// <param name="startpt"></param>
		/// <param name="endpt"></param>
		/// <param name="active"></param>
		public Pitchfork(ChartPanel chart, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
			:
			base(chart, market, new AnchorPoint[] { startpt, endpt, endpt }, null)
		{
			// Only the start point has been placed at this stage; the end point fills both the
			// second and third slots until the user places the third point.
			PointsLain = 1;
		} // Pitchfork constructor

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="chart"></param>
		/// <param name="market"></param>
		/// <param name="points"></param>
		/// <param name="active"></param>
		public Pitchfork(ChartPanel chart, StudyMarket market, AnchorPoint[] points, bool active)
			:
			base(chart, market, points, null)
		{
			// All three anchors are supplied, so the object counts as fully placed.
			PointsLain = 3;
		} // Pitchfork constructor

		/// <summary>
		/// Gets the object name.
		/// </summary>
		public string ObjectName
		{
			get
			{
				switch (mPitchforkType)
				{
					case PitchforkType.Andrews:
						return "Andrews Pitchfork";
					case PitchforkType.Schiff:
						return "Schiff Pitchfork";
					case PitchforkType.ModifiedSchiff:
						return "Modified Schiff Pitchfork";
				} // switch

				return "Pitchfork";
			} // get
		} // ObjectName

		/// <summary>
		/// Gets the unique object id.
		/// </summary>
		public string ObjectId
		{
			get
			{
				return Guid.ToString();
			} // get
		} // ObjectId

		/// <summary>
		/// Gets the category.
		/// </summary>
		public string Category
		{
			get
			{
				return "UserObject";
			} // get
		} // Category

		/// <summary>
		/// Filters configurable object properties.
		/// </summary>
		/// <param name="propertyname"></param>
		/// <returns></returns>
		public bool FilterProperty(string propertyname)
		{
			return false;
		} // FilterProperty

		/// <summary>
		/// Determines if an object is enabled.
		/// </summary>
		/// <param name="propertyname"></param>
		/// <returns></returns>
		public bool IsEnabled(string propertyname)
		{
			return true;
		} // IsEnabled

		public override ChartTool Type
		{
			get { return ChartTool.AndrewsPitchfork; }
		} // Type

		/// <summary>
		/// Paints the user defined object on the chart.
		/// </summary>
		/// <param name="p"></param>
		protected override void OnPaint(PaintArgs p)
		{
			try
			{
				using (DisposableCollection disp = new DisposableCollection())
				{
					// Every GDI object created during this paint goes into disp so it is disposed
					// when the using block ends, even if a draw call throws.
					Pen linepen = new Pen(mLineColor);
					linepen.Width = mLineThickness;
					linepen.EndCap = LineCap.Round;
					disp.Add(linepen);

					// Points[0] is the pivot, and Points[1] and Points[2] are the two swing points
					// whose midpoint aims the median line.
					Point pt1 = GetAnchorPointPosition(Points[0]);
					Point pt2 = GetAnchorPointPosition(Points[1]);
					Point pt3 = GetAnchorPointPosition(Points[2]);

					// Andrews
					if (mPitchforkType == PitchforkType.Andrews)
					{
						RenderPitchfork(p, linepen, pt1, pt2, pt3, true, true, true);
					} // Andrews

					// Schiff
					if (mPitchforkType == PitchforkType.Schiff)
					{
						// Modify the starting point.
						Point newstart = new Point(pt1.X, (pt1.Y + pt2.Y) / 2);

						// Show starting pitchfork.
						if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.Highlighted)
						{
							// The dashed outline of the unmodified pitchfork uses alpha 80 and a
							// fixed width of 1, so it stays in the background of the real fork.
							Pen pen = new Pen(Color.FromArgb(80, mLineColor), 1);
							pen.EndCap = LineCap.Round;
							pen.DashStyle = DashStyle.Dash;
							disp.Add(pen);

							// The dashed outline draws only the pivot handle, so handles 2 and 3
							// are not painted twice.
							RenderPitchfork(p, pen, pt1, pt2, pt3, true, false, false);
						}

						// Render Schiff.
						RenderPitchfork(p, linepen, newstart, pt2, pt3, false, true, true);
					} // Schiff

					// Modified Schiff
					if (mPitchforkType == PitchforkType.ModifiedSchiff)
					{
						// Modify the starting point.
						Point newstart = new Point((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2);
						// This is the midpoint of the swing points, the point the median line
						// passes through; for swing points (100,40) and (140,80) it is (120,60).
						Point newtarget = new Point((pt2.X + pt3.X) / 2, (pt2.Y + pt3.Y) / 2);

						// Determine the location at which it should intersect the target to
						// produce a trend line.
						if (newstart.X < newtarget.X)
							newstart = ExtendLine(newtarget, newstart, -1 * Math.Abs(newstart.X - pt1.X));
						else
							newstart = ExtendLine(newtarget, newstart, pt1.X - newstart.X);

						// Show starting pitchfork.
						if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.Highlighted)
						{
							Pen pen = new Pen(Color.FromArgb(80, mLineColor), 1);
							pen.EndCap = LineCap.Round;
							pen.DashStyle = DashStyle.Dash;
							disp.Add(pen);

							RenderPitchfork(p, pen, pt1, pt2, pt3, true, false, false);
						}

						// Render Modified Schiff.
						RenderPitchfork(p, linepen, newstart, pt2, pt3, false, true, true);
					} // Modified Schiff
				} // using
			}
			catch (Exception ex)
			{
				// Paint errors are logged and swallowed, so one bad object does not stop the rest
				// of the chart from drawing.
				Tracing.InfoTrace("Pitchfork.PaintUserObject(), Render error. {0}", ex.ToString());
			}
		} // OnPaint

		/// <summary>
		/// r1, r2 and r3 choose which of handles 1 to 3 are drawn and registered, so a Schiff fork
		/// can move its real pivot rather than its shifted start.
		/// </summary>
		private void RenderPitchfork(PaintArgs p, Pen linepen, Point pt1, Point pt2, Point pt3, bool r1, bool r2, bool r3)
		{
			// Calculate the midpoint
			Point mp = new Point((pt2.X + pt3.X) / 2, (pt2.Y + pt3.Y) / 2);

			// Extend the line.
			Point ep1 = ExtendLineRight(pt1, mp, Rectangle.Round(p.PlotRect));

			// Fork line 2
			int xdif = pt2.X - pt1.X;
			// Each outer tine is the median line shifted by its swing point's offset from the
			// pivot, so all three tines stay parallel.
			int ydif = pt2.Y - pt1.Y;
			// Only the median end is clipped to the plot area; shifted tine ends can land outside
			// the plot and are left for the graphics clip to handle.
			Point ep2 = new Point(ep1.X + xdif, ep1.Y + ydif);

			// Fork line 3.
			int xdif3 = pt3.X - pt1.X;
			int ydif3 = pt3.Y - pt1.Y;
			Point ep3 = new Point(ep1.X + xdif3, ep1.Y + ydif3);

			// Draw the pitchforks.
			p.Graphics.DrawLine(linepen, pt1, ep1);
			// Each drawn segment is registered as a region so the object can be hit-tested by
			// clicking on it.
			RegisterObjectRegion(new LineRegion(pt1, ep1));
			p.Graphics.DrawLine(linepen, pt2, ep2);
			RegisterObjectRegion(new LineRegion(pt2, ep2));
			p.Graphics.DrawLine(linepen, pt3, ep3);
			RegisterObjectRegion(new LineRegion(pt3, ep3));

			// Draw the base.
			p.Graphics.DrawLine(linepen, pt2, pt3);
			RegisterObjectRegion(new LineRegion(pt2, pt3));

			// Draw the handles.
			if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected || ObjectState == ObjectState.Highlighted)
			{
				if (r1)
				{
					IObjectHandle hndl = new ObjectHandle(pt1, 1);
					hndl.PaintHandle(p.Graphics, ObjectState);
					RegisterObjectHandle(hndl);
				}
				if (r2)
				{
					IObjectHandle hndl = new ObjectHandle(pt2, 2);
					hndl.PaintHandle(p.Graphics, ObjectState);
					RegisterObjectHandle(hndl);
				}
				if (r3)
				{
					IObjectHandle hndl = new ObjectHandle(pt3, 3);
					hndl.PaintHandle(p.Graphics, ObjectState);
					RegisterObjectHandle(hndl);
				}
			} // if

			// Additional handles.
			{
				// Handles 4 to 6 are registered in every state without being painted. OnMoveHandle
				// ignores their ids, but TimeRange and ValueRange read their positions, so the
				// fork's extent includes the projected tine ends.
				IObjectHandle hndl = new ObjectHandle(ep1, 4);
				IObjectHandle hndl2 = new ObjectHandle(ep2, 5);
				IObjectHandle hndl3 = new ObjectHandle(ep3, 6);
				RegisterObjectHandle(hndl);
				RegisterObjectHandle(hndl2);
				RegisterObjectHandle(hndl3);
			}
		} // RenderPitchfork

		/// <summary>
		/// Gets the time range of the object.
		/// </summary>
		public override TimeRange TimeRange
		{
			get
			{
				TimeRange r = base.TimeRange;
				// If nothing has been painted yet there are no handles, so the time range is made
				// open-ended rather than being left to the anchors alone.
				if (ObjectHandles.Length == 0)
					return r.Expanded(DateTime.MaxValue);
				foreach (ObjectHandle h in ObjectHandles)
				{
					AnchorPoint pt = GetPositionAnchorPoint(h.Position.X, h.Position.Y, false, true);
					DateTime time = GetAnchorPointTime(pt);
					r = r.Expanded(time);
				} // foreach
				return r;
			} // get
		} // TimeRange

		/// <summary>
		/// Gets the value range of the object.
		/// </summary>
		public override Range<double> ValueRange
		{
			get
			{
				Range<double> r = base.ValueRange;
				foreach (ObjectHandle h in ObjectHandles)
				{
					AnchorPoint pt = GetPositionAnchorPoint(h.Position.X, h.Position.Y, false, true);
					r = r.Expanded(pt.Value);
				} // foreach
				return r;
			} // get
		} // ValueRange

		/// <summary>
		/// The type of pitchfork to draw.
		/// </summary>
		[PropertyConfig("Pitchfork Type", "The type of pitchfork to draw.")]
		[DefaultValue(PitchforkType.Andrews)]
		[DefaultOverridable(true)]
		public PitchforkType PitchforkTypeOption
		{
			get { return mPitchforkType; }
			set { mPitchforkType = value; }
		} // PitchforkType

		/// <summary>
		/// The line color of the pitchfork.
		/// </summary>
		[PropertyConfig("Line Color", "The color to draw the pitchfork lines.")]
		[DefaultValue(typeof(Color), "Red")]
		[DefaultOverridable(true)]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		} // LineColor

		/// <summary>
		/// Gets or sets the thickness of the drawing lines.
		/// </summary>
		[PropertyConfig("Thickness", "The thickness of the pitchfork lines.", MinValue = 0, MaxValue = 7)]
		[DefaultValue(1)]
		[DefaultOverridable(true)]
		public int Thickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		} // Thickness

		/// <summary>
		/// Called when a handle is dragged on the chart.
		/// </summary>
		/// <param name="handle"></param>
		/// <param name="newpos"></param>
		/// <param name="newpt"></param>
		protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
		{
			// Ids 1 to 3 map to the three anchors; other ids fall through the switch and do
			// nothing.
			int id = (int)handle.Id();
			switch (id)
			{
				case 1:
					Points[0] = newpt;
					break;
				case 2:
					Points[1] = newpt;
					break;
				case 3:
					Points[2] = newpt;
					break;
			} // switch
		} // OnMoveHandle
	} // Pitchfork
} // DALLEDEX.T4Chart.UserObjects
