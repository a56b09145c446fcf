/*
 * Study groupings with explicit, spaced values, with None at -1. Only Overlay is tagged
 * StudyType.Overlay, and PriceAndVolume through Other are tagged Indicator. Underlay and the
 * obsolete CustomIndicator, which sits at 10 between the two groups, carry no UserCategory tag.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Chart.Scripting;

namespace DALLEDEX.T4Chart
{
    public enum StudyCategory
    {
        None = -1,
        #region Overlay
        [UserCategory(StudyType.Overlay)]
        Overlay = 0,
        Underlay = 1,
        #endregion

        #region Indicator
        [UserCategory(StudyType.Indicator)]
        [Description("Price and Volume")]
        PriceAndVolume = 20,
        [UserCategory(StudyType.Indicator)]
        [Description("Money Flow")]
        MoneyFlow = 30,
        [UserCategory(StudyType.Indicator)]
        Oscillator = 40,
        [UserCategory(StudyType.Indicator)]
        Volatility = 50,
        [UserCategory(StudyType.Indicator)]
        Other = 99,
        #endregion

        #region Obsolete
        [Description("Custom Indicator")]
        [Obsolete("Choose a better category.")]
        CustomIndicator = 10,
        #endregion
    }
}
