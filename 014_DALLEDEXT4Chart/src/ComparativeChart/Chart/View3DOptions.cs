/*
 * Holds a chart's 3D view settings and exposes them to the configuration system through
 * IConfigurable and the property attributes. Each int setter clamps its value into a fixed range.
 * The object reports the name "3D View" and the category "Chart", and its id is made once per
 * instance.
 */
using System;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Configuration;
using System.ComponentModel;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
	[Configurable("3D View", "3D view options.")]
	internal sealed class View3DOptions : IConfigurable
	{
		#region Constructor

		public View3DOptions()
		{
		}

		#endregion
		#region Public Properties

		[PropertyConfig("View Angle", "", MinValue=-90, MaxValue=90)]
		[UserLevel(ConfigUserLevel.Developer)]
		[DefaultValue(45)]
		public int Angle
		{
			get { return mAngle; }
			// The value is clamped to 0 through 90, so -30 is stored as 0 and 120 as 90.
			set { mAngle = Math.Min(90, Math.Max(0, value)); }
		}

		[PropertyConfig("Bar Depth", "Bar depth as a percentage of bar width.", MinValue=0, MaxValue=150)]
		[UserLevel(ConfigUserLevel.Developer)]
		[DefaultValue(40)]
		public int BarDepth
		{
			get { return mBarDepth; }
			// The value is clamped to 0 through 150, so 200 is stored as 150 and -5 as 0.
			set { mBarDepth = Math.Min(150, Math.Max(0, value)); }
		}

		[PropertyConfig("Depth Margin", "Margin from scale edge to front/back of first/last bar.", MinValue=0, MaxValue=150)]
		[UserLevel(ConfigUserLevel.Developer)]
		[DefaultValue(15)]
		public int DepthMargin
		{
			get { return mDepthMargin; }
			set { mDepthMargin = Math.Min(150, Math.Max(0, value)); }
		}

		[PropertyConfig("Depth Spacing", "Z-Axis spacing between bars as a percentage of bar width.", MinValue=0, MaxValue=150)]
		[UserLevel(ConfigUserLevel.Developer)]
		[DefaultValue(30)]
		public int DepthSpacing
		{
			get { return mDepthSpacing; }
			set { mDepthSpacing = Math.Min(150, Math.Max(0, value )); }
		}

		#endregion
		#region IConfigurable Members

		public string ObjectName
		{
			get { return "3D View"; }
		}

		public string ObjectId
		{
			// The Guid is created when the object is built, so the id stays the same for the life
			// of the object and differs between instances.
			get { return mId.ToString(); }
		}

		public string Category
		{
			get { return "Chart"; }
		}

		public bool FilterProperty(string propertyname)
		{
			// No property name is filtered, and IsEnabled below returns true for every name.
			return false;
		}

		public bool IsEnabled(string propertyname)
		{
			return true;
		}

		#endregion
		#region Private Data

		private Guid mId = Guid.NewGuid();

		private int mAngle = 45;
		private int mBarDepth = 40;
		private int mDepthMargin = 30;
		private int mDepthSpacing = 15;

		#endregion
	} /* View3DOptions */
}
