using System.ComponentModel;
using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
  /// <summary>
  /// Class SystemDefaultValueFilter.
  /// </summary>
  internal class SystemDefaultValueFilter : IDefaultValueFilter
  {
    /// <summary>
    /// Defines the <see cref="instance" />
    /// </summary>
    public static readonly SystemDefaultValueFilter instance;

    /// <summary>
    /// Initializes static members of the <see cref="SystemDefaultValueFilter"/> class.
    /// </summary>
    static SystemDefaultValueFilter()
    {
      // One shared instance. The filter keeps no state between calls.
      instance = new SystemDefaultValueFilter();
    }

    /// <summary>
    /// Gets the default value for a property from its <see cref="DefaultValueAttribute" />, if any.
    /// </summary>
    /// <param name="configobject">The object implementing the property.</param>
    /// <param name="pi">The <see cref="PropertyInfo" /> of the property.</param>
    /// <returns>The default value for the property.</returns>
    public object GetDefaultValue(object configobject, PropertyInfo pi)
    {
      object pv = pi.GetValue(configobject, null);

      //	look for a default value attribute
      object[] attrs = pi.GetCustomAttributes(typeof(DefaultValueAttribute), true);
      // ThemeDefaultValueAttribute derives from DefaultValueAttribute, so the plain attribute
      // is preferred over any theme-specific one.
      foreach (object attr in attrs)
        if (attr.GetType() == typeof(DefaultValueAttribute))
          return (attr as DefaultValueAttribute).Value;
      if (attrs.Length > 0)
        return (attrs[0] as DefaultValueAttribute).Value;

      // Same contract as the theme filter: null means no default.
      return null;            //  NULL means no default
    }
  }
}
