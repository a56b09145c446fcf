/*
 * Supplies a fixed timing record for spreader orders: every round-trip measure reads zero and
 * Complete reads true, so code reading an OrderSpeed sees a finished measurement with no latency.
 */
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader.Position
{
    public class SpreaderOrderSpeed : OrderSpeed
    {
        #region Constructors

        public SpreaderOrderSpeed(){}

        #endregion
        #region Properties

        public override int APIRoundTrip
        {
            get { return 0; }
        }

        public override int AccountHandlerRoundTrip
        {
            get { return 0; }
        }

        /// <summary>
        /// Always true, so no caller waits for timings that will never arrive.
        /// </summary>
        public override bool Complete
        {
            get { return true; }
        }

        public override int ExchangeHandlerRoundTrip
        {
            get { return 0; }
        }

        public override int UserHandlerRoundTrip
        {
            get { return 0; }
        }

        #endregion
    }
}
