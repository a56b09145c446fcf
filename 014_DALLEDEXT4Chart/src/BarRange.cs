namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// How many bars a chart loads. Dynamic loads what the visible time range needs.
    /// </summary>
    public class BarRange
    {
        public static readonly BarRange Dynamic = new BarRange("Dynamic");

        private readonly string mName;

        private BarRange(string name)
        {
            mName = name;
        }

        public override string ToString()
        {
            return mName;
        }
    }
}
