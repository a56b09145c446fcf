using System;
using System.Collections.Generic;
using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// An object whose [PropertyConfig] properties are shown and edited by the configuration editors.
    /// </summary>
    public interface IConfigurable
    {
        /// <summary>Name shown for the object (its group in the editor).</summary>
        string ObjectName { get; }
        /// <summary>Id that tells this object apart from others of its kind.</summary>
        string ObjectId { get; }
        /// <summary>Category the object belongs to.</summary>
        string Category { get; }
        /// <summary>True hides the property from configuration.</summary>
        bool FilterProperty(string propertyname);
        /// <summary>False shows the property read-only.</summary>
        bool IsEnabled(string propertyname);
    }

    /// <summary>
    /// A configurable object that names its category as an IConfigCategory.
    /// </summary>
    public interface IConfigurable2
    {
        string Category { get; }
        IConfigCategory ConfigCategory { get; }
        bool FilterProperty(string propertyname);
        bool IsEnabled(string propertyname);
    }

    /// <summary>
    /// The name and id part of a configurable object.
    /// </summary>
    public interface IDynamicConfiguration
    {
        string ObjectName { get; }
        string ObjectId { get; }
    }

    /// <summary>
    /// The property filter part of a configurable object.
    /// </summary>
    public interface IFilterableConfigurable
    {
        bool FilterProperty(string propertyname);
        bool IsEnabled(string propertyname);
    }

    /// <summary>
    /// A configurable object that adds parameters of its own beside its [PropertyConfig] properties.
    /// </summary>
    public interface IConfigurableEx
    {
        List<ConfigParameter> GetExConfigParameters(int groupordinal);
    }

    /// <summary>
    /// An editor that takes an extra configuration string (PropertyConfigAttribute's ex-config).
    /// </summary>
    public interface IExConfigurable
    {
        void SetExConfig(string exconfig);
    }

    /// <summary>
    /// A configurable object with List properties whose items the editor may add and remove.
    /// </summary>
    public interface IConfigurableListHost
    {
        void AddItem(string propertyName, object item);
        void RemoveItem(string propertyName, object item);
    }

    /// <summary>
    /// Owner of a set of configurable objects: hands out their parameters, hears of each change.
    /// </summary>
    public interface IConfigHost
    {
        ConfigContext ConfigContext { get; }
        event EventHandler<ConfigChangedEventArgs> ConfigurationChanged;
        IEnumerable<ConfigParameter> GetConfigurationParameters();
        void PostConfig(PostConfigArgs e);
        void RaiseConfigChanged();
    }

    /// <summary>
    /// A category of configuration parameters.
    /// </summary>
    public interface IConfigCategory
    {
        string CategoryID { get; }
        string Description { get; }
    }

    /// <summary>
    /// One editable value.
    /// </summary>
    public interface IParameter
    {
        string Id { get; }
        Type ParameterType { get; }
        object GetValue();
        bool SetValue(object value);
        object GetDefaultValue();
    }

    /// <summary>
    /// Supplies the default value of a configurable property.
    /// </summary>
    public interface IDefaultValueFilter
    {
        object GetDefaultValue(object configobject, PropertyInfo pi);
    }

    public enum ConfigFilter
    {
        NoFilter = 0,
        ReadOnly = 1,
        NotAllowed = 2,
        Default = NoFilter,
        Normal = NoFilter,
        Display = NoFilter,
        Advanced = NoFilter,
        Disable = ReadOnly,
        None = NoFilter,
        Disabled = ReadOnly,
        Hide = NotAllowed,
        Hidden = NotAllowed,
        HideMember = NotAllowed,
        Show = NoFilter,
        Include = NoFilter,
        Ok = NoFilter,
        RemoveItem = NotAllowed,
        Exclude = NotAllowed,
    }

    public enum FilterReason
    {
        ConfigBuilding = 0,
        SettingsRestore = 1,
        Parameter = ConfigBuilding,
        PropertyFilter = ConfigBuilding,
    }

    public enum TipMethod
    {
        NoTips = 0,
        TipPanel = 1,
        TipWindow = 2,
        None = NoTips,
        Control = TipPanel,
        statusBar = TipPanel,
        QuickHelp = TipPanel,
        AutoPopup = TipWindow,
        Thread = TipWindow,
        Left = TipPanel,
        BelowHalf = TipPanel,
        CustomPopup = TipWindow,
        ConfigEditor = TipPanel,
        Shared = TipPanel,
    }
}
