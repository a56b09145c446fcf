namespace DALLEDEX.T4Chart.ChartData
{
   #region Using

   using System;
   using System.Collections.Generic;
   using System.Collections;
   
   using DALLEDEX.T4Grid;
   using DALLEDEX.T4Grid.Types;

   using DALLEDEX.T4Chart.DataProvider;

   #endregion

   /// <summary>
   /// A contiguous set of time ordered data points
   /// </summary>
   internal sealed class DataSeries : IDataSource, IEnumerable, IDisposable
   {
      #region Events

      /// <summary>
      /// Raised when this instance is updated
      /// </summary>
      public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

      /// <summary>
      /// Raised when this instance needs to check to see if this instance is subscribed to the query
      /// </summary>
      /// remarks>We need to do this as s port of trying to optimise the population of this instance
      /// with only the data that is required - unfortunately we cannot just rely on just having
      /// queries being submitted with the specific requirements for the portion of history required
      /// for a given chart because of the fact that the contents of the chart can vary</remarks>
      public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;

      #endregion
      
      #region Construction

      /// <summary>
      /// Constructor
      /// </summary>
      public DataSeries()
      {
         // The comparer orders points by time, which keeps the set time ordered with at most one
         // point per time.
         mData = new TreeSet<IDataPointValue>(new DataPointComparer());
      }

      #endregion

      #region Methods

      /// <summary>
      /// Dispose the instance
      /// </summary>
      public void Dispose()
      {
         if (!mIsDisposed)
         {
            mIsDisposed = true;

            UnsubscribeAll();
         }
      }

      /// <summary>
      /// The number of elements
      /// </summary>
      public int Count
      {
         get
         {
            return mData.Count;
         }
      }

      /// <summary>
      /// Retrieve the item at the specific index
      /// </summary>
      /// <param name="index"></param>
      /// <returns></returns>
      public IDataPointValue this[int index]
      {
         get
         {
            return mData[index];
         }
      }

      /// <summary>
      /// Retrieve the element that exactly matches the specified data time or null if there is no exact match
      /// </summary>
      public IDataPointValue this[DateTime dt]
      {
         get
         {
            return mData.FindItem(dt);
         }
      }

      /// <summary>
      /// Return the range of the values contained - the purpose of this is
      /// to be used when we need to pass this instance to a charting agent so they know what scale to utilize
      /// </summary>
      public Range<double> SeriesValueRange
      {
         get
         {
            // A new Range is returned, made from the cached start and end.
            return new Range<double>(mSeriesValueRange.Start, mSeriesValueRange.End);
         }
      }

      /// <summary>
      /// Return the time range of this series
      /// </summary>
      public TimeRange SeriesTimeRange
      {
         get
         {
            TimeRange range = TimeRange.Empty;

            // The set is time ordered, so the first and last items give the full time span of the
            // series.
            if (Count > 0)
            {
               IDataPoint first = GetFirstItem();
               IDataPoint last = GetLastItem();

               if (first != null)
               {
                  range = range.Expanded(first.Time);
               }

               if (last != null)
               {
                  range = range.Expanded(last.Time);
               }
            }

            return range;
         }
      }

      /// <summary>
      /// Indicate the collection is about to be modified - if a update event is triggered it will be registered but not fired
      /// </summary>
      public void BeginUpdate()
      {
         mBeginUpdateCounter++;
      }

      /// <summary>
      /// Indicate the collection has been modified - a pending update event will be fired if there is one.
      /// </summary>
      public void EndUpdate()
      {
         // Begin and End calls must be paired. An extra EndUpdate takes the counter below zero,
         // and after that neither the pending event nor the range rebuild will ever happen.
         mBeginUpdateCounter--;

         if (mBeginUpdateCounter == 0)
         {
            // If we do not have any calculated value range info then build it - this is a bit of an expensive call so we
            // do it once once all the data has been added
            if (mSeriesValueRange.IsEmpty)
            {
               UpdateSeriesValues();
            }

            // Only one merged event is raised for everything that changed while the update was
            // open. OnDataUpdated clears the pending args after it fires.
            if (mPendingUpdateEventArgs != null)
            {
               OnDataUpdated(mPendingUpdateEventArgs.UpdateType, mPendingUpdateEventArgs.LiveUpdateTimeRange, mPendingUpdateEventArgs.HistoricalUpdateTradeDateRange);
            }
         }
      }

      /// <summary>
      /// Add the specified datapoint to this instance
      /// </summary>
      /// <param name="pt"></param>
      public void AddDataPoint(IDataPointValue pt)
      {
         DataSeriesUpdateType updateType = DataSeriesUpdateType.NewHistory;

         IDataPoint last = mData.GetLastItem();

         // A point at the same time as the current last point is treated as a live trade update.
         // Any other time, including a point earlier than the last one, is reported as history.
         if (last != null && last.Time == pt.Time)
         {
            updateType = DataSeriesUpdateType.NewLiveTrades;
         }

         // See if we already have a value at the same time
         IDataPointValue match = mData.FindItem(pt.Time);

         if (match != null)
         {
            // The old point is removed before the new one is added, so the set never holds two
            // points with the same time. The order is needed because the comparer orders points
            // only by time.
            mData.Remove(match);
            mData.Add(pt);

            // If there's a match then the original point may have had a value range boundary, and if the new
            // has a different value this may change the value range
            if ((match.Value == mSeriesValueRange.End && match.Value > pt.Value) ||
                 (match.Value == mSeriesValueRange.Start && match.Value < pt.Value))
            {
               // The original had one of the significant extreme values but the new data may no longer set one
               mSeriesValueRange = Range<double>.Empty;
               UpdateSeriesValues();
            }
            else
            {
               // Any other replacement either leaves the extremes unchanged or pushes them
               // outward, so expanding by the new value is enough.
               UpdateSeriesValues(pt);
            }
         }
         else
         {
            mData.Add(pt);
            UpdateSeriesValues(pt);
         }

         OnDataUpdated(updateType, new TimeRange(pt.Time), DateRange.Empty);
      }

      /// <summary>
      /// Remove the specific data point.
      /// </summary>
      /// <param name="pt"></param>
      public void RemoveDataPoint(IDataPointValue pt)
      {
         DataSeriesUpdateType updateType = DataSeriesUpdateType.NewHistory;

         IDataPoint last = mData.GetLastItem();

         if (last != null && last.Time == pt.Time)
         {
            updateType = DataSeriesUpdateType.NewLiveTrades;
         }

         mData.Remove(pt);

         // If we removed one of the boundary cases then we need to recalculate the series
         if (pt.Value == mSeriesValueRange.End ||
            pt.Value == mSeriesValueRange.Start)
         {
            // UpdateSeriesValues returns early while an update is open. Setting the range to Empty
            // first means EndUpdate will see it is empty and rebuild it then.
            mSeriesValueRange = Range<double>.Empty;
            UpdateSeriesValues();
         }

         OnDataUpdated(updateType, new TimeRange(pt.Time), DateRange.Empty);
      }

      /// <summary>
      /// All data later than the specified date is removed.
      /// </summary>
      /// <param name="purgeTime"></param>
      public void PurgePointsFollowing(DateTime purgeTime)
      {
         // We remove in reverse order
         IDataPointValue pt = mData.GetLastItem();

         bool removed = false;

         // Removal runs from the end backwards, one point at a time, so the loop can stop at the
         // first point at or before purgeTime. An empty set ends the loop at once. Unlike the
         // other changes, this raises no update event.
         while (pt != null && pt.Time > purgeTime)
         {
            mData.Remove(pt);

            removed = true;

            pt = mData.GetLastItem();
         }

         if (removed)
         {
            mSeriesValueRange = Range<double>.Empty;
            UpdateSeriesValues();
         }
      }

      /// <summary>
      /// Clear all data held in this series
      /// </summary>
      public void Clear()
      {
         // The range is set directly to Empty instead of being rebuilt, because there is no data
         // left.
         mData.Clear();
         mSeriesValueRange = Range<double>.Empty;

         OnDataUpdated(DataSeriesUpdateType.Cleared, TimeRange.Empty, DateRange.Empty);
      }

      /// <summary>
      /// Return the specified data point elements between the specified time range
      /// </summary>
      /// <param name="range"></param>
      /// <returns></returns>
      public IEnumerable<IDataPoint> PointsBetween(TimeRange range)
      {
         return mData.FindRange(range.StartTime, range.EndTime, RangeType.ClosedOpen);
      }

      /// <summary>
      /// Return the specified data point elements between the specified time range with the optional range type
      /// </summary>
      /// <param name="range"></param>
      /// <param name="rangetype"></param>
      /// <returns></returns>
      /// <returns></returns>
      public IEnumerable<IDataPoint> PointsBetween(TimeRange range, RangeType rangetype)
      {
         // Any range type other than Closed is treated as ClosedOpen.
         RangeType sortMode = rangetype == RangeType.Closed ? RangeType.Closed : RangeType.ClosedOpen;
         return mData.FindRange(range.StartTime, range.EndTime, sortMode);
      }

      /// <summary>
      /// Get the item that is nearest to the specified point
      /// </summary>
      /// <param name="dt"></param>
      /// <returns></returns>
      public IDataPointValue GetNearestItem(DateTime dt)
      {
         return mData.FindClosestItem(dt);
      }

      /// <summary>
      /// Get the closest item with a time greater than the specified time or null
      /// </summary>
      /// <param name="dt"></param>
      public IDataPointValue GetClosestGreaterItem(DateTime dt)
      {
         return mData.FindClosestGreaterItem(dt);
      }

      /// <summary>
      /// Get the closest item with a time smaller than the specified time or null
      /// </summary>
      /// <param name="dt"></param>
      /// <returns></returns>
      public IDataPointValue GetClosestSmallerItem(DateTime dt)
      {
         return mData.FindClosestSmallerItem(dt);
      }

      public IDataPointValue GetPreceedingItem(DateTime dt)
      {
         return mData.FindPreviousItem(dt);
      }

      public IDataPointValue GetNextItem(DateTime dt)
      {
         return mData.FindNextItem(dt);
      }

      public IDataPointValue GetFirstItem()
      {
         return mData.GetFirstItem();
      }

      public IDataPointValue GetLastItem()
      {
         return mData.GetLastItem();
      }

      /// <summary>
      /// Get the maximum and minimum values of the series between the specified range
      /// </summary>
      /// <param name="range"></param>
      /// <returns></returns>
      public Range<double> GetValueRange(TimeRange range)
      {
         if (range.IsEmpty ||
             mData.Count == 0)
         {
            return Range<double>.Empty;
         }
         // If the query covers the whole series, the cached range is returned and no scan is done.
         // This cache is Empty while updates are open.
         if (range.Equals(SeriesTimeRange))
         {
            return mSeriesValueRange;
         }

         bool initialised = false;
         // These starting values are never compared. The first point in range seeds both of them,
         // so series made up only of negative values still give the right minimum.
         double maxvalue = 0;
         double minvalue = 0;

         // Closed means both ends are included, unlike PointsBetween(range), which excludes the
         // end time.
         foreach (IDataPointValue value in mData.FindRange(range.StartTime, range.EndTime, RangeType.Closed))
         {
            if (initialised)
            {
               maxvalue = Math.Max(value.Value, maxvalue);
               minvalue = Math.Min(value.Value, minvalue);
            }
            else
            {
               maxvalue = value.Value;
               minvalue = value.Value;
               initialised = true;
            }
         }

         // If the range covers no points, Empty is returned rather than a range of [0,0].
         if (!initialised)
         {
            return Range<double>.Empty;
         }
         else
         {
            return new Range<double>(minvalue, maxvalue);
         }
      }

      public Range<double> GetValueRange(TimeRange range, DataField field)
      {
         if (range.IsEmpty ||
             mData.Count == 0)
         {
            return Range<double>.Empty;
         }

         bool initialised = false;
         double maxvalue = 0;
         double minvalue = 0;

         foreach (IDataPointValue value in mData.FindRange(range.StartTime, range.EndTime, RangeType.Closed))
         {
            object fvalue = field.GetFieldValue(value);

            // Field values that are not doubles, including null, are skipped, so the result covers
            // only the numeric values.
            if (fvalue is double)
            {
               double tvalue = (double)fvalue;

               if (initialised)
               {
                  maxvalue = Math.Max(tvalue, maxvalue);
                  minvalue = Math.Min(tvalue, minvalue);
               }
               else
               {
                  maxvalue = tvalue;
                  minvalue = tvalue;
                  initialised = true;
               }
            }
         }

         if (!initialised)
         {
            return Range<double>.Empty;
         }
         else
         {
            return new Range<double>(minvalue, maxvalue);
         }
      }

      [Obsolete("Remove use of this")]
      public Range<int> GetIndexRange(TimeRange timerange)
      {
         if (timerange.IsEmpty)
         {
            return default(Range<int>);
         }

         // FindIndexOf returning -1 is widened to the series edge: a missing start becomes 0 and a
         // missing end becomes Count-1. With an empty set, e becomes -1.
         int s = mData.FindIndexOf(timerange.StartTime);
         int e = mData.FindIndexOf(timerange.EndTime);

         if (s == -1)
         {
            s = 0;
         }

         if (e == -1)
         {
            e = mData.Count - 1;
         }

         return new Range<int>(s, e);
      }

      /// <summary>
      /// Fire the updated event
      /// </summary>
      /// <param name="updatetype"></param>
      /// <param name="liveupdaterange"></param>
      /// <param name="histupdaterange"></param>
      private void OnDataUpdated(DataSeriesUpdateType updatetype, TimeRange liveupdaterange, DateRange histupdaterange)
      {
         // Ignore provider update events when disposed
         if (!mIsDisposed && DataSourceUpdated != null)
         {
            try
            {
               // While updates are open, each change is merged into a single pending args object
               // instead of being raised straight away.
               if (mBeginUpdateCounter > 0)
               {
                  // Accumulate until the update counter is decremented (EndUpdate())
                  if (mPendingUpdateEventArgs != null)
                  {
                     mPendingUpdateEventArgs = DataSeriesUpdatedEventArgs.MergeArgs(mPendingUpdateEventArgs, new DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange));
                  }
                  else
                  {
                     mPendingUpdateEventArgs = new DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange);
                  }
               }
               else
               {
                  DataSourceUpdated(this, new DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange));

                  mPendingUpdateEventArgs = null;
               }
            }
            catch (Exception e)
            {
               // An exception from a handler is logged and not passed on, so one faulty listener
               // cannot break the change that raised the event.
               Tracing.ErrorTrace("DataSeries.OnDataUpdated(), [{0}], DataSourceUpdated event handler caused an exception to be thrown: {1}", this, e);
            }
         }
      }

      /// <summary>
      /// Called when this series is disposed - inform any event subscribers that we no longer care about getting updates
      /// </summary>
      private void UnsubscribeAll()
      {
         if (CheckSubscription != null)
         {
            try
            {
               // Tells the subscription owners that this series is being released. After that, all
               // handlers are detached so that no further events reach them.
               CheckSubscription(this, new CheckSubscriptionEventArgs(this, DataSeriesSubscriptionType.Unsubscribed));
            }
            catch (Exception e)
            {
               Tracing.ErrorTrace("DataSeries.OnCheckSubscription(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e);
            }
         }

         DataSourceUpdated = null;
         CheckSubscription = null;
      }

      /// <summary>
      /// Update the value range of the series
      /// </summary>
      private void UpdateSeriesValues()
      {
         // Delay calculation if not all data has been added yet
         if (mBeginUpdateCounter > 0)
         {
            return;
         }

         mSeriesValueRange = Range<double>.Empty;

         foreach (IDataPointValue pt in mData)
         {
            if (mSeriesValueRange.IsEmpty)
            {
               // The first point sets a zero-width range, and each later point widens it. With
               // values 12, 9 and 15 the result is [9,15].
               mSeriesValueRange = DALLEDEX.T4Grid.Types.Range.Of(pt.Value, pt.Value);
            }
            else
            {
               mSeriesValueRange = mSeriesValueRange.Expanded(pt.Value);
            }
         }
      }

      /// <summary>
      /// Update the value range based on the new value
      /// </summary>
      /// <param name="pt"></param>
      private void UpdateSeriesValues(IDataPointValue pt)
      {
         // An Empty range could mean a pending or cleared state, so a full rebuild is done instead
         // of expanding from nothing.
         if (mSeriesValueRange.IsEmpty)
         {
            UpdateSeriesValues();
         }
         else
         {
            mSeriesValueRange = mSeriesValueRange.Expanded(pt.Value);
         }
      }

      /// <summary>
      /// Check the subscription state of this instance
      /// </summary>
      /// <returns></returns>
      public DataSeriesSubscriptionType GetSubscriptionState()
      {
         if (null != CheckSubscription)
         {
            try
            {
               // The args start out as Subscribed, and a handler may change this. If there are no
               // handlers, or a handler throws, the result is Unsubscribed.
               CheckSubscriptionEventArgs e = new CheckSubscriptionEventArgs(this, DataSeriesSubscriptionType.Subscribed);

               CheckSubscription(this, e);

               return e.Subscription;
            }
            catch (Exception e)
            {
               Tracing.ErrorTrace("DataSeries.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e);
            }
         }

         return DataSeriesSubscriptionType.Unsubscribed;
      }

      #endregion

      #region Data
      
      private TreeSet<IDataPointValue> mData = null;
      private Range<double> mSeriesValueRange = Range<double>.Empty;   // The maximum and minimum value range values
      private int mBeginUpdateCounter = 0;
      private bool mIsDisposed = false;
      private DataSeriesUpdatedEventArgs mPendingUpdateEventArgs = null;

      #endregion
      
     IDataSourceValue IDataSource.this[int index]
      {
         get
         {
            // The as-cast gives null when a stored point is not an IDataSourceValue.
            return this[index] as IDataSourceValue;
         }
      }

      IDataSourceValue IDataSource.this[DateTime dt]
      {
         get
         {
            return this[dt] as IDataSourceValue;
         }
      }

      TimeRange IDataSource.TimeRange
      {
         get
         {
            return this.SeriesTimeRange;
         }
      }

      IDataSourceValue IDataSource.GetFirstItem()
      {
         return this.GetFirstItem() as IDataSourceValue;
      }
      
      /// <summary>
      /// Return the last element stored
      /// </summary>
      /// <returns></returns>
      IDataSourceValue IDataSource.GetLastItem()
      {
         return this.GetLastItem() as IDataSourceValue;
      }

      IDataSourceValue IDataSource.GetNextItem(DateTime dt)
      {
         return this.GetNextItem(dt) as IDataSourceValue;
      }

      IDataSourceValue IDataSource.GetPreceedingItem(DateTime dt)
      {
         return this.GetPreceedingItem(dt) as IDataSourceValue;
      }

      IDataSourceValue IDataSource.GetNearestItem(DateTime dt)
      {
         return this.GetNearestItem(dt) as IDataSourceValue;
      }

      IEnumerable IDataSource.GetPointsBetween(TimeRange range, RangeType rangetype)
      {
         return this.PointsBetween(range, rangetype);
      }

      #region IEnumerable Members

      public IEnumerator GetEnumerator()
      {
         return mData.GetEnumerator();
      }

      #endregion
   }

   /// <summary>
   /// Enumerates over a data series using the binary search method
   /// </summary>
   internal sealed class DataSeriesEnumerator : IEnumerator
   {
      #region Construction and Destruction

      public DataSeriesEnumerator(ArrayList values, TimeRange range)
      {
         mValues = values;
         mTimeRange = range;
      }

      #endregion

      #region Public methods

      /// <summary>
      /// Implementation of IEnumerator::Reset()
      /// </summary>
      public void Reset()
      {
         mCurrent = -1;
      }

      /// <summary>
      /// Implementation of IEnumerator::Current getter
      /// </summary>
      public object Current
      {
         get
         {
            // -1 means MoveNext has not been called yet, or Reset was called; Count means the walk
            // has finished.
            if (mCurrent == -1 || mCurrent >= mValues.Count)
            {
               throw new InvalidOperationException("The enumerator is positioned before the first element of the collection or after the last element.");
            }

            return mValues[mCurrent];
         }
      }

      /// <summary>
      /// Implementation of IEnumerator::MoveNext()
      /// </summary>
      /// <returns></returns>
      public bool MoveNext()
      {
         // Once the walk has ended, mCurrent is at Count, and this check stops it from advancing
         // any further.
         if (mValues.Count == 0 || mCurrent >= mValues.Count)
         {
            return false;
         }

         if (mCurrent == -1)
         {
            // ArrayList.BinarySearch returns the bitwise complement of the insertion index when
            // there is no exact match, so ~mCurrent is the first element later than the start
            // time. For example, -3 becomes 2.
            mCurrent = mValues.BinarySearch(mTimeRange.StartTime, new DataPointComparer());
               
            if (mCurrent < 0)
            {
               mCurrent = ~mCurrent;

               if (mCurrent >= mValues.Count)
               {
                  return false;
               }
            }
         }
         else
         {
            mCurrent++;
            
            if (mCurrent >= mValues.Count)
            {
               return false;
            }
         }

         IDataPoint pt = (IDataPoint)mValues[mCurrent];

         // The values are time ordered, so the first point outside the range ends the walk.
         // Setting mCurrent to Count makes every later MoveNext and Current call behave as though
         // the enumerator has passed the end.
         if (!mTimeRange.Contains(pt.Time))
         {
            mCurrent = mValues.Count;

            return false;
         }

         return true;
      }

      #endregion

      private ArrayList mValues = null;
      private TimeRange mTimeRange;
      private int mCurrent = -1;
   }

   /// <summary>
   /// A generic form of DataSeries that behaves the same way, storing points of type T.
   /// </summary>
   internal sealed class DataSeries<T> : IDataSource, IDisposable, IEnumerable<T> where T : IDataPointValue
   {
      #region Events

      /// <summary>
      /// Raised when this instance is updated
      /// </summary>
      public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

      /// <summary>
      /// Raised when this instance needs to check to see if this instance is subscribed to the query
      /// </summary>
      /// remarks>We need to do this as s port of trying to optimise the population of this instance
      /// with only the data that is required - unfortunately we cannot just rely on just having
      /// queries being submitted with the specific requirements for the portion of history required
      /// for a given chart because of the fact that the contents of the chart can vary</remarks>
      public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;

      #endregion

      #region Construction

      /// <summary>
      /// Constructor
      /// </summary>
      public DataSeries()
      {
         mData = new TreeSet<T>(new DataPointComparer<T>());
      }

      #endregion

      #region Methods

      /// <summary>
      /// Dispose the instance
      /// </summary>
      public void Dispose()
      {
         if (!mIsDisposed)
         {
            mIsDisposed = true;

            UnsubscribeAll();
         }
      }

      /// <summary>
      /// The number of elements
      /// </summary>
      public int Count
      {
         get
         {
            return mData.Count;
         }
      }

      /// <summary>
      /// Retrieve the item at the specific index
      /// </summary>
      /// <param name="index"></param>
      /// <returns></returns>
      public T this[int index]
      {
         get
         {
            return mData[index];
         }
      }

      /// <summary>
      /// Retrieve the element that exactly matches the specified data time or null if there is no exact match
      /// </summary>
      public IDataPointValue this[DateTime dt]
      {
         get
         {
            return mData.FindItem(dt) as IDataPointValue;
         }
      }

      /// <summary>
      /// Return the range of the values contained - the purpose of this is
      /// to be used when we need to pass this instance to a charting agent so they know what scale to utilize
      /// </summary>
      public Range<double> SeriesValueRange
      {
         get
         {
            return new Range<double>(mSeriesValueRange.Start, mSeriesValueRange.End);
         }
      }

      /// <summary>
      /// Return the time range of this series
      /// </summary>
      public TimeRange SeriesTimeRange
      {
         get
         {
            TimeRange range = TimeRange.Empty;

            if (Count > 0)
            {
               IDataPoint first = GetFirstItem() as IDataPoint;
               IDataPoint last = GetLastItem() as IDataPoint;

               if (first != null)
               {
                  range = range.Expanded(first.Time);
               }

               if (last != null)
               {
                  range = range.Expanded(last.Time);
               }
            }

            return range;
         }
      }

      /// <summary>
      /// Indicate the collection is about to be modified - if a update event is triggered it will be registered but not fired
      /// </summary>
      public void BeginUpdate()
      {
         mBeginUpdateCounter++;
      }

      /// <summary>
      /// Indicate the collection has been modified - a pending update event will be fired if there is one.
      /// </summary>
      public void EndUpdate()
      {
         mBeginUpdateCounter--;

         if (mBeginUpdateCounter == 0)
         {
            // If we do not have any calculated value range info then build it - this is a bit of an expensive call so we
            // do it once once all the data has been added
            if (mSeriesValueRange.IsEmpty)
            {
               UpdateSeriesValues();
            }

            if (mPendingUpdateEventArgs != null)
            {
               OnDataUpdated(mPendingUpdateEventArgs.UpdateType, mPendingUpdateEventArgs.LiveUpdateTimeRange, mPendingUpdateEventArgs.HistoricalUpdateTradeDateRange);
            }
         }
      }

      /// <summary>
      /// Add the specified datapoint to this instance
      /// </summary>
      /// <param name="pt"></param>
      public void AddDataPoint(T pt)
      {
         DataSeriesUpdateType updateType = DataSeriesUpdateType.NewHistory;

         IDataPoint last = mData.GetLastItem() as IDataPoint;

         // A point at the same time as the last point counts as a live trade, and anything else
         // counts as history.
         if (last != null && last.Time == pt.Time)
         {
            updateType = DataSeriesUpdateType.NewLiveTrades;
         }

         // See if we already have a value at the same time
         T match = mData.FindItem(pt.Time);

         if (match != null)
         {
            mData.Remove(match);
            mData.Add(pt);

            // If there's a match then the original point may have had a value range boundary, and if the new
            // has a different value this may change the value range
            if ((match.Value == mSeriesValueRange.End && match.Value > pt.Value) ||
                 (match.Value == mSeriesValueRange.Start && match.Value < pt.Value))
            {
               // The original had one of the significant extreme values but the new data may no longer set one
               mSeriesValueRange = Range<double>.Empty;
               UpdateSeriesValues();
            }
            else
            {
               UpdateSeriesValues(pt);
            }
         }
         else
         {
            mData.Add(pt);
            UpdateSeriesValues(pt);
         }

         OnDataUpdated(updateType, new TimeRange(pt.Time), DateRange.Empty);
      }

      /// <summary>
      /// Remove the specific data point.
      /// </summary>
      /// <param name="pt"></param>
      public void RemoveDataPoint(T pt)
      {
         DataSeriesUpdateType updateType = DataSeriesUpdateType.NewHistory;

         IDataPoint last = mData.GetLastItem() as IDataPoint;

         if (last != null && last.Time == pt.Time)
         {
            updateType = DataSeriesUpdateType.NewLiveTrades;
         }

         mData.Remove(pt);

         // If we removed one of the boundary cases then we need to recalculate the series
         if (pt.Value == mSeriesValueRange.End ||
            pt.Value == mSeriesValueRange.Start)
         {
            mSeriesValueRange = Range<double>.Empty;
            UpdateSeriesValues();
         }

         OnDataUpdated(updateType, new TimeRange(pt.Time), DateRange.Empty);
      }

      /// <summary>
      /// All data later than the specified date is removed.
      /// </summary>
      /// <param name="purgeTime"></param>
      public void PurgePointsFollowing(DateTime purgeTime)
      {
         // We remove in reverse order
         T pt = mData.GetLastItem();

         bool removed = false;

         // Points are removed from the end back to the first point at or before purgeTime. No
         // update event is raised.
         while (pt != null && pt.Time > purgeTime)
         {
            mData.Remove(pt);

            removed = true;

            pt = mData.GetLastItem();
         }

         if (removed)
         {
            mSeriesValueRange = Range<double>.Empty;
            UpdateSeriesValues();
         }
      }

      /// <summary>
      /// Clear all data held in this series
      /// </summary>
      public void Clear()
      {
         mData.Clear();
         mSeriesValueRange = Range<double>.Empty;

         OnDataUpdated(DataSeriesUpdateType.Cleared, TimeRange.Empty, DateRange.Empty);
      }

      /// <summary>
      /// Return the specified data point elements between the specified time range
      /// </summary>
      /// <param name="range"></param>
      /// <returns></returns>
      public IEnumerable<T> PointsBetween(TimeRange range)
      {
         return mData.FindRange(range.StartTime, range.EndTime, RangeType.ClosedOpen);
      }

      /// <summary>
      /// Return the specified data point elements between the specified time range with the optional range type
      /// </summary>
      /// <param name="range"></param>
      /// <param name="rangetype"></param>
      /// <returns></returns>
      /// <returns></returns>
      public IEnumerable<T> PointsBetween(TimeRange range, RangeType rangetype)
      {
         RangeType sortMode = rangetype == RangeType.Closed ? RangeType.Closed : RangeType.ClosedOpen;
         return mData.FindRange(range.StartTime, range.EndTime, sortMode);
      }
      
      /// <summary>
      /// Get the item that is nearest to the specified point
      /// </summary>
      /// <param name="dt"></param>
      /// <returns></returns>
      public T GetNearestItem(DateTime dt)
      {
         return mData.FindClosestItem(dt);
      }

      /// <summary>
      /// Get the closest item with a time greater than the specified time or null
      /// </summary>
      /// <param name="dt"></param>
      public T GetClosestGreaterItem(DateTime dt)
      {
         return mData.FindClosestGreaterItem(dt);
      }

      /// <summary>
      /// Get the closest item with a time smaller than the specified time or null
      /// </summary>
      /// <param name="dt"></param>
      /// <returns></returns>
      public T GetClosestSmallerItem(DateTime dt)
      {
         return mData.FindClosestSmallerItem(dt);
      }

      public T GetPreceedingItem(DateTime dt)
      {
         return mData.FindPreviousItem(dt);
      }

      public T GetNextItem(DateTime dt)
      {
         return mData.FindNextItem(dt);
      }

      public T GetFirstItem()
      {
         return mData.GetFirstItem();
      }

      public T GetLastItem()
      {
         return mData.GetLastItem();
      }

      /// <summary>
      /// Get the maximum and minimum values of the series between the specified range
      /// </summary>
      /// <param name="range"></param>
      /// <returns></returns>
      public Range<double> GetValueRange(TimeRange range)
      {
         if (range.IsEmpty ||
             mData.Count == 0)
         {
            return Range<double>.Empty;
         }
         // If the query covers the whole series, the cached range is returned. This cache is Empty
         // while updates are open.
         if (range.Equals(SeriesTimeRange))
         {
            return mSeriesValueRange;
         }

         bool initialised = false;
         double maxvalue = 0;
         double minvalue = 0;

         foreach (T value in mData.FindRange(range.StartTime, range.EndTime, RangeType.Closed))
         {
            IDataPointValue dataPoint = value as IDataPointValue;
            
            if (initialised)
            {
               maxvalue = Math.Max(dataPoint.Value, maxvalue);
               minvalue = Math.Min(dataPoint.Value, minvalue);
            }
            else
            {
               maxvalue = dataPoint.Value;
               minvalue = dataPoint.Value;
               initialised = true;
            }
         }

         if (!initialised)
         {
            return Range<double>.Empty;
         }
         else
         {
            return new Range<double>(minvalue, maxvalue);
         }
      }

      public Range<double> GetValueRange(TimeRange range, DataField field)
      {
         if (range.IsEmpty ||
            mData.Count == 0)
         {
            return Range<double>.Empty;
         }

         bool initialised = false;
         double maxvalue = 0;
         double minvalue = 0;

         foreach (T value  in mData.FindRange(range.StartTime, range.EndTime, RangeType.Closed))
         {
            IDataPointValue dataPointValue = value as IDataPointValue;

            object fvalue = field.GetFieldValue(dataPointValue);

            if (fvalue is double)
            {
               double tvalue = (double)fvalue;

               if (initialised)
               {
                  maxvalue = Math.Max(tvalue, maxvalue);
                  minvalue = Math.Min(tvalue, minvalue);
               }
               else
               {
                  maxvalue = tvalue;
                  minvalue = tvalue;
                  initialised = true;
               }
            }
         }

         if (!initialised)
         {
            return Range<double>.Empty;
         }
         else
         {
            return new Range<double>(minvalue, maxvalue);
         }
      }

      [Obsolete("Remove use of this")]
      public Range<int> GetIndexRange(TimeRange timerange)
      {
         if (timerange.IsEmpty)
         {
            return default(Range<int>);
         }

         // A missing start index becomes 0 and a missing end index becomes Count-1.
         int s = mData.FindIndexOf(timerange.StartTime);
         int e = mData.FindIndexOf(timerange.EndTime);

         if (s == -1)
         {
            s = 0;
         }

         if (e == -1)
         {
            e = mData.Count - 1;
         }

         return new Range<int>(s, e);
      }

      /// <summary>
      /// Fire the updated event
      /// </summary>
      /// <param name="updatetype"></param>
      /// <param name="liveupdaterange"></param>
      /// <param name="histupdaterange"></param>
      private void OnDataUpdated(DataSeriesUpdateType updatetype, TimeRange liveupdaterange, DateRange histupdaterange)
      {
         // Ignore provider update events when disposed
         if (!mIsDisposed && DataSourceUpdated != null)
         {
            try
            {
               // Changes made while updates are open are merged and raised once, when EndUpdate
               // brings the counter back to zero.
               if (mBeginUpdateCounter > 0)
               {
                  // Accumulate until the update counter is decremented (EndUpdate())
                  if (mPendingUpdateEventArgs != null)
                  {
                     mPendingUpdateEventArgs = DataSeriesUpdatedEventArgs.MergeArgs(mPendingUpdateEventArgs, new DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange));
                  }
                  else
                  {
                     mPendingUpdateEventArgs = new DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange);
                  }
               }
               else
               {
                  DataSourceUpdated(this, new DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange));

                  mPendingUpdateEventArgs = null;
               }
            }
            catch (Exception e)
            {
               Tracing.ErrorTrace("DataSeries.OnDataUpdated(), [{0}], DataSourceUpdated event handler caused an exception to be thrown: {1}", this, e);
            }
         }
      }

      /// <summary>
      /// Called when this series is disposed - inform any event subscribers that we no longer care about getting updates
      /// </summary>
      private void UnsubscribeAll()
      {
         if (CheckSubscription != null)
         {
            try
            {
               CheckSubscription(this, new CheckSubscriptionEventArgs(this, DataSeriesSubscriptionType.Unsubscribed));
            }
            catch (Exception e)
            {
               Tracing.ErrorTrace("DataSeries.OnCheckSubscription(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e);
            }
         }

         DataSourceUpdated = null;
         CheckSubscription = null;
      }

      /// <summary>
      /// Update the value range of the series
      /// </summary>
      private void UpdateSeriesValues()
      {
         // Delay calculation if not all data has been added yet
         if (mBeginUpdateCounter > 0)
         {
            return;
         }

         mSeriesValueRange = Range<double>.Empty;

         foreach (T pt in mData)
         {
            IDataPointValue dataPoint = pt as IDataPointValue;

            if (mSeriesValueRange.IsEmpty)
            {
               mSeriesValueRange = DALLEDEX.T4Grid.Types.Range.Of(dataPoint.Value, dataPoint.Value);
            }
            else
            {
               mSeriesValueRange = mSeriesValueRange.Expanded(dataPoint.Value);
            }
         }
      }

      /// <summary>
      /// Update the value range based on the new value
      /// </summary>
      /// <param name="pt"></param>
      private void UpdateSeriesValues(IDataPointValue pt)
      {
         if (mSeriesValueRange.IsEmpty)
         {
            UpdateSeriesValues();
         }
         else
         {
            mSeriesValueRange = mSeriesValueRange.Expanded(pt.Value);
         }
      }

      /// <summary>
      /// Check the subscription state of this instance
      /// </summary>
      /// <returns></returns>
      public DataSeriesSubscriptionType GetSubscriptionState()
      {
         if (null != CheckSubscription)
         {
            try
            {
               CheckSubscriptionEventArgs e = new CheckSubscriptionEventArgs(this, DataSeriesSubscriptionType.Subscribed);

               CheckSubscription(this, e);

               return e.Subscription;
            }
            catch (Exception e)
            {
               Tracing.ErrorTrace("DataSeries.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e);
            }
         }

         return DataSeriesSubscriptionType.Unsubscribed;
      }

      #endregion

      #region Data

      private TreeSet<T> mData = null;
      private Range<double> mSeriesValueRange = Range<double>.Empty;   // The maximum and minimum value range values
      private int mBeginUpdateCounter = 0;
      private bool mIsDisposed = false;
      private DataSeriesUpdatedEventArgs mPendingUpdateEventArgs = null;

      #endregion

      IDataSourceValue IDataSource.this[int index]
      {
         get
         {
            return this[index] as IDataSourceValue;
         }
      }

      IDataSourceValue IDataSource.this[DateTime dt]
      {
         get
         {
            return this[dt] as IDataSourceValue;
         }
      }

      TimeRange IDataSource.TimeRange
      {
         get
         {
            return this.SeriesTimeRange;
         }
      }

      IDataSourceValue IDataSource.GetFirstItem()
      {
         return this.GetFirstItem() as IDataSourceValue;
      }

      /// <summary>
      /// Return the last element stored
      /// </summary>
      /// <returns></returns>
      IDataSourceValue IDataSource.GetLastItem()
      {
         return this.GetLastItem() as IDataSourceValue;
      }

      IDataSourceValue IDataSource.GetNextItem(DateTime dt)
      {
         return this.GetNextItem(dt) as IDataSourceValue;
      }

      IDataSourceValue IDataSource.GetPreceedingItem(DateTime dt)
      {
         return this.GetPreceedingItem(dt) as IDataSourceValue;
      }

      IDataSourceValue IDataSource.GetNearestItem(DateTime dt)
      {
         return this.GetNearestItem(dt) as IDataSourceValue;
      }

      IEnumerable IDataSource.GetPointsBetween(TimeRange range, RangeType rangetype)
      {
         return this.PointsBetween(range, rangetype);
      }

      #region IEnumerable<T> Members

      public IEnumerator<T> GetEnumerator()
      {
         return mData.GetEnumerator();
      }

      #endregion

      #region IEnumerable Members

      IEnumerator IEnumerable.GetEnumerator()
      {
         return mData.GetEnumerator();
      }

      #endregion
   }
}
