namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Provides plugin-specific information during registration.
   /// </summary>
   /// <remarks>
   /// This interface is used for plugin load vetting and automated update discovery.
   /// During registration, the host application requests plugin registration information, which is
   /// then used to determine whether to load the plugin.  All of the properties are required,
   /// but may be empty in the implementation.
   /// </remarks>
    public interface IPluginRegistration
    {
      /// <summary>
      /// Requests the plugin name.
      /// </summary>
      string PluginName { get; }

      /// <summary>
      /// Requests the plugin's company/distributor name.
      /// </summary>
      string CompanyName { get; }

      /// <summary>
      /// Requests the plugin's unique ID.
      /// </summary>
      string ApplicationID { get; }
    }
}
