using System;

namespace DALLEDEX.Plugin.Chart.DataProvider
{
  /// <summary>
  /// Data Field methods should not throw exceptions.  If a data field is unable to retrieve a value
  /// it should return (null).
  /// </summary>
  public abstract class DataField
  {
    public readonly string Name;
    public readonly bool IsPrimary;
    public readonly string FormatString;
    public readonly bool IsTickPrice;
    public readonly bool IsVisible;
    public abstract object GetFieldValue(object providervalue);
    internal DataField(string name, bool isprimary, string formatstring = "", bool istickprice = false, bool vis = true)
    {
      Name = name;
      IsPrimary = isprimary;
      FormatString = formatstring;
      IsTickPrice = istickprice;
      IsVisible = vis;
    }
  }
  /// <summary>
  /// Typed field: T is the data point class and V is the value the accessor returns.
  /// </summary>
  public class DataField<T, V> : DataField where T : class
  {
    public readonly Func<T, V> Func;
    /// <summary>
    ///  Added the extra parameters for replacing DataFieldExport attribute
    /// </summary>
    public DataField(string name, Func<T, V> f, bool isprimary, string formatstring = "", bool istickprice = false, bool vis = true) : base(name, isprimary, formatstring, istickprice, vis)
    {
      Func = f;
    }

    public override object GetFieldValue(object providervalue)
    {
      // A wrong object type or a missing accessor yields null rather than an exception.
      if (null == providervalue || !(providervalue is T) || null == Func)
        return null;

      // convert the provider object to the appropriate value type
      T val = providervalue as T;
      V rval;
      try
      {
        rval = Func(val);
      }
      catch (Exception ex)
      {
        // If the accessor throws, the error is traced and default(V) is used, so the result is 0
        // for numeric V rather than null.
        rval = default(V);
        Tracing.ErrorTrace("DataField.GetFieldValue(), Name: {0}, error getting field value of '{1}'. Error: {2}", Name, providervalue, ex);
      }

      try
      {
        return Convert.ToDouble(rval);
      }
      catch (Exception)
      {
        return null;
      }
    }

  }
}
