using System;

namespace DALLEDEX.Plugin
{
    /// <summary>
    /// This helper class is the global "cloud" that provides access to the host application 
    /// services to plugin authors (e.g. ILoginService, ITimeProvider, etc.).  
    /// Plugins can use these services to determine when to perform certain actions. 
    /// </summary>
    /// <remarks> This class itself is not a host service, although it functions as one,
    /// allowing multiple hosts to seed the host services used by the plugin code.</remarks>
    public class PluginHost
    {
        /// <summary>
        /// One shared instance per process. Hosts seed its services at startup.
        /// </summary>
        public static PluginHost Instance { get; } = new PluginHost();

        private ITimeProvider mTimeProvider;
        public ITimeProvider TimeProvider
        {
            get
            {
                return this.mTimeProvider;
            }

            set
            {
                // Can only be set once. The first assignment replaces the default, and every later
                // assignment throws, including setting the same value again. Assigning null
                // succeeds, but leaves the getter returning null.
                if (this.mTimeProvider == DefaultTimeProvider.Instance)
                {
                    this.mTimeProvider = value;
                }
                else
                {
                    throw new ApplicationException("PluginHost.TimeProvider already initialized.");
                }
            }
        }

        private class DefaultTimeProvider : ITimeProvider
        {
            public static readonly ITimeProvider Instance = new DefaultTimeProvider();

            private DefaultTimeProvider() { }

            public DateTime SystemTime
            {
                get
                {
                    // Local wall-clock time, not UTC.
                    return DateTime.Now;
                }
            }
        }

        public PluginHost()
        {
            this.mTimeProvider = DefaultTimeProvider.Instance;
        }
    }
}
