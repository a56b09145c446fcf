using System;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// Identifies a class as being available for inclusion in configuration system
    /// as a potential plugin or configurable resource in the application. This attribute
    /// is used to provide description and other information about the plugin or
    /// resource so that it can be managed and configured by the application.
    /// </summary>
    [AttributeUsage (AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    public class ConfigurableAttribute : Attribute
    {
        private string mDescription;
        private string mSummary;
        /// <summary>
        /// static method to retrieve configurable attribute at runtime
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static ConfigurableAttribute GetAttribute (object obj)
        {
            // Inherited attributes are included, and with AllowMultiple = false at most one is
            // expected; otherwise null is returned.
            object [] o = obj.GetType ().GetCustomAttributes (typeof (ConfigurableAttribute), true);
            if ( o.Length == 1 )
            {
                return o [ 0 ] as ConfigurableAttribute;
            }
            return null;
        }
        /// <summary>
        /// configuration version
        /// </summary>
        private int mVersion = 1;
        private bool mUserDefaults;
        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="name">description</param>
        /// <param name="description">summary</param>
        public ConfigurableAttribute (string name, string description)
        {
            mDescription = name;
            mSummary = description;
        }

        /// <summary>
        /// For the named form: [Configurable(ConfigName = ..., ConfigDescription = ...)].
        /// </summary>
        public ConfigurableAttribute ()
        {
        }

        /// <summary>
        /// Same as Description (the name shown for the object).
        /// </summary>
        public string ConfigName
        {
            get { return mDescription; }
            set { mDescription = value; }
        }

        /// <summary>
        /// Same as Summary.
        /// </summary>
        public string ConfigDescription
        {
            get { return mSummary; }
            set { mSummary = value; }
        }
        
        /// <summary>
        /// With a single argument, the description also serves as the summary.
        /// </summary>
        public ConfigurableAttribute (string desc)
        {
            mDescription = desc;
            mSummary = desc;
        }
        /// <summary>
        /// description
        /// </summary>
        public string Description
        {
            get
            {
                return mDescription;
            }
        }
        /// <summary>
        /// summary
        /// </summary>
        public string Summary
        {
            get
            {
                return mSummary;
            }
        }
        /// <summary>
        /// version
        /// </summary>
        public int Version
        {
            get
            {
                return mVersion;
            }
            set
            {
                mVersion = value;
            }
        }

        /// <summary>
        /// Settable only as a named argument on the attribute; false unless given.
        /// </summary>
        public bool UserDefaults
        {
            get { return mUserDefaults; }
            set { mUserDefaults = value; }
        }
    }
}
