using System;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.Plugin.Chart
{
  public class ValueScaleConfig
  {
    /// <summary>
    /// Flags combine, e.g. ScaleTight | ScaleSymmetric = 0x09. Values must stay distinct powers of
    /// two.
    /// </summary>
    [Flags]
    public enum ScaleBehaviorFlags
    {
      // non value scaling preferences
      None = 0x0,

      // y axis should be tightly scaled around its values
      ScaleTight = 0x01,

      // y axis should be logarithmically scaled
      ScaleLogarithmic = 0x02,

      // give indicator capability to be reversed scaled (this is an axis scale relationship between
      // the plot and y axis)
      ScaleReversed = 0x04,

      // indicator y axis range should be symmetrical around zero
      ScaleSymmetric = 0x08,

      // indicator y axis range should always cross zero
      ScaleCrossesZero = 0x010
    }

    /// <summary>
    /// Shared mutable instance: setting its properties changes the defaults for every user of
    /// Default.
    /// </summary>
    public static readonly ValueScaleConfig Default = new ValueScaleConfig();
    
    /// <summary>
    /// Indicators scale behavior preferences
    /// </summary>
    public ScaleBehaviorFlags BehaviorFlags { get; set; } = ScaleBehaviorFlags.ScaleCrossesZero;

    /// <summary>
    /// Fixed value range to use for indicator plot area.  The entire indicator plot area is set
    /// to the range (in user specified units) specific by this property.
    /// If left empty the indicators y axis range will be determined from the data values being
    /// plotted in the indicators. That is, the y axis range will be the range of the 
    /// minimum and maximum data values in the indicators.
    /// </summary>
    public Range<decimal> FixedValueRange { get; set; } = Range<decimal>.Empty;

    /// <summary>
    /// Default number of decimal places shown in the y axis, when scale decimals set to zero.
    /// </summary>
    public int DefaultScaleDecimals { get; set; } = 0;
  }
}
