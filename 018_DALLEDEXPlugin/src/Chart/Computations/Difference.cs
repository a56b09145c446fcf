using System;

using DALLEDEX.Plugin.Chart.DataProvider;

namespace DALLEDEX.Plugin.Chart.Computations
{
	///-------------------------------------------------------------------------------------------------
	/// <summary>
	/// Computes the difference between two data providers by subtracting data field values provider2
	/// from provider1, at corresponding date-time points. DifferenceType.AbsoluteValue will return
	/// the absolute value of the difference and DifferenceType.PercentageDifference will return the
	/// percent difference, both at the corresponding date-time points.
	/// </summary>
	///-------------------------------------------------------------------------------------------------

	public class Difference : IDataProvider
	{
		public static readonly DataDefinition DataDef;
		public static readonly DataField Diff;

		[DataPointExport("Difference")]
		public class DiffValue : DataPoint
		{
			[DataValueExport("DIFF", IsPrimary = true, IsMarketPrice = false)]
			public Double Difference { get { return this.Value; } }

			///-------------------------------------------------------------------------------------------------
			/// <summary>
			/// Constructor.
			/// </summary>
			/// <param name="time">		The time value component of the DiffValue.</param>
			/// <param name="diff">		The difference between between provider's data field values at the
			/// 						corresponding time points.</param>
			/// <param name="idx">		The index of the data point in the series.</param>
			///-------------------------------------------------------------------------------------------------

			public DiffValue(DateTime time, Double diff, Int32 idx)
				: base(time, diff, idx)
			{
			}
		}

		/// <summary>
		/// The difference type.
		/// Difference: Difference between the corresponding data provider data field values at the same time points.
		/// AbsoluteValue: The absolute values of the difference.
		/// PercentDifference: The percent difference.
		/// </summary>
		public enum DifferenceType
		{
			Difference,
			AbsoluteValue,
			PercentDifference
		}

		static Difference()
		{
			DataDef = new DataDefinition("Difference", typeof(DiffValue));
			Diff = new DataField<DiffValue, Double>("DIFF", v => v.Difference, true, "{0:N3}", false, true);

			DataDef.AddDataField(Diff);
		}

		/// <summary>
		/// The computation DataDefinition.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}

