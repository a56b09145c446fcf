/*
 * Orders ProfileData by the start date of its TradeDates, ascending unless built with
 * SortDirection.Descending. The generic Compare applies that direction and puts null before
 * non-null. The non-generic Compare also accepts a DateTime on the left and an IDataPoint on the
 * right, so it can be used in searches that mix keys with profiles, but it ignores the direction.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.T4Chart.MarketProfile;

namespace DALLEDEX.T4Chart.ChartData
{
    internal sealed class ProfileDataComparer : IComparer<ProfileData>, IComparer
    {
        private SortDirection mSortDirection = SortDirection.Ascending;

        public ProfileDataComparer()
        {
        }

        public ProfileDataComparer(SortDirection direction)
        {
            this.mSortDirection = direction;
        }

		#region IComparer Members
		/// <summary>
		/// x counts only as a DateTime or ProfileData, and y only as an IDataPoint or ProfileData.
		/// Any other type, or null, is treated as missing.
		/// </summary>
		public int Compare(object x, object y) {
			DateTime? dt1 = null;
			if (x is DateTime) {
                dt1 = (DateTime) x;
			}
			else if (x is ProfileData) {
                dt1 = ((ProfileData) x).TradeDates.StartDate;
            }

            DateTime? dt2 = null;
            if (y is IDataPoint) {
                dt2 = ((IDataPoint) y).Time;
            }
            else if (y is ProfileData) {
                dt2 = ((ProfileData) y).TradeDates.StartDate;
            }

			// Missing values sort first: a missing x against a present y gives -1, and both
			// missing gives 0.
			if (dt1 != null && dt2 != null)
			    return dt1.Value.CompareTo(dt2.Value);
            else if (dt1 == null && dt2 == null)
                return 0;
            else if (dt1 == null)
                return -1;
            else if (dt2 == null)
                return 1;
            
            return 0;
		}
		#endregion

		#region IComparer<ProfileData> Members
		/// <summary>
		/// Descending negates only non-zero results, so equal dates and null-null pairs stay 0.
		/// With starts on the 1st and the 3rd, ascending gives -1 and descending gives 1.
		/// </summary>
		public int Compare(ProfileData p1, ProfileData p2) {
            int result = 0;
            // Compare the two ProfileData's start dates
            if (p1 != null && p2 != null)
            {
                result = p1.TradeDates.StartDate.CompareTo(p2.TradeDates.StartDate);
            }
            else if (p1 == null && p2 == null)
            {
                result = 0;
            }
            else if (p1 == null && p2 != null)
            {
                result = -1;
            }
            else if (p1 != null && p2 == null)
            {
                result = 1;
            }

            // If it's ascending, just return that value
            // If it's descending, return the opposite value (multiple the result by -1)
            if (result != 0 && mSortDirection == SortDirection.Descending)
            {
                result = result * -1;
            }
            return result;
		}
		#endregion
	}
}
