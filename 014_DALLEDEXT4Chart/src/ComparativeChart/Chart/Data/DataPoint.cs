/*
 * Holds one chart data point: a list of double values, an optional label and an optional tag, plus
 * a shared Empty instance with no values. Only the constructors set the fields, and nothing
 * changes them afterwards. Equality compares the values element by element, the label by string
 * content and the tag by reference.
 */
namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Data
{
    internal sealed class DataPoint
    {
        /// <summary>
        /// Built by the private constructor, so it has no values, an empty label, a null tag and
        /// IsEmpty true.
        /// </summary>
        public static readonly DataPoint Empty = new DataPoint();
        private bool mIsEmpty = true;
        private double[] mValues = new double[0];
        private string mLabel = string.Empty;
        private object mTag = null;

        private DataPoint()
        {
        }

        public DataPoint(double value)
        {
            mValues = new double[] { value };
            mIsEmpty = false;
        }

        /// <summary>
        /// The array is stored as given, not copied. A null array throws at the Length check, and a
        /// zero-length array marks the point empty.
        /// </summary>
        public DataPoint(double[] values)
        {
            mValues = values;
            mIsEmpty = (mValues.Length == 0);
        }

        public DataPoint(double value, string label)
        {
            mValues = new double[] { value };
            mIsEmpty = false;
            mLabel = label;
        }

        public DataPoint(double[] values, string label)
        {
            mValues = values;
            mIsEmpty = (mValues.Length == 0);
            mLabel = label;
        }

        public DataPoint(double value, string label, object tag)
        {
            mValues = new double[] { value };
            mIsEmpty = false;
            mLabel = label;
            mTag = tag;
        }

        public DataPoint(double[] values, string label, object tag)
        {
            mValues = values;
            mIsEmpty = (mValues.Length == 0);
            mLabel = label;
            mTag = tag;
        }

        public bool IsEmpty { get { return mIsEmpty; } }

        /// <summary>
        /// Gives the first value, or 0 for an empty point. For values {3.5, 7} it returns 3.5.
        /// </summary>
        public double Value
        {
            get
            {
                if (mIsEmpty)
                    return 0;

                return mValues[0];
            }
        }

        public int ValueCount
        {
            get { return mValues.Length; }
        }

        /// <summary>
        /// There is no empty check here, so any index outside 0..ValueCount-1 throws, including
        /// every index on Empty.
        /// </summary>
        public double this[int i]
        {
            get
            {
                return mValues[i];
            }
        }

        public string Label { get { return mLabel; } }
        public object Tag { get { return mTag; } }

        public override string ToString()
        {
            return base.ToString();
        }

        #region Equality
        public override bool Equals(object obj)
        {
            DataPoint x = obj as DataPoint;

            // This calls the overloaded == below. It is true only when both sides are null, so a
            // null or non-DataPoint argument returns false here.
            if (x == (DataPoint)null)
                return false;

            DataPoint y = this;

            if ((object)y == (object)x)
                return true;

            if ((object)y == null || (object)x == null)
                return false;

            if (y.mValues.Length != x.mValues.Length)
                return false;

            for (int i = 0; i < y.mValues.Length; i++)
            {
                if (y.mValues[i] != x.mValues[i])
                    return false;
            }

            if (y.mLabel != x.mLabel)
                return false;

            // Tags compare by reference, so separately built but equal tags make the points
            // unequal.
            if (y.mTag != x.mTag)
                return false;

            return true;
        }

        /// <summary>
        /// The label and tag are left out of the hash, so equal points still get equal hashes.
        /// Because XOR ignores order, the values {1,2} and {2,1} hash alike.
        /// </summary>
        public override int GetHashCode()
        {
            int hcode = 0;

            for (int i = 0; i < mValues.Length; i++)
            {
                hcode ^= mValues[i].GetHashCode();
            }

            return hcode;
        }

        /// <summary>
        /// This applies the same rule as Equals, and two nulls compare equal.
        /// </summary>
        public static bool operator ==(DataPoint dp1, DataPoint dp2)
        {
            if ((object)dp1 == (object)dp2)
                return true;

            if ((object)dp1 == null || (object)dp2 == null)
                return false;

            if (dp1.mValues.Length != dp2.mValues.Length)
                return false;

            for (int i = 0; i < dp1.mValues.Length; i++)
            {
                if (dp1.mValues[i] != dp2.mValues[i])
                    return false;
            }

            if (dp1.mLabel != dp2.mLabel)
                return false;

            if (dp1.mTag != dp2.mTag)
                return false;

            return true;
        }

        public static bool operator !=(DataPoint dp1, DataPoint dp2)
        {
            return !(dp1 == dp2);
        }
        #endregion
    }
}
