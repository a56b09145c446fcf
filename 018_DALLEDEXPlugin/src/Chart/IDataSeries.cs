using System.Collections.Generic;

namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Describes the data series.
   /// </summary>
   /// <typeparam name="T">The datapoint type.</typeparam>
   public interface IDataSeries<T> : IEnumerable<T>
   {
      /// <summary>
      /// Gets the number of data points in the series.
      /// </summary>
      int Count { get; }
      
      /// <summary>
      /// Gets a data point index.
      /// </summary>
      T this[int index] { get; }
   }
}
