/*
 * Pairs a data-load interval kind with a count, and gives value equality and a display string from
 * the interval's enum description.
 */
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
    internal class DataLoadLimit
    {
        public readonly DataLoadInterval Interval;
        public readonly int Quatnitity;

        public static readonly DataLoadLimit OnDemand = new DataLoadLimit(DataLoadInterval.OnDemand, 0);

        /// <summary>
        /// Zero or negative quantities are stored as 0, so -5 becomes 0.
        /// </summary>
        public DataLoadLimit(DataLoadInterval intvl, int qty)
        {
            if (qty <= 0)
            {
                qty = 0;
            }
            Interval = intvl;
            Quatnitity = qty;
        }

        public override bool Equals(object obj)
        {
            var other = obj as DataLoadLimit;
            if (other != null)
            {
                return Interval == other.Interval && Quatnitity == other.Quatnitity;
            }
            return false;
        }

        public override int GetHashCode()
        {
            return Interval.GetHashCode() ^ Quatnitity.GetHashCode();
        }

        /// <summary>
        /// A zero count shows only the description. Otherwise the count comes first, as "5 "
        /// followed by the description.
        /// </summary>
        public override string ToString()
        {
            if (Quatnitity == 0)
            {
                return string.Format("{0}", ConfigUtil.GetEnumValueDescription(Interval, null));
            }
            else
            {
                return string.Format("{0} {1}", Quatnitity, ConfigUtil.GetEnumValueDescription(Interval, null));
            }
        }
    }
}
