using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Util;
using Point = System.Drawing.Point;

namespace DALLEDEX.T4Chart.UserObjects
{
    [Configurable( "Fibonacci Time Zones", "Draws Fibonacci time zones lines on the chart.",
        UserDefaults = true )]
    class FibonacciTimeZones : UserObject, IConfigurable
    {
        /// <summary>
        /// The default drawing color of the underlying lines.
        /// </summary>
        Color mLineColor = Color.SeaGreen;

        /// <summary>
        /// The opacity of the lines.
        /// </summary>
        int mOpacity = 40;

        /// <summary>
        /// The current thickness of the drawing lines.
        /// </summary>
        int mLineThickness = 2;

        /// <summary>
        /// Whether to display labels or not.
        /// </summary>
        bool mDisplayLabels = true;

		/// <summary>
		/// Creates an empty Fibonacci time zones object.
		/// </summary>
		public FibonacciTimeZones()
		{
		}
		
		/// <summary>
		/// Creates a Fibonacci time zones object anchored at the first of the specified points.
		/// </summary>
        public FibonacciTimeZones( ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active )
            : base( panel, market, new AnchorPoint[] { points[0] },
                    active ? new ObjectHandle( new Point( 0, 0 ), 1 ) : null )
		{
		}

        public string ObjectName { get { return "Fibonacci Time Zones"; } }
        public string ObjectId { get { return Guid.ToString(); } }
        public string Category { get { return "UserObject"; } }
        public bool FilterProperty( string propertyname ) { return false; }
        public bool IsEnabled( string propertyname ) { return true; }

        public override ChartTool Type { get { return ChartTool.FibonacciTimeZones; } }

        protected override void OnPaint( PaintArgs p )
        {
			// Get the Time Scale to locate the x position for the anchor point
			TimeScale timebar = Chart.GetTimeScale();

			// Need to convert opacity to alpha value
			int alpha = (int) ( (float) mOpacity / 100f * 255f );

            Color linecolor = Color.FromArgb( alpha, mLineColor );
            Point p0 = GetAnchorPointPosition( Points[ 0 ] );

			// Set up the initial conditions for the Fibonacci series.
            int divisor1 = 0;
			int divisor2 = 1;

			// Set the first fibonacci x location to the first loop through
            DateTime time = Points[ 0 ].Time;
			Point nextfibpos = p0;

            // The collection disposes the font, format, brushes and pen together when painting
            // ends, including when drawing throws partway through.
            using ( DisposableCollection disposables = new DisposableCollection() )
			{
                Font lbs = new Font( Panel.Chart.Font.FontFamily, Panel.Chart.Font.Size, FontStyle.Regular );
				disposables.Add( lbs );

                StringFormat fmt = new StringFormat( StringFormat.GenericTypographic );
				fmt.Trimming = StringTrimming.None;
				fmt.Alignment = StringAlignment.Center;	// don't need this, just add some flexibility
				fmt.LineAlignment = StringAlignment.Center;
				fmt.FormatFlags |= StringFormatFlags.NoWrap;
				disposables.Add( fmt );

				Brush labelbgbrush = new SolidBrush( Color.FromArgb( 175, 255, 255, 255 ) );
				disposables.Add( labelbgbrush );

				Brush labelbrush = new SolidBrush( linecolor );
				disposables.Add( labelbrush );

				Pen pen = new Pen( linecolor );
				pen.Width = mLineThickness; 
				disposables.Add( pen );

				// The loop starts at the anchor and only ends once a line position passes the
				// right edge of the plot. Positions left of the plot are stepped over without
				// drawing.
				while ( nextfibpos.X <= p.PlotRect.Right )
				{
					// Lines that fall before the visible plot still advance the series, so the
					// labels stay tied to the anchor rather than to the view.
					if ( nextfibpos.X >= p.PlotRect.Left )
					{
						// Draw the next Fibonacci line
                        Point p1 = new Point( nextfibpos.X, (int) p.PlotRect.Top );
                        Point p2 = new Point( nextfibpos.X, (int) p.PlotRect.Bottom );

                        if ( DisplayLabels )
                        {
                            string labeltext = divisor1.ToString();
                            SizeF dim = p.Graphics.MeasureString( labeltext, lbs, Int32.MaxValue, fmt );
                            // Padding around the measured text gives the label box a margin of 4
                            // pixels vertically and 2 horizontally.
                            dim.Height += 8;
                            dim.Width += 4;

                            // Center on top of line
                            float labelposy = p.PlotRect.Bottom - dim.Height - 10f;

                            // With labels on, the line is split into two segments so it does not
                            // run through the label box, which sits 10 pixels above the plot
                            // bottom.
                            p.Graphics.DrawLine( pen, p1, new Point( nextfibpos.X, (int) labelposy ) );
                            p.Graphics.DrawLine( pen, new Point( nextfibpos.X, (int) ( labelposy + dim.Height ) ), p2 );

                            RectangleF textbounds = new RectangleF(
                                nextfibpos.X - (float)0.5 * dim.Width, labelposy, dim.Width, dim.Height );

                            Rectangle trect = Rectangle.Round( textbounds );
                            p.Graphics.FillRectangle( labelbgbrush, trect );
                            p.Graphics.DrawString( labeltext, lbs, labelbrush, textbounds, fmt );
                            p.Graphics.DrawRectangle( pen, trect );
                        }
                        else
                        {
                            p.Graphics.DrawLine( pen, p1, p2 );
                        }
		
						// Don't draw handles in the middle of the line
                        if (ObjectState == ObjectState.Selected
                         || ObjectState == ObjectState.GroupSelected
                         || ObjectState == ObjectState.Highlighted)
                        {
                            IObjectHandle handle = new ObjectHandle( p1, 1 );
                            IObjectHandle handle2 = new ObjectHandle( p2, 2 );
                            handle.PaintHandle( p.Graphics, ObjectState );
                            handle2.PaintHandle( p.Graphics, ObjectState );
                        }

                        // The hit region spans the whole plot height, even where the label box
                        // interrupts the drawn line.
                        RegisterObjectRegion( new LineRegion( p1, p2 ) );
                    }

					// Find the next fibonacci line
					int sum = divisor1 + divisor2;
					divisor1 = divisor2;
					divisor2 = sum;

                    // The next time is found by stepping divisor1 bar indexes from the previous
                    // line's time. Starting at the anchor, the offsets add up to 1, 2, 4, 7 and 12
                    // bars for labels 1, 1, 2, 3 and 5.
                    var timeFibNumDaysAgo = timebar.GetTimeIndex( time );
					time = timebar.GetIndexTime( (int) timeFibNumDaysAgo - divisor1 );
                    // Only the time matters here; the anchor's own value is reused so the position
                    // lookup has a valid point.
                    nextfibpos = GetAnchorPointPosition( new AnchorPoint( time, 0, Points[ 0 ].Value ) );
				}
			}
		}

