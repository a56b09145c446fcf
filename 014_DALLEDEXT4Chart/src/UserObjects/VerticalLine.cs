/*
 * Draws a vertical line at one anchor's time across the full plot height, with color and thickness
 * exposed through IConfigurable. Only the first of the given points is kept. When created active,
 * the line is complete at once and starts in a handle drag, so it follows the mouse until release.
 * A handle drag replaces the anchor with the point under the mouse. The value range spans all
 * doubles.
 */
using System;
using System.Drawing;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.UserObjects
{
    [ConfigurableAttribute("Vertical Line", "Draws a fixed vertical line on the chart.", UserDefaults = true)]
    internal class VerticalLine : UserObject, IConfigurable
    {
        private Color mLineColor = Color.LightBlue;
        private int mLineThickness = 2;

        public VerticalLine()
        {
        }

        /// <summary>
        /// Only points[0] is passed to the base, so the object holds a single anchor.
        /// </summary>
        public VerticalLine(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active) :
            base(panel, market, new AnchorPoint[] { points[0] }, active ? new ObjectHandle(new Point(0, 0), 1) : null)
        {
        }

        public string ObjectName
        {
            get
            {
                return "VerticalLine";
            }
        }

        string IConfigurable.ObjectId
        {
            get
            {
                return Guid;
            }
        }

        public string Category
        {
            get
            {
                return "UserObject";
            }
        }

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        public override ChartTool Type
        {
            get { return ChartTool.VerticalLine; }
        }

        protected override void OnPaint(PaintArgs p)
        {
            Point pos = GetAnchorPointPosition(Points[0]);

            // Nothing is drawn or registered when the time lies outside the plot horizontally, so
            // the line cannot be hit there.
            if (pos.X < p.PlotRect.Left || pos.X > p.PlotRect.Right)
                return;

            // The pen is added to the collection, which disposes it when the block ends.
            using (DisposableCollection disposables = new DisposableCollection())
            {
                Point startpt = new Point(pos.X, (int)p.PlotRect.Top);
                Point endpt = new Point(pos.X, (int)p.PlotRect.Bottom);

                Pen pen = new Pen(mLineColor);
                pen.Width = mLineThickness;
                disposables.Add(pen);

                p.Graphics.DrawLine(pen, startpt, endpt);

                // Handle markers are drawn at the top and bottom of the line in the Selected,
                // GroupSelected and Highlighted states.
                if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected || ObjectState == ObjectState.Highlighted)
                {
                    IObjectHandle startHandle = new ObjectHandle(startpt, 1);
                    IObjectHandle endHandle = new ObjectHandle(endpt, 2);

                    startHandle.PaintHandle(p.Graphics, ObjectState);
                    endHandle.PaintHandle(p.Graphics, ObjectState);
                }

                // Registering the segment's region lets HitTest find the line after each paint.
                RegisterObjectRegion(new LineRegion(startpt, endpt));
            }
        }

        /// <summary>
        /// The line has one anchor, so any handle, and newpos, lead to the same result: the anchor
        /// becomes the mouse's anchor point.
        /// </summary>
        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            Points[0] = newpt;
        }

        /// <summary>
        /// Reports the full double range, since the line has no single value of its own.
        /// </summary>
        public override DALLEDEX.T4Grid.Types.Range<double> ValueRange
        {
            get
            {
                return DALLEDEX.T4Grid.Types.Range.Of(double.MinValue, double.MaxValue);
            }
        }

        #region Configurable

        [PropertyConfigAttribute("Line Color", "The color to draw the line.", 0)]
        [System.ComponentModel.DefaultValueAttribute(typeof(Color), "LightBlue")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get
            {
                return mLineColor;
            }

            set
            {
                mLineColor = value;
            }
        }

        /// <summary>
        /// The 0 to 5 limit is declared only in the attribute; the setter stores whatever value it
        /// is given.
        /// </summary>
        [PropertyConfigAttribute("Thickness", "The thickness of the line.", 1, MinValue = 0, MaxValue = 5)]
        [System.ComponentModel.DefaultValueAttribute(2)]
        [DefaultOverridable(true)]
        public int Thickness
        {
            get
            {
                return mLineThickness;
            }

            set
            {
                mLineThickness = value;
            }
        }

        #endregion
    }
}
