/*
 * Identifies a group by the values of its grouping columns, outermost first, so a level-n id holds
 * n+1 values. Equality compares values through IComparable, and Difference measures how many
 * trailing levels two ids do not share.
 */
using System;
using System.Collections;

namespace DALLEDEX.T4Grid.GridData
{
	sealed class GroupId
	{
		object[] mId;


		public GroupId(object[] id)
		{
			mId = id;
		}


		// Public Methods ////////////////////////////////////////////////////////////

		public int Level
		{
			get { return mId.Length - 1; }
		}


		public object this[int index]
		{
			get
			{
				if (index < 0 || index >= mId.Length)
				{
					return null;
				}
				return mId[index];
			}
		}


		/// <summary>
		/// Counts matching leading values and returns how many of this id's levels lie beyond them:
		/// [A, B, C] against [A, X, C] matches one and returns 2. Positions null in both are
		/// skipped without being counted, and oid needs at least as many values as this id.
		/// </summary>
		public int Difference(GroupId oid)
		{
			int level = 0;
			for (int i = 0; i < mId.Length; i++)
			{
				Object v = mId[i];
				Object ov = oid.mId[i];
				if ((v == null) ^ (ov == null))
				{
					break;
				}
				if (v != null || ov != null)
				{
					IComparable iv = v as IComparable;
					IComparable iov = ov as IComparable;
					if ((iv == null || iov == null) || iv.CompareTo(iov) != 0)
					{
						break;
					}
					level += 1;
				}
			}
			return (mId.Length - level);
		}


		public override bool Equals(object obj)
		{
			// Only exact GroupId instances qualify; a non-null value without IComparable makes ids
			// unequal even when it is the same object.
			if (obj == null || obj.GetType() != typeof(GroupId))
			{
				return false;
			}

			GroupId id = (GroupId)obj;
			// Test levels
			if (mId.Length != id.mId.Length)
			{
				return false;
			}
			for (int i = 0; i < mId.Length; i++)
			{
				Object v = mId[i];
				Object ov = id.mId[i];
				if ((v == null) ^ (ov == null))
				{
					return false;
				}
				if (v != null || ov != null)
				{
					IComparable iv = v as IComparable;
					IComparable iov = ov as IComparable;
					if (iv == null || iov == null)
					{
						return false;
					}
					if (iv.CompareTo(iov) != 0)
					{
						return false;
					}
				}
			}
			return true;
		}


		public override int GetHashCode()
		{
			int hash = 0;
			for (int i = 0; i < mId.Length; i++)
			{
				if (mId[i] != null)
				{
					hash ^= mId[i].GetHashCode();
				}
			}
			// Multiplying by the length separates depths with the same values: [A] hashes to h and
			// [A, null] to 2h.
			return mId.Length * hash;
		}


		public override string ToString()
		{
			ArrayList vals = new ArrayList();
			for (int i = 0; i < mId.Length; i++)
			{
				if (mId[i] == null)
				{
					vals.Add("<null>");
				}
				else
				{
					vals.Add("[" + mId[i].ToString() + "]");
				}
			}
			// Prints like "[A].<null>.[C]".
			return String.Join(".", (string[])vals.ToArray(typeof(string)));
		}
	}
}
