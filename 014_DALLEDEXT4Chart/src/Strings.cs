
/*
 * Reads display text by name from the assembly's embedded resources, with the current UI culture
 * choosing which translation is returned.
 */
namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// The chart's display strings (Strings.resx).
    /// </summary>
    internal static class Strings
    {
        private static readonly System.Resources.ResourceManager mResources = new System.Resources.ResourceManager("DALLEDEX.T4Chart.Strings", typeof(Strings).Assembly);

        public static string Volume { get { return mResources.GetString("Volume"); } }
    }
}
