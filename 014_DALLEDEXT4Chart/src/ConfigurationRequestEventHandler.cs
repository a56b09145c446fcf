/*
 * Handler signature for events that carry ConfigurationRequestEventArgs.
 */
namespace DALLEDEX.T4Chart
{
    public delegate void ConfigurationRequestEventHandler(object sender, ConfigurationRequestEventArgs e);
}
