namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
  /// <summary>
  /// class BarOptions
  /// </summary>
  internal sealed class BarOptions
  {
	  /// <summary>
	  /// The setters accept any value without range checks.
	  /// </summary>
	  private int mCategorySpacing = 50;
	  private int mBarOverlap = 0;

	  /// <summary>
	  /// Gets or sets the CategorySpacing. 
	  /// </summary>
	  public int CategorySpacing
	  {
		  get { return mCategorySpacing; }
		  set { mCategorySpacing = value; }
	  }
	  /// <summary>
	  /// Gets or sets the BarOverlap. 
	  /// </summary>
	  public int BarOverlap
	  {
		  get { return mBarOverlap; }
		  set { mBarOverlap = value; }
	  }
  }
}
