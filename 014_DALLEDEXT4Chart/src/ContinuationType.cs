/*
 * Continuation choices, shown as Volume or Expiration; Undefined displays as a single space.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    public enum ContinuationType
    {
        [Description("Volume")]
        VolumeBased,
        [Description("Expiration")]
        ExpirationBased,
        [Description(" ")]
        Undefined
    }
}
