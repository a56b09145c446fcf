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
	/// Drawing tool for measuring price changes on the chart.
	/// </summary>
	[Configurable("PriceMeasure", "Drawing tool for measuring price changes on the chart.", UserDefaults = true)]
	internal class PriceMeasure : UserObject, IConfigurable
	{
		private Color mLineColor = Color.Blue;
		private int mLineOpacity = 80;
		private int mLineThickness = 2;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public PriceMeasure()
			: base()
		{

		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="panel"></param>
		/// <param name="market"></param>
		/// <param name="startpt"></param>
		/// <param name="endpt"></param>
		/// <param name="active"></param>
		public PriceMeasure(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
			: base(panel, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), 2) : null)
		{
		}

		/// <summary>
		/// Gets the object name.
		/// </summary>
		public string ObjectName
		{
			get { return "PriceMeasure"; }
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
			get { return ChartTool.PriceMeasure; }
		} // Type

		protected override void OnPaint(PaintArgs p)
		{
			try
			{
				using (DisposableCollection disp = new DisposableCollection())
				{
					AnchorPoint ap1 = Points[0];
					AnchorPoint ap2 = Points[1];
					Point pt1 = GetAnchorPointPosition(ap1);
					Point pt2 = GetAnchorPointPosition(ap2);

					// Make sure the left point comes first.
					if (pt1.X > pt2.X)
					{
						AnchorPoint t1 = ap1;
						ap1 = ap2;
						ap2 = t1;

						Point t2 = pt1;
						pt1 = pt2;
						pt2 = t2;
					} // if

					// Calculate the border points.
					Point ptbr = new Point(pt2.X, pt1.Y);
					// The label sits one font height to the right of the vertical leg, halfway up
					// it, because ptbr has the same Y as pt1.
					Point ptbc = new Point(pt2.X + Panel.Chart.Font.Height, (pt2.Y + ptbr.Y) / 2);

					Point cpt1 = pt1;
					Point cpt2 = pt2;

					// Clip the line.
					if (Geometry.ClipLineSegmentToRect(ref cpt1, ref cpt2, Rectangle.Round(p.PlotRect)))
					{
						// Opacity is a percentage from 0 to 100 scaled onto the 0 to 255 alpha
						// range, so 80 gives (int)204.0 = 204.
						Color c = Color.FromArgb((int)((mLineOpacity / 100.0) * 255.0), mLineColor);
						Pen linepen = new Pen(c);
						linepen.DashStyle = DashStyle.Dash;
						linepen.Width = mLineThickness;
						linepen.EndCap = LineCap.Round;
						disp.Add(linepen);

						// Draw the line.
						p.Graphics.DrawLine(linepen, cpt1, cpt2);
						// Only the clipped diagonal is registered for hit testing; the border legs
						// can be seen but cannot be clicked.
						RegisterObjectRegion(new LineRegion(cpt1, cpt2));

						// Draw the border.
						p.Graphics.DrawLine(linepen, pt1, ptbr);
						p.Graphics.DrawLine(linepen, ptbr, pt2);

						// Draw the annotation.
						StringFormat format = new StringFormat(StringFormat.GenericTypographic);
						format.Trimming = StringTrimming.None;
						format.Alignment = StringAlignment.Far;
						format.LineAlignment = StringAlignment.Far;
						format.FormatFlags |= StringFormatFlags.NoWrap;
						disp.Add(format);

						// Create our font object used for rendering.
						Font f = new Font(Panel.Chart.Font.FontFamily, 8, FontStyle.Regular);
						disp.Add(f);

						// Create our brush for rendering the text.
						Brush b = new SolidBrush(c);
						disp.Add(b);

						// The sign follows the left-to-right order after the swap, so a rise reads
						// positive and a fall reads negative.
						double diff = ap2.Value - ap1.Value;

						// Format the price difference.
						string difstr = Panel.Chart.GetFormattedPrice(Market, diff);

						// Render the measures.
						p.Graphics.DrawString(string.Format("Dp: {0}", difstr), f, b, ptbc);

						// Draw the handles.
						if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected || ObjectState == ObjectState.Highlighted)
						{
							// Ids 1 and 2 move Points[0] and Points[1], so each handle sits on its
							// own anchor even when pt1 and pt2 were swapped for drawing.
							IObjectHandle hndl = new ObjectHandle(GetAnchorPointPosition(Points[0]), 1);
							hndl.PaintHandle(p.Graphics, ObjectState);
							IObjectHandle hndl2 = new ObjectHandle(GetAnchorPointPosition(Points[1]), 2);
							hndl2.PaintHandle(p.Graphics, ObjectState);
							RegisterObjectHandle(hndl);
							RegisterObjectHandle(hndl2);
						}
						else
						{
							// Unselected endpoints get diamonds that are painted but not
							// registered, so they cannot be dragged; their size grows with the
							// line thickness.
							IObjectHandle hndl = new ObjectHandleDiamond(pt1, mLineThickness + 2, 0);
							hndl.PaintHandle(p.Graphics, ObjectState.None);
							IObjectHandle hndl2 = new ObjectHandleDiamond(pt2, mLineThickness + 2, 0);
							hndl2.PaintHandle(p.Graphics, ObjectState.None);
						}
					} // if
				} // using
			}
			catch (Exception ex)
			{
				Tracing.InfoTrace("PriceMeasure.PaintUserObject(), Render error. {0}", ex.ToString());
			}
		} // OnPaint

		/// <summary>
		/// Gets the time range of the object.
		/// </summary>
		public override TimeRange TimeRange
		{
			get
			{
				TimeRange r = base.TimeRange;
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

		protected override void OnUpdate()
		{

		} // OnUpdate

		/// <summary>
		/// Gets or sets the line color.
		/// </summary>
		[PropertyConfig("Line Color", "The color to draw the pitchfork lines.")]
		[DefaultValue(typeof(Color), "Blue")]
		[DefaultOverridable(true)]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		} // LineColor

		/// <summary>
		/// Gets or sets the line opacity.
		/// </summary>
		[PropertyConfig("Opacity", "Adjust the transparency of the lines.", MinValue = 0, MaxValue = 100)]
		[DefaultValue(80)]
		[DefaultOverridable(true)]
		public int LineOpacity
		{
			get { return mLineOpacity; }
			set { mLineOpacity = value; }
		} // LineOpacity

		/// <summary>
		/// Gets or sets the thickness of the drawing lines.
		/// </summary>
		[PropertyConfig("Thickness", "The thickness of the pitchfork lines.", MinValue = 1, MaxValue = 11)]
		[DefaultValue(2)]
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
			int id = (int)handle.Id();
			switch (id)
			{
				case 1:
					Points[0] = newpt;
					break;
				case 2:
					Points[1] = newpt;
					break;
			} // switch
		} // OnMoveHandle
	} // PriceMeasure
} // DALLEDEX.T4Chart.UserObjects