        public override TimeRange TimeRange
        {
            get
            {
                TimeRange tr = base.TimeRange;
                // With no handles, the object is not being edited, and the time range is stretched
                // to the latest possible time because the lines repeat to the right without end.
                if ( ObjectHandles.Length == 0 )
                    return tr.Expanded( DateTime.MaxValue );

                foreach ( ObjectHandle handle in ObjectHandles )
                {
                    AnchorPoint ap =
                        GetPositionAnchorPoint( handle.Position.X, handle.Position.Y, false, true );
                    DateTime dt = GetAnchorPointTime( ap );
                    tr = tr.Expanded( dt );
                }
                return tr;
            }
        } // TimeRange

        protected override void OnMoveHandle( IObjectHandle handle, Point newpos, AnchorPoint newpt )
        {
            // The object has a single anchor, so whichever handle is dragged moves the whole
            // series.
            Points[ 0 ] = newpt;
        } // OnMoveHandle();

        public override DALLEDEX.T4Grid.Types.Range<double> ValueRange
        {
            // The vertical lines fill the full plot height, so they claim every value.
            get { return Range.Of( double.MinValue, double.MaxValue ); }
        }

        /// <summary>
        /// Gets or sets the default line color.
        /// </summary>
        [DefaultValue( typeof( Color ), "SeaGreen" ), DefaultOverridable(true)]
        [PropertyConfig( "Line Color",
            "The color to draw the time zone lines.", 0 )]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

		/// <summary>
		/// Gets or sets the opacity of the drawn lines.
		/// </summary>
		[DefaultValue( 40 ), DefaultOverridable(true)]
		[PropertyConfig( "Line Opacity", 
			"The opacity of the time zone lines.", 
			0, MinValue = 0, MaxValue = 100, ValueIncrement = 10 )]
		public int Opacity
		{
			get { return mOpacity; }
			set { mOpacity = value; }
		}

        /// <summary>
        /// Gets or sets the default line thickness.
        /// </summary>
        [DefaultValue( 1 ), DefaultOverridable(true)]
        [PropertyConfig( "Thickness",
            "The thickness of the lines.", 0, MinValue = 0, MaxValue = 7 )]
        public int Thickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        /// <summary>
        /// Gets or sets whether to display the labels or not.
        /// </summary>
        [DefaultValue( true ), DefaultOverridable(true)]
        [PropertyConfig( "Display Labels",
            "Whether to display labels on the lines or not.", 0 )]
        public bool DisplayLabels
        {
            get { return mDisplayLabels; }
            set { mDisplayLabels = value; }
        }

    } // class FibonacciTimeZones()
} // namespace DALLEDEX.T4Chart.UserObjects