		/// <summary>
		/// The computed difference values as a IDataSource.
		/// </summary>
		public IDataSource Data
		{
			get { return mData; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Factory method to create new Difference computation object.
		/// </summary>
		///
		/// <param name="provider1">First IDataProvider reference.</param>
		/// <param name="provider2">Second IDataProvider reference.</param>
		///
		/// <returns>An empty Difference object.</returns>
		///-------------------------------------------------------------------------------------------------

		public static Difference Of(IDataProvider provider1, IDataProvider provider2)
		{
			return new Difference(provider1, provider1.DataDefinition.PrimaryField, provider2, provider2.DataDefinition.PrimaryField, DifferenceType.Difference);
		}

		/// <summary>
		/// The null fields are checked at compute time rather than in the constructors, so a bad
		/// field name gives empty output instead of an exception.
		/// </summary>
		IDataProvider mProvider1 = null;
		DataField mField1 = null;
		IDataProvider mProvider2 = null;
		DataField mField2 = null;
		DataSeries mData = new DataSeries();

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Initializes a new instance of the Difference class.
		/// </summary>
		/// <param name="provider1">First IDataProvider reference.</param>
		/// <param name="provider2">Second IDataProvider reference.</param>
		///-------------------------------------------------------------------------------------------------

		public Difference(IDataProvider provider1, IDataProvider provider2)
		{
			mProvider1 = provider1;
			mField1 = provider1.DataDefinition.PrimaryField;

			mProvider2 = provider2;
			mField2 = provider2.DataDefinition.PrimaryField;

			mDiffType = DifferenceType.Difference;
		}

		private DifferenceType mDiffType;

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="provider1">  	The first IDataProvider reference.</param>
		/// <param name="field1">	  	Name of the first IDataProvider data field.</param>
		/// <param name="provider2">  	The second IDataProvider reference.</param>
		/// <param name="field2">	  	Name of the second IDataProvider data field.</param>
		/// <param name="difftype">   	Type of the difference.</param>
		///-------------------------------------------------------------------------------------------------

		public Difference(IDataProvider provider1,
						  String field1,
						  IDataProvider provider2,
						  String field2,
						  DifferenceType difftype)
		{
			mProvider1 = provider1;
			mProvider2 = provider2;
			mDiffType = difftype;

			mField1 = provider1.DataDefinition[field1];
			if (mField1 == null)
			{
				Tracing.ErrorTrace(String.Format("Data provider [{0}] does not have a data field named '{1}'", provider1, field1));
			}

			mField2 = provider2.DataDefinition[field2];
			if (mField2 == null)
			{
				Tracing.ErrorTrace(String.Format("Data provider [{0}] does not have a data field named '{1}'", provider2, field2));
			}
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="provider1">  	The first IDataProvider reference.</param>
		/// <param name="field1">	  	The first IDataProvider data field.</param>
		/// <param name="provider2">  	The second IDataProvider reference.</param>
		/// <param name="field2">	  	The second IDataProvider data field.</param>
		/// <param name="difftype">   	Type of the difference.</param>
		///-------------------------------------------------------------------------------------------------

		public Difference(IDataProvider provider1,
						  DataField field1,
						  IDataProvider provider2,
						  DataField field2,
						  DifferenceType difftype)
		{
			mProvider1 = provider1;
			mField1 = field1;

			mProvider2 = provider2;
			mField2 = field2;

			mDiffType = difftype;
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Computes data from beginning of the data providers series.
		/// </summary>
		///-------------------------------------------------------------------------------------------------

		public void ReCompute()
		{
			mData.Clear();
			this.Compute(null);
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Computes data starting at startPt (inclusive). If the series is empty, starts a computing from
		/// the beginning of the operand data providers.
		/// </summary>
		/// <param name="startPt">Start point.</param>
		///-------------------------------------------------------------------------------------------------

		public void Update(DateTime startPt)
		{
			// An empty output is computed from the first item of provider1.
			if (mData.Count == 0)
			{
				mData.Clear();
				this.Compute(null);
			}
			else
			{
				// Get the closest
				DiffValue prevdp = mData.GetClosestSmallerItem(startPt) as DiffValue;
				// Resumes at the item closest before startPt. If no item is found, prevdp is null
				// and the whole series is recomputed.
				Compute(prevdp);
			}
		}

		public void Reset()
		{
			mData.Clear();
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Executes the Difference computation, given the startPt.
		/// </summary>
		///
		/// <param name="startPt">With DiffValue containing the data field index to update dataseries starting
		///						 at the point in the series indexed at DiffValue.Index. If null, the whole
		///						 series is computed.</param>
		///-------------------------------------------------------------------------------------------------

		void Compute(DiffValue startPt)
		{
			if (mField1 == null || mField2 == null)
			{
				Tracing.InfoTrace("Difference.Compute(), Failed to compute difference because one or both data fields references are invalid.");
				return;
			}

			// This detects when Compute() is called before all the data diff providers are computed
			if (mProvider1.Data.Count == 0 || mProvider2.Data.Count == 0)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				IDataPoint p1;
				if (startPt == null)
				{
					p1 = mProvider1.Data.GetFirstItem();
				}
				else
				{
					// Starting at the least DataPoint of this.Data 
					p1 = mProvider1.Data[startPt.Time];
				}

				while (p1 != null) // Calcute at all the dataprovider data points
				{
					// Only times present in both providers produce a point. Gaps in provider2 are
					// skipped.
					IDataPoint p2 = mProvider2.Data[p1.Time];
					if (p2 != null) // if dataprovider2 has p1 datetime data point
					{
						Double v1 = (Double)mField1.GetFieldValue(p1);
						Double v2 = (Double)mField2.GetFieldValue(p2);

						Double v0 = v1 - v2;
						if (mDiffType == DifferenceType.AbsoluteValue)
						{
							v0 = Math.Abs(v0);
						}
						else if (mDiffType == DifferenceType.PercentDifference)
						{
							// This is relative to provider2. For v1 = 105 and v2 = 100 the result
							// is 5. When v2 is 0 it gives infinity or NaN.
							v0 = 100.0 * ((v1 - v2) / v2);
						}

						// No series index is kept for difference points, so the index is -1.
						this.mData.AddDataPoint(new DiffValue(p1.Time, v0, -1));
					}

					p1 = mProvider1.Data.GetNextItem(p1.Time);
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("Difference.Compute(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
	}
}
