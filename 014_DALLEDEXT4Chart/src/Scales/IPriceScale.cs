/*
 * A value scale for prices that adds centering on a range with an offset, plus scroller
 * parameters.
 */
namespace DALLEDEX.T4Chart.Scales {
    using System;
    using System.Windows.Forms;
    using System.Xml.Serialization;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Types;

    interface IPriceScale:IValueScale {
        void CenterOn(Range<double> centerrange, double offset);
        PriceScale.ScrollerParams ScrollerParameters { get; }
    }

}
