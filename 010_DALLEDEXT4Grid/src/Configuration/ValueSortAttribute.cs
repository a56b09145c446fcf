using System;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// The attribute is placed on an enum or on a property of enum type.
    /// </summary>
    [AttributeUsage(AttributeTargets.Enum | AttributeTargets.Property, Inherited = true, AllowMultiple = false)]
    public class ValueSortAttribute : Attribute
    {
        /// <summary>
        /// Selects what the enum values are ordered by: declaration order, name or underlying
        /// value.
        /// </summary>
        public enum SortBy
        {
            DecalarationOrder,
            Name,
            Value,
        }

        public enum SortDirection
        {
            Ascending,
            Descending,
        }

        /// <summary>
        /// Declares a sorting requirement for a given enum property and is applied to the enum or property and used by EnumValuesConverter 
        /// to dynamically apply the sorting against the enum values.
        /// </summary>
        /// <param name="sort">Specify the column to sort on</param>
        /// <param name="direction">Specify the sort direction</param>
        public ValueSortAttribute(SortBy sort, SortDirection direction)
        {
            Sort = sort;
            Direction = direction;
        }

        /// <summary>
        /// Specifies the column to sort on
        /// </summary>
        public SortBy Sort { get; private set; }
        /// <summary>
        /// Specifies the sort direction
        /// </summary>
        public SortDirection Direction { get; private set; }
    }
}
