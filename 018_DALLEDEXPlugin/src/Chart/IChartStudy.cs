using System;
using System.Collections.Generic;

namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Allows interacts with chart studies.
   /// </summary>
    public interface IChartStudy
    {
      /// <summary>
      /// The handler for when a study has been updated, thus invoking a redraw.
      /// </summary>
      event EventHandler<StudyUpdatedEventArgs> StudyUpdated;

      /// <summary>
      /// Gets the name of the study.
      /// </summary>
      string StudyName { get; }

      /// <summary>
      /// Gets the number of preceeding intervals required to obtain during an update.
      /// In other words, this value gives the chart an idea of how much prior look back
      /// data is needed.  -1 indicates the study itself does not specify a value and
      /// the chart must use an infinite look back to enable values to run continously.
      /// </summary>
      int PreceedingIntervals { get; }

      /// <summary>
      /// Perform a study computation.
      /// </summary>
      void ComputeStudy(IUpdateArgs args);

      /// <summary>
      /// Provides access to data used by a study.
      /// </summary>
      DataSeries Data { get; }

      /// <summary>
      /// Provides access to a study's scale configuration.
      /// </summary>
      ValueScaleConfig ValueScaleConfig { get; }

      /// <summary>
      /// Obtains a collection of formatted strings that describe a point in time in the study data.
      /// </summary>
      IEnumerable<Summary> GetSummaries(ISummaryArgs args);

      /// <summary>
      /// Renders a study.
      /// </summary>
      void RenderStudy(RenderArgs p);
   }
}
