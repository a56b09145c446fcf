namespace DALLEDEX.T4Chart.UserObjects
{
	using System.Drawing.Drawing2D;

	using DALLEDEX;
	using DALLEDEX.T4Grid;
	using DALLEDEX.T4Grid.Configuration;
	using DALLEDEX.T4Grid.Types;

	/// <summary>
	/// Draws a set of adjustable speed lines on the chart.
	/// </summary>
	[Configurable("Speed Lines", "Draws a set of adjustable speed lines on the chart.", UserDefaults = false)]
	class SpeedLines : FanLines
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="chart"></param>
		/// <param name="market"></param>
		/// <param name="startpt"></param>
		/// <param name="endpt"></param>
		/// <param name="active"></param>
		public SpeedLines(ChartPanel chart, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
			: base(chart, market, startpt, endpt, active)
		{
			// Two speed lines are drawn at one third and two thirds. This replaces whatever Angles
			// the FanLines base set, and it runs after the base constructor.
			this.Angles = new double[] { 1.0 / 3, 2.0 / 3 };
		} // SpeedLines
	} // SpeedLines
} // DALLEDEX.T4Chart.UserObjects
