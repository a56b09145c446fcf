using System;
using System.ComponentModel;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Class SimpleConfigCategory.
	/// </summary>
	public class SimpleConfigCategory : IConfigCategory, IEquatable<IConfigCategory>
	{
		/// <summary>
		/// Equality and hashing use only the category ID. The description is display text.
		/// </summary>
		private readonly string mCategoryID;
		private readonly string mDescription;

		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleConfigCategory"/> class.
		/// </summary>
		/// <param name="configurable">The configurable.</param>
		public SimpleConfigCategory( IConfigurable configurable )
		{
			// When built from an IConfigurable, the ID and the description are both its Category
			// string.
			mCategoryID = configurable.Category;
			mDescription = configurable.Category;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleConfigCategory"/> class.
		/// </summary>
		/// <param name="categoryId">The category id.</param>
		/// <param name="description">The description.</param>
		public SimpleConfigCategory( string categoryId, string description )
		{
			mCategoryID = categoryId;
			mDescription = description;
		}

		/// <summary>
		/// Gets the category ID.
		/// </summary>
		/// <value>The category ID.</value>
		public string CategoryID
		{
			get
			{
				return mCategoryID;
			}
		}

		/// <summary>
		/// Gets the description.
		/// </summary>
		/// <value>The description.</value>
		public string Description
		{
			get
			{
				return mDescription;
			}
		}

		/// <summary>
		/// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
		/// </summary>
		/// <param name="obj">The <see cref="System.Object" /> to compare with this instance.</param>
		/// <returns><c>true</c> if the specified <see cref="System.Object" /> is equal to this instance; otherwise, <c>false</c>.</returns>
		public override bool Equals( object obj )
		{
			return Equals( obj as IConfigCategory );
		}

		/// <summary>
		/// Determines whether the specified <see cref="IConfigCategory"/> is equal to this instance.
		/// </summary>
		/// <param name="other">The <see cref="IConfigCategory"/> to compare.</param>
		/// <returns><c>true</c> if equal, <c>false</c> otherwise.</returns>
		public bool Equals( IConfigCategory other )
		{
			// Categories with the same ID are equal whatever their descriptions or concrete types.
			// The comparison is ordinal and case-sensitive.
			return other != null && mCategoryID.Equals( other.CategoryID );
		}

		/// <summary>
		/// Returns a hash code for this instance.
		/// </summary>
		/// <returns>A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash table.</returns>
		public override int GetHashCode()
		{
			// Consistent with Equals(IConfigCategory). A null category ID throws here and in that
			// comparison.
			return mCategoryID.GetHashCode();
		}

		/// <summary>
		/// Returns a <see cref="System.String" /> that represents this instance.
		/// </summary>
		/// <returns>A <see cref="System.String" /> that represents this instance.</returns>
		public override string ToString()
		{
			// Lists and combo boxes show the description, not the ID.
			return mDescription;
		}
	}
}
