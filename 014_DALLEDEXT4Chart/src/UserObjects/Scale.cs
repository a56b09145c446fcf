namespace DALLEDEX.T4Chart.UserObjects
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Collections.Generic;
	using System.Globalization;
	using DALLEDEX.T4Grid.Configuration;
	using DALLEDEX.T4Grid.Types;
	using DALLEDEX.T4Chart.Util;

	/// <summary>
	/// Draws a scale on the chart.
	/// </summary>
	[Configurable("Scale", "Draws a scale on the chart.", UserDefaults = true)]
	internal class Scale : UserObject, IConfigurable
	{
		private Color mLineColor = Color.Blue;
		private bool mShowLabels = true;
		private string mCustomDivs = "38.2, 50, 61.8";

		/// <summary>
		/// Fractions between 0 and 1, not percentages; OnPaint always adds 0 and 1 as the ends of
		/// the scale.
		/// </summary>
		private List<double> mDivisions = new List<double>();

		/// <summary>
		/// Default constructor.
		/// </summary>
		public Scale()
			: base()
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
		public Scale(ChartPanel chart, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
			: base(chart, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), 3) : null)
		{
            // These fractions match the default CustomDivisions text. The parameterless
            // constructor leaves the list empty until CustomDivisions is set.
            this.mDivisions.Add(0.382);
            this.mDivisions.Add(0.5);
            this.mDivisions.Add(0.618);
		}

		/// <summary>
		/// Gets the object name.
		/// </summary>
		public string ObjectName
		{
			get { return "Scale"; }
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
			get { return ChartTool.Scale; }
		} // Type

		protected override void OnPaint(PaintArgs p)
		{
			using (DisposableCollection disp = new DisposableCollection())
			{
				Color c = mLineColor;
				Pen pen = new Pen(c);
				
				disp.Add(pen);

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

				// Calculate the rendering points.
				int ptstart = (int)Math.Round((float)p.TimeScale.GetTimePosition(Points[0].Time), 0);
				int ptstop = (int)Math.Round((float)p.TimeScale.GetTimePosition(Points[1].Time), 0);

				// Create a valid value range.
				Range<float> validrange = new Range<float>(p.PlotRect.Top, p.PlotRect.Bottom);

				// Adjust the alignment.
				if (ptstart > ptstop)
					format.Alignment = StringAlignment.Near;

				// Calculate the divisions.
				List<double> divs = new List<double>();
				divs.Add(0);
				divs.AddRange(mDivisions);
				divs.Add(1);

				// Draw each division.
				foreach (double d in divs)
				{
					// Calculate our value.
					double dv = Points[0].Value - (Points[0].Value - Points[1].Value) * d;

					// Calculate the position of the division.
					float yp = (float)Math.Round((float)p.ValueScale.ValuePosition(dv), 0);

					// Make sure that the next position is visible.
					if (!validrange.Contains(yp))
						continue;

					// Calculcate the price for rendering.
					double val = p.ValueScale.PositionValue(yp, true);

					// Render the labels.
					if (mShowLabels)
					{
						// Create the label used for rendering.
						string label = string.Format("{1} ({0}%)", (d * 100), Panel.Chart.GetFormattedPrice(Market, val));

						// Draw the label.
						p.Graphics.DrawString(label, f, b, ptstop, yp, format);
					}

					// Draw the line.
					p.Graphics.DrawLine(pen, ptstart, yp, ptstop, yp);
					RegisterObjectRegion(new LineFRegion(new PointF(ptstart, yp), new PointF(ptstop, yp)));
				}

				// Draw the handles.
				if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected || ObjectState == ObjectState.Highlighted)
				{
					// Value 2.
					double val2, val1;

					// Get the maximum and minimum values.
					if (Points[0].Value < Points[1].Value)
					{
						val2 = Points[1].Value;
						val1 = Points[0].Value;
					}
					else
					{
						val1 = Points[0].Value;
						val2 = Points[1].Value;
					}

					// Calculate our rendering points.
					int yp1 = (int)Math.Round((float)p.ValueScale.ValuePosition(val1), 0);
					int yp2 = (int)Math.Round((float)p.ValueScale.ValuePosition(val2), 0);

					// The corner ids run 1 to 4 around the rectangle and must match the cases in
					// OnMoveHandle.
					IObjectHandle hndl = new ObjectHandle(new Point(ptstart, yp1), 1);
					IObjectHandle hndl2 = new ObjectHandle(new Point(ptstop, yp1), 2);
					IObjectHandle hndl3 = new ObjectHandle(new Point(ptstop, yp2), 3);
					IObjectHandle hndl4 = new ObjectHandle(new Point(ptstart, yp2), 4);
					hndl.PaintHandle(p.Graphics, ObjectState);
					hndl2.PaintHandle(p.Graphics, ObjectState);
					hndl3.PaintHandle(p.Graphics, ObjectState);
					hndl4.PaintHandle(p.Graphics, ObjectState);

					// Register the handles.
					RegisterObjectHandle(hndl);
					RegisterObjectHandle(hndl2);
					RegisterObjectHandle(hndl3);
					RegisterObjectHandle(hndl4);
				} // if
			} // using
		} // OnPaint

		/// <summary>
		/// Called when a handle is dragged on the chart.
		/// </summary>
		/// <param name="handle"></param>
		/// <param name="newpos"></param>
		/// <param name="newpt"></param>
		protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
		{
			int id = (int)handle.Id();
			// The anchor is rebuilt from the raw mouse position instead of using newpt.
			AnchorPoint p = GetPositionAnchorPoint(newpos.X, newpos.Y);
			switch (id)
			{
				case 1:
					Points[0] = p;
					break;
				case 2:
					// Handle 2 takes its value for the start point and its time for the end point;
					// each point keeps its other component.
					this.Points[0] = new AnchorPoint(this.Points[0].Time, this.Points[0].Offset, p.Value);
					this.Points[1] = new AnchorPoint(p.Time, p.Offset, this.Points[1].Value);
					break;
				case 3:
					Points[1] = p;
					break;
				case 4:
					// Handle 4 is the mirror case: its time goes to the start point and its value
					// goes to the end point.
					this.Points[0] = new AnchorPoint(p.Time, p.Offset, this.Points[0].Value);
					this.Points[1] = new AnchorPoint(this.Points[1].Time, this.Points[1].Offset, p.Value);
					break;
			} // switch
		} // OnMoveHandle

		/// <summary>
		/// Gets or sets the line color.
		/// </summary>
		[PropertyConfigAttribute("Line Color", "The color to draw the lines.", 0)]
		[DefaultOverridableAttribute(true)]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		} // LineColor

		/// <summary>
		/// Gets or sets whether to show the label.
		/// </summary>
		[PropertyConfigAttribute("Display Labels", "Show or hide labels.", 1)]
		[DefaultOverridableAttribute(true)]
		public bool ShowLabels
		{
			get { return mShowLabels; }
			set { mShowLabels = value; }
		} // ShowLabels

		/// <summary>
		/// Gets or sets the custom divisions to draw.
		/// </summary>
		[PropertyConfigAttribute("Custom Divisions", "Comma-separated list of custom divisions to render the scale.", 0)]
		[DefaultValue("38.2, 50, 61.8")]
		[DefaultOverridableAttribute(true)]
		public string CustomDivisions
		{
			get
			{
				return mCustomDivs;
			} // get
			set
			{
				mCustomDivs = value;
				// Setting the text reparses it at once, so mDivisions always follows the last
				// value set.
				ParseAndSetCustomDivisions();
			} // set
		} // CustomDivisions

		private void ParseAndSetCustomDivisions()
		{
			this.mDivisions.Clear();
			string[] divs = this.mCustomDivs.Split(',');
			foreach (string d in divs)
			{
				try
				{
					// The invariant culture is used so "38.2" parses the same under any locale; a
					// bad entry is logged and skipped, and the rest still apply.
					double dv = Double.Parse(d, CultureInfo.InvariantCulture);
					// Entries are percentages, so 61.8 is stored as 0.618; an empty string gives
					// one bad entry, which leaves no divisions.
					this.mDivisions.Add(dv / 100.0);
				} // try
				catch
				{
					Tracing.InfoTrace("Scale.ParseAndSetCustomDivisions(), Invalid div specification: '{0}'", d);
				} // catch
			} // foreach
		} // ParseAndSetCustomDivisions
	} // Scale
} // DALLEDEX.T4Chart.UserObjects
