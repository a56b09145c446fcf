using System;

namespace DALLEDEX.Plugin.Chart
{
  /// <summary>
  /// Raised by a study to request either a repaint only or a full recomputation of its series.
  /// </summary>
  public class StudyUpdatedEventArgs : EventArgs
  {
    /// <summary>
    ///  Refresh - notification that underlying data has been updated and the ui should repaint
    ///  Recompute - notification that the indicator should recompute its underlying value series
    /// </summary>
    public enum UpdateType
    {
      /// <summary>
      /// Only a repaint is needed; the computed values are still valid.
      /// </summary>
      Refresh,
      Recompute,
      // the host's names for the two
      RefreshPanel = Refresh,
      RecomputeStudy = Recompute
    }

    public UpdateType Update { get; }

    public StudyUpdatedEventArgs(UpdateType update)
    {
      Update = update;
    }
  }
}
