using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Chart.UserObjects
{
    [Configurable( "Fixed Scale", "Draws a scale on the chart.",
        UserDefaults = true )]
    class FixedScale : UserObject, IConfigurable
    {
		/// <summary>
		/// The line color of the primary object.
		/// </summary>
        Color mLineColor = Color.FromArgb( 0, 32, 96 );

		/// <summary>
		/// The primary line width (pen width).
		/// </summary>
		int mLineThickness = 1;

		/// <summary>
		/// The location to display price level labels. (Left/Right/Both)
		/// </summary>
		DrawingUtil.PriceLabelPosition mLabelPosition = DrawingUtil.PriceLabelPosition.Both;

		/// <summary>
		/// Specifies the default custom divisions to show for the fixed scale.
		/// </summary>
		string mCustomDivs = "38.2, 50, 61.8";

		/// <summary>
		/// Parsed specification of mCustomDivs.
		/// </summary>
		List<double> mDivisions = new List<double>();

		/// <summary>
		/// Creates an empty Fixed Scale object.
		/// </summary>
		public FixedScale()
		{
		}

		/// <summary>
		/// Creates a new Fixed Scale object with the specified points.
		/// </summary>
		public FixedScale( ChartPanel chart, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt,
			bool active )
			: base( chart, market, startpt, endpt,
			active ? new ObjectHandle( new Point( 0, 0 ), 2 ) : null )
		{
            // The parameterised constructor seeds the same 38.2, 50 and 61.8 percent divisions as
            // the default text without parsing it. The parameterless constructor leaves the list
            // empty until CustomDivisions is set.
            mDivisions.Add( 0.382 );
            mDivisions.Add( 0.5 );
            mDivisions.Add( 0.618 );
		}

        public string ObjectName { get { return "FixedScale"; } }
        public string ObjectId { get { return Guid.ToString(); } }
        public string Category { get { return "UserObject"; } }
        public bool FilterProperty( string propertyname ) { return false; }
        public bool IsEnabled( string propertyname ) { return true; }

		/// <summary>
		/// The user object type. (Fixed Scale)
		/// </summary>
        public override ChartTool Type { get { return ChartTool.FixedScale; } }

		/// <summary>
		/// Draws the shape on the chart. This method must be implemented by a user object.
		/// </summary>
		protected override void OnPaint( PaintArgs p )
		{
			using ( DisposableCollection disposables = new DisposableCollection() )
			{
                Color mDefaultColor = mLineColor;
                Pen pen = new Pen( mDefaultColor );
                pen.Width = mLineThickness; 
                disposables.Add( pen );

                StringFormat fmt = new StringFormat( StringFormat.GenericTypographic );
                fmt.Trimming = StringTrimming.None;
                fmt.Alignment = StringAlignment.Far;	// don't need this, just add some flexibility
                fmt.LineAlignment = StringAlignment.Far;
                fmt.FormatFlags |= StringFormatFlags.NoWrap;
                disposables.Add( fmt );

                Font smallfont = new Font( Panel.Chart.Font.FontFamily, 8, FontStyle.Regular ); // this is a magic number
                disposables.Add( smallfont );

                Brush labelfontbrush = new SolidBrush( mDefaultColor );
                disposables.Add( labelfontbrush );

                float plotLeft = p.PlotRect.Left; 
                float plotRight = p.PlotRect.Right;

                Range<float> plotVertical = new Range<float>( p.PlotRect.Top, p.PlotRect.Bottom );

                // Create a new list within the list of custom divisions
                List<double> divStops = new List<double>();
                
                // Add the extreme ends
                divStops.Add( 0 );
                // Custom divisions are used in the order they were entered, between the fixed ends
                // of 0 at the first point and 1 at the second.
                divStops.AddRange( mDivisions );
                divStops.Add( 1 );

                foreach ( double div in divStops )
                {
                    // Calculate the actual stop price from the percentages
                    double stop = Points[ 0 ].Value - ( Points[ 0 ].Value - Points[ 1 ].Value )*div;

                    // Convert to screen coordinates
                    float posfixed = (float) Math.Round( p.ValueScale.ValuePosition( stop ), 0 );

                    // Skip if out of plot bounds
                    if ( !plotVertical.Contains( posfixed ) )
                        continue;
                    
                    // Draw the horizontal line.
                    double positionvalue = p.ValueScale.PositionValue( posfixed, true );
                    
                    p.Graphics.DrawLine( pen, plotLeft, posfixed, plotRight, posfixed );

                    // Draw the label for the stop price at the left and/or right.
                    if( mLabelPosition != DrawingUtil.PriceLabelPosition.Hide )
                    {
                        // The price comes first and the percentage follows with one decimal, for
                        // example "92.36 (38.2%)".
                        string labelText = string.Format( "{1} ({0:N1}%)", div * 100,
                            Panel.Chart.GetFormattedPrice( Market, positionvalue ) );
                        RectangleF[] rects = DrawingUtil.DrawPriceLabel( p.Graphics, smallfont, p.PlotRect,
                                                                         mLabelPosition, posfixed, labelText, mLineColor );
                        foreach ( RectangleF rect in rects )
                        {
                            // Exact comparison works for the end stops because divStops holds the
                            // literals 0 and 1. A custom division entered as 0 or 100 also
                            // compares equal and registers an extra handle with the same id.
                            if ( div == 0 )             // top handle
                            {
                                // Handle id 1 belongs to the first point and id 2 to the second;
                                // OnMoveHandle relies on this pairing.
                                IObjectHandle handle = new ObjectHandleRect( Rectangle.Round( rect ), 1 );
                                RegisterObjectHandle( handle );
                            }

                            else if ( div == 1 )        // bottom handle
                            {
                                IObjectHandle handle = new ObjectHandleRect( Rectangle.Round( rect ), 2 );
                                RegisterObjectHandle( handle );
                            }

                            else                        // No handles on custom divs
                            {
                            }

                            // Every label rectangle counts as part of the object for hit testing,
                            // including labels on the custom divisions.
                            RegisterObjectRegion( new RectFRegion( rect ) );
                        }
                    }

                    // The end levels can be dragged along the whole line as well as by their
                    // labels.
                    if ( div == 0 )             // top handle
                    {
                        IObjectHandle handle = new ObjectHandleLine( plotLeft, posfixed, plotRight, posfixed, 1 );
                        RegisterObjectHandle( handle );

                        RegisterObjectRegion( new LineFRegion( new PointF( plotLeft, posfixed ),
                          new PointF( plotRight, posfixed ) ) );
                    }

                    else if ( div == 1 )        // bottom handle
                    {
                        IObjectHandle handle = new ObjectHandleLine( plotLeft, posfixed, plotRight, posfixed, 2 );
                        RegisterObjectHandle( handle );

                        RegisterObjectRegion( new LineFRegion( new PointF( plotLeft, posfixed ),
                          new PointF( plotRight, posfixed ) ) );
                    }

                    else                        // No handles on custom divs
                    {
                        RegisterObjectRegion( new LineFRegion( new PointF( plotLeft, posfixed ),
                          new PointF( plotRight, posfixed ) ) );
                    }
                }
			}
		}

		public override TimeRange TimeRange
		{
			get
			{
				// This is always infinite like an arrow
				return TimeRange.Infinite;
			}
		}

        /// <summary>
        /// Returns a double axis (NS) cursor if the mouse is over a handle.
        /// </summary>
        public override System.Windows.Forms.Cursor GetCursor( int x, int y )
		{
			// Handles only move vertically here, since TimeRange is infinite and the lines span
			// the full plot width.
			if ( OnHandle( x, y ) )
				return Cursors.SizeNS;

			return null;
		}

        /// <summary>
        /// Gets or sets the default line color.  (0, 32, 96)
        /// </summary>
        [DefaultOverridable(true)]
        [PropertyConfig( "Line Color",
            "The color to draw the lines.", 0 )]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

		/// <summary>
		/// Gets or sets the default line thickness.  (1)
		/// </summary>
		[DefaultValue( 1 ), DefaultOverridable(true)]
		[PropertyConfig( "Thickness",
			"The thickness of the line.", 1, MinValue = 0, MaxValue = 7 )]
		public int Thickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}

		/// <summary>
		/// Gets or sets where to display the scale labels.  (Both)
		/// </summary>
        [DefaultValue( DrawingUtil.PriceLabelPosition.Both ), DefaultOverridable(true)]
		[PropertyConfig( "Label Position",
			"Where to display the scale labels.", 1 )]
        public DrawingUtil.PriceLabelPosition ShowLabels
		{
			get { return mLabelPosition; }
			set { mLabelPosition = value; }
		}

		/// <summary>
		/// Gets or sets the desired custom divisions to show on the fixed scale.
		/// </summary>
		[DefaultValue( "38.2, 50, 61.8" ), DefaultOverridable(true)]
		[PropertyConfig( "Custom Divisions",
			"Comma-separated list of custom divisions to render the scale.", 0 )]
		public string CustomDivisions
		{
			get { return mCustomDivs; }
			set
			{
			    mCustomDivs = value;
			    // Setting the text rebuilds the parsed list right away, so painting always uses
			    // the latest entry.
			    ParseAndSetCustomDivisions();
			}
		}
		void ParseAndSetCustomDivisions()
		{
            mDivisions.Clear();
			// Whitespace around the tokens is tolerated by Double.Parse. Values are percentages
			// parsed with the invariant culture, so "38.2" is stored as 0.382.
			string [] toks = mCustomDivs.Split( new char[] {','} );
			foreach ( string tok in toks )
			{
				try
				{
				    double val = Double.Parse( tok, System.Globalization.CultureInfo.InvariantCulture );
                    mDivisions.Add( val / 100 );
				} catch
				{
					Tracing.InfoTrace( "FixedScale.ParseAndSetCustomDivisions(), Invalid div specification: '{0}'", tok );
				}
			}
		}

		/// <summary>
		/// When the user moves an object handle, the editor calls the UserObject's MoveHandle method
		/// to gives the UserObject an opportunity to move the specified Handle as well as reposition any
		/// AnchorPoints that are affected.
		/// </summary>
		/// <param name="handle">Handle identifier.</param>
		/// <param name="newpos">Coordinates where the user points the mouse.</param>
		/// <param name="newpt">Anchor point representing the mouse position.</param>
		protected override void OnMoveHandle( IObjectHandle handle, Point newpos, AnchorPoint newpt )
		{
		    int id = (int) handle.Id();
			// The anchor is recomputed from the mouse position instead of using newpt.
			AnchorPoint ap = GetPositionAnchorPoint( newpos.X, newpos.Y );

			switch ( id )
			{
				// Ids 1 and 2 match the handles registered in OnPaint for the 0 and 1 stops. Any
				// other id leaves the points unchanged.
				case 1:
					Points[ 0 ] = ap;
					break;
				case 2:
					Points[ 1 ] = ap;
					break;
			}
		}
    } // class FixedScale
} // namespace DALLEDEX.T4Chart.UserObjects
