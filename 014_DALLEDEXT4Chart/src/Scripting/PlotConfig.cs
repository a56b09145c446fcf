/*
 * Collects the drawing settings for one plotted series: its plot type, colours, line and point
 * styles and sizes, offset, the field names it draws, and free-form named options. The constructor
 * that takes a plot type fills the colour list with defaults for that type. The numeric and style
 * settings start as fixed values and can be replaced with any ValueRef.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart;

namespace DALLEDEX.T4Chart.Scripting
{
  internal class PlotConfig
  {
    public static readonly PlotConfig Empty;
    static PlotConfig()
    {
      // UnDefined falls to the default branch of SetDefaultColors, so Empty gets a single black
      // colour.
      Empty = new PlotConfig(ChartPlotType.UnDefined);
    }
    /// <summary>
    /// Does not call SetDefaultColors, so PlotType stays at the field's Line default while the only
    /// colour is black, not the blue that Line would get.
    /// </summary>
    public PlotConfig()
    {
      mColors.Add(new ColorValue(Color.Black));
    }
    public PlotConfig(ChartPlotType plottype)
    {
      mPlotType = plottype;
      SetDefaultColors(plottype);
    }

    /// <summary>
    /// Wavecrest gets three colours; the histogram, line, step and point types get one blue; every
    /// other type gets one black. The method appends, so calling it twice would double the list.
    /// </summary>
    private void SetDefaultColors(ChartPlotType plottype)
    {
      switch (plottype)
      {
        case ChartPlotType.Wavecrest:
          mColors.Add(new ColorValue(Color.Blue));
          mColors.Add(new ColorValue(Color.Orange));
          mColors.Add(new ColorValue(Color.Black));
          break;
        case ChartPlotType.Histogram:
        case ChartPlotType.Line:
        case ChartPlotType.Step:
        case ChartPlotType.Point:
          mColors.Add(new ColorValue(Color.Blue));
          break;
        case ChartPlotType.HLC:
        case ChartPlotType.None:
        default:
          mColors.Add(new ColorValue(Color.Black));
          break;
      }
    }

    /// <summary>
    /// Overwrites any option already stored under the same name. A null name throws, as with any
    /// Dictionary key.
    /// </summary>
    public void AddOption(string name, Object value)
    {
      mOptions[name] = value;
    }
    /// <summary>
    /// Returns null both for a missing name and for an option stored as null, so callers cannot
    /// tell the two apart.
    /// </summary>
    public Object GetOption(string name)
    {
      Object value;
      if (mOptions.TryGetValue(name, out value))
      {
        return value;
      }
      return null;
    }

    private string[] mFields = new string[0];
    public string[] Fields
    {
      get { return mFields; }
      set { mFields = value; }
    }
    private ChartPlotType mPlotType = ChartPlotType.Line;
    public ChartPlotType PlotType
    {
      get { return mPlotType; }
    }
    private List<ColorValueRef> mColors = new List<ColorValueRef>();
    public IList<ColorValueRef> Colors
    {
      // Returns the live list, so callers can add or replace colours directly.
      get { return mColors; }
    }
    private NumValueRef mLineWeight = new NumValue(1);
    public NumValueRef LineWeight
    {
      get { return mLineWeight; }
      set { mLineWeight = value; }
    }
    private NumValueRef mPointSize = new NumValue(11);
    public NumValueRef PointSize
    {
      get { return mPointSize; }
      set { mPointSize = value; }
    }
    private ValueRef mLineStyle = new Value(DALLEDEX.T4Chart.LineStyle.Solid);
    public ValueRef LineStyle
    {
      get { return mLineStyle; }
      set { mLineStyle = value; }
    }
    private ValueRef mPointStyle = new Value(DALLEDEX.T4Chart.PointStyle.Circle);
    public ValueRef PointStyle
    {
      get { return mPointStyle; }
      set { mPointStyle = value; }
    }
    private Dictionary<string, Object> mOptions = new Dictionary<string, Object>();
    private NumValueRef mOffset = new NumValue(0d);
    public NumValueRef Offset
    {
      get { return mOffset; }
      set { mOffset = value; }
    }
  }
}
