using System;

using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Configuration
{
    #region APIs
    /// <summary>
    /// Indicates that a class, field or property requires a certain user role requirement.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field, Inherited = true, AllowMultiple = false)]
    public class RequiresRoleAttribute : Attribute
    {
        /// <summary>
        /// Shared instance carrying the Basic role.
        /// </summary>
        public static readonly RequiresRoleAttribute Default = new RequiresRoleAttribute(UserRole.Basic);

        private UserRole mUserRole;

        /// <summary>
        /// CTor
        /// </summary>
        /// <param name="minrole"></param>
        public RequiresRoleAttribute(UserRole minrole)
        {
            mUserRole = minrole;
        }

        public UserRole UserRole
        {
            get { return mUserRole; }
        }
    }

    /// <summary>
    /// Marks a configuration class or property as a beta feature.
    /// </summary>
    internal class BetaAttribute : Attribute
    {
        public enum Filter
        {
            Include = 0,
            Excldue = 1,
        }

        private Filter mFilter = Filter.Include;

        public BetaAttribute()
        {
        }

        /// <summary>
        /// The parameterless constructor leaves the filter at Include.
        /// </summary>
        public BetaAttribute(Filter f)
        {
            mFilter = f;
        }

        public Filter IncludeFilter
        {
            get { return mFilter; }
        }
    }
    #endregion
}
