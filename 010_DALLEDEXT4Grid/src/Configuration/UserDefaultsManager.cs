/*
 * Keeps property values that the user has saved as per-type defaults and applies them to
 * configurable objects. mTypes maps each type's assembly-qualified name to a TypeDefaults of
 * property name and value. SaveAsDefault fills it from a live object, SetObjectDefaults and
 * GetDefaultValue read it back, and the load and save methods move it to and from a UserDefaults
 * XML element. All public work runs under the lock on mSyncLock, and exceptions are traced rather
 * than thrown, so a failure keeps whatever changes were made before it. Only properties with
 * exactly one PropertyConfigAttribute take part.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using DALLEDEX.T4Grid.Configuration;
using System.ComponentModel;
using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// Collection of user default serialized and deserialized from a Configurable object
    /// </summary>
    public sealed class UserDefaultsManager
    {
        /// <summary>
        /// Clears all recorded user defaults
        /// </summary>
        public void ClearAllUserDefaults()
        {
            try
            {
                lock (mSyncLock)
                {
                    mTypes.Clear();
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserDefaultsManager.ClearAllUserDefaults(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Loads a collection of user default values from an Xml node
        /// </summary>
        /// <param name="xmlConfig">Xml Node containing the user defaults</param>
        /// <param name="context">Contect for string conversions</param>
        public void LoadUserDefaultSettings(XmlNode xmlConfig, ConfigContext context)
        {
            // A null context falls back to ConfigContext.Default before any value is decoded.
            context = context ?? ConfigContext.Default;
            try
            {
                lock (mSyncLock)
                {
                    // Existing defaults are dropped first, so a null or non-element node leaves
                    // the manager empty rather than unchanged.
                    mTypes.Clear();

                    if (xmlConfig == null || xmlConfig.NodeType != XmlNodeType.Element)
                    {
                        return;
                    }

                    XmlNode xmlSource = xmlConfig.SelectSingleNode("child::UserDefaults");
                    if (xmlSource != null && xmlSource.NodeType == XmlNodeType.Element)
                    {
                        foreach (XmlElement xmlTypeConfig in xmlSource.SelectNodes("child::TypeSettings"))
                        {
                            // A missing assy, type, name or value attribute throws
                            // NullReferenceException, and Assembly.Load throws for an assembly it
                            // cannot find. Either ends the whole load through the outer catch,
                            // keeping only the types already stored.
                            string assyname = xmlTypeConfig.Attributes["assy"].Value;
                            string typename = xmlTypeConfig.Attributes["type"].Value;
                            var assy = Assembly.Load(assyname);
                            if (assy != null)
                            {
                                var t = assy.GetType(typename);
                                if (t != null)
                                {
                                    TypeDefaults td = new TypeDefaults(t);

                                    foreach (XmlElement xmlPropertyConfig in xmlTypeConfig.SelectNodes("child::PropertyValue"))
                                    {
                                        string param = xmlPropertyConfig.Attributes["name"].Value;
                                        string valstring = xmlPropertyConfig.Attributes["value"].Value;
                                        // A property name not found on the type is traced and
                                        // skipped, and loading of that type continues.
                                        PropertyInfo p = t.GetProperty(param);
                                        if (p != null)
                                        {
                                            // Values that decode to null are skipped rather than
                                            // stored, since TypeDefaults treats null as removal.
                                            object value = ConfigUtil.DecodePropertyValue(p.PropertyType, valstring, context);
                                            if (value != null)
                                            {
                                                td[param] = value;
                                            }
                                        }
                                        else
                                        {
                                            Tracing.ErrorTrace("UserDefaultsManager.LoadDefaultSettings(), Unable to locate property '{0}' on type '{1}'", param, t.Name);
                                        }

                                    }

                                    // Types with no surviving values are not registered, so their
                                    // properties fall back to filter or declared defaults.
                                    if (!td.IsEmpty)
                                    {
                                        // Keyed the same way as the lookups in the other methods,
                                        // which use configobject.GetType().AssemblyQualifiedName.
                                        mTypes[t.AssemblyQualifiedName] = td;
                                    }
                                }
                                else
                                {
                                    Tracing.ErrorTrace("UserDefaultsManager.LoadDefaultSettings(), Unable to get Type for Assembly: [{0}], TypeName: [{1}]", assyname, typename);
                                }
                            }
                            else
                            {
                                Tracing.ErrorTrace("UserDefaultsManager.LoadDefaultSettings(), Unable to load Assembly: [{0}]", assyname);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserDefaultsManager.LoadUserDefaultSettings(), Error: {0}", ex);
            }
        }


        /// <summary>
        /// Saves the current user default values to an Xml node
        /// </summary>
        /// <param name="xmlConfig">Xml node to write the defaults to</param>
        /// <param name="context">context for string conversion</param>
        public void SaveUserDefaultSettings(XmlNode xmlConfig, ConfigContext context)
        {
            context = context ?? ConfigContext.Default;

            try
            {
                lock (mSyncLock)
                {
                    // Any previous UserDefaults child is replaced as a whole; a null xmlConfig
                    // throws here and is only traced.
                    XmlNode xmlDefaults = xmlConfig.SelectSingleNode("child::UserDefaults");
                    if (xmlDefaults != null)
                    {
                        xmlConfig.RemoveChild(xmlDefaults);
                    }

                    xmlDefaults = xmlConfig.OwnerDocument.CreateElement("UserDefaults");

                    foreach (string assytypename in mTypes.Keys)
                    {
                        TypeDefaults td = mTypes[assytypename];
                        if (!td.IsEmpty)
                        {
                            XmlElement xmlSource = xmlConfig.OwnerDocument.CreateElement("TypeSettings");
                            xmlDefaults.AppendChild(xmlSource);

                            // The assembly name and type name are written separately so that
                            // loading can call Assembly.Load and GetType with them.
                            xmlSource.SetAttribute("assy", td.Type.Assembly.FullName);
                            xmlSource.SetAttribute("type", td.Type.FullName);

                            foreach (var kvp in td.ToArray())
                            {
                                XmlElement param = xmlConfig.OwnerDocument.CreateElement("PropertyValue");
                                param.SetAttribute("name", kvp.Key);
                                // Values are encoded with the given context, so a matching context
                                // is needed to decode them on load.
                                param.SetAttribute("value", ConfigUtil.EncodePropertyValue(kvp.Value, context));
                                xmlSource.AppendChild(param);
                            }
                        }
                    }

                    // When nothing is stored, the old element is removed and no new one is
                    // written.
                    if (xmlDefaults.HasChildNodes)
                    {
                        xmlConfig.AppendChild(xmlDefaults);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserDefaultsManager.SaveUserDefaultSettings(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Clears user default values for a given type
        /// </summary>
        /// <param name="t">Type to clear defaults for</param>
        public void ClearUserDefaults(Type t)
        {
            try
            {
                lock (mSyncLock)
                {
                    // A null type throws on AssemblyQualifiedName and is traced with "null" as its
                    // name.
                    if (mTypes.ContainsKey(t.AssemblyQualifiedName))
                    {
                        mTypes.Remove(t.AssemblyQualifiedName);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("userDefaultsManager.ClearUserDefaults(), [{0}], Error: {1}", (t != null) ? t.Name : "null", ex);
            }
        }

        /// <summary>
        /// Sets an objects default properties from the current user defaults manager values
        /// </summary>
        /// <param name="configobject">Object to set defaults on</param>
        public void SetObjectDefaults(Object configobject)
        {
            // Without a filter, only stored user values and DefaultValueAttribute values are
            // applied.
            SetObjectDefaults(configobject, null);
        }

        /// <summary>
        /// Sets an objects default properties from the current user defaults manager values
        /// </summary>
        /// <param name="configobject">Object to set defaults on</param>
        /// <param name="filter">a filter for setting default values</param>
        public void SetObjectDefaults(Object configobject, IDefaultValueFilter filter)
        {
            try
            {
                lock (mSyncLock)
                {
                    ConfigurableAttribute attr = ConfigurableAttribute.GetAttribute(configobject);

                    if (configobject is IConfigurable)
                    {
                        TypeDefaults types = null;

                        // User values are looked up only when ConfigurableAttribute enables
                        // UserDefaults; other IConfigurable objects still get filter and attribute
                        // defaults.
                        if (attr != null && attr.UserDefaults)
                        {
                            mTypes.TryGetValue(configobject.GetType().AssemblyQualifiedName, out types);
                        }

                        PropertyInfo[] props = configobject.GetType().GetProperties();
                        foreach (PropertyInfo info in props)
                        {
                            object value = null;

                            DefaultOverridableAttribute allowscope = ConfigUtil.GetSinglePropertyAttribute<DefaultOverridableAttribute>(info);
                            if (allowscope == null)
                            {
                                allowscope = new DefaultOverridableAttribute(true);
                            }

                            // Precedence for each property: the stored user value if
                            // DefaultOverridableAttribute allows it (allowed when the attribute is
                            // absent), then the filter's value, then a single
                            // DefaultValueAttribute. Properties without exactly one
                            // PropertyConfigAttribute keep a null value and are left untouched.
                            if (info.GetCustomAttributes(typeof(PropertyConfigAttribute), true).Length == 1)
                            {
                                if (types != null && !types.IsEmpty && allowscope.Allowed)
                                {
                                    value = types[info.Name];
                                }

                                if (value == null && filter != null)
                                {
                                    value = filter.GetDefaultValue(configobject, info);
                                }

                                if (value == null)
                                {
                                    object[] attrs = info.GetCustomAttributes(typeof(DefaultValueAttribute), true);
                                    if (attrs.Length == 1)
                                    {
                                        value = (attrs[0] as DefaultValueAttribute).Value;
                                    }
                                }
                            }

                            // Example: a DefaultValue of int 5 on a double property fails
                            // IsInstanceOfType, so Convert.ChangeType turns it into 5.0 and that
                            // value is assigned. An InvalidCastException is traced and the
                            // property is skipped, but any other conversion exception, such as
                            // FormatException, reaches the outer catch and stops the remaining
                            // properties.
                            if (value != null)
                            {
                                if (false == info.PropertyType.IsInstanceOfType(value))
                                {
                                    // type mismatch...attempt to convert it!
                                    try
                                    {
                                        value = Convert.ChangeType(value, info.PropertyType);
                                    }
                                    catch (InvalidCastException)
                                    {
                                        Tracing.ErrorTrace("UserDefaultsManager.SetObjectDefaults(), Default value for property {0}.{1} ({2}) is wrong type: {3}. The deafult value will not be set on this property.", configobject.GetType().Name, info.Name, info.PropertyType.Name, value.GetType().Name);
                                        value = null;
                                    }
                                }

                                if (value != null)
                                {
                                    // A setter exception, including one from a property without a
                                    // setter, also reaches the outer catch, so later properties
                                    // are not set.
                                    info.SetValue(configobject, value, null);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserDefaultsManager.SetObjectDefaults(), Error: {0}", ex);
            }
        }


        /// <summary>
        /// Saves an objects properties as the user default values
        /// </summary>
        /// <param name="configobject">Object to save the default values from</param>
        public void SaveAsDefault(Object configobject)
        {
            // An empty array means every eligible property is saved.
            SaveAsDefault(configobject, new string[] { });
        }

        /// <summary>
        /// Saves specific object properties as the user default
        /// </summary>
        /// <param name="configobject">Object to grab the defaults from</param>
        /// <param name="properties">array of properties to pass the defaults as, nothing specified will get all defined properties</param>
        public void SaveAsDefault(Object configobject, String[] properties)
        {
            try
            {
                lock (mSyncLock)
                {
                    ConfigurableAttribute attr = ConfigurableAttribute.GetAttribute(configobject);

                    // Objects that are not IConfigurable, or whose attribute does not enable
                    // UserDefaults, are only traced and nothing is stored.
                    if (configobject is IConfigurable
                        && attr != null
                        && attr.UserDefaults)
                    {

                        // try and grab the property defaults for this type
                        TypeDefaults td = null;
                        mTypes.TryGetValue(configobject.GetType().AssemblyQualifiedName, out td);

                        // The TypeDefaults is registered before any property is read, so an
                        // exception part-way keeps the values stored so far. An entry with no
                        // values can remain, and SaveUserDefaultSettings skips it.
                        if (td == null)
                        {
                            // specified type isn't already registered
                            td = new TypeDefaults(configobject.GetType());

                            // add it
                            mTypes[configobject.GetType().AssemblyQualifiedName] = td;
                        }

                        Dictionary<string, string> lookup = new Dictionary<string, string>();

                        // specific property names are the only we should set as defaults
                        foreach (string property in properties)
                        {
                            // The dictionary serves as a set of requested names: duplicates
                            // collapse to one key, and names that match no property have no
                            // effect.
                            lookup[property] = property;
                        }

                        // grab the type properties from the object and verify the DefaultValue attributes
                        PropertyInfo[] props = configobject.GetType().GetProperties();
                        foreach (PropertyInfo info in props)
                        {
                            if (info.GetCustomAttributes(typeof(PropertyConfigAttribute), true).Length == 1)
                            {
                                DefaultOverridableAttribute allowscope = ConfigUtil.GetSinglePropertyAttribute<DefaultOverridableAttribute>(info);
                                // Unlike SetObjectDefaults, a property whose overriding is
                                // disallowed is skipped entirely here.
                                if (allowscope == null || allowscope.Allowed)
                                {
                                    if (properties.Length == 0 || lookup.ContainsKey(info.Name))
                                    {
                                        // limit the defaults to only what was asked for
                                        object value = info.GetValue(configobject, null);
                                        // A null current value is neither stored nor cleared, so
                                        // an earlier saved value for that property survives.
                                        if (value != null)
                                        {
                                            var v = ConfigUtil.GetSinglePropertyAttribute<DefaultValueAttribute>(info);
                                            // Only values that differ from the declared
                                            // DefaultValue are stored. A property without
                                            // DefaultValueAttribute always has its current value
                                            // stored.
                                            if (v == null || false == value.Equals(v.Value))
                                            {
                                                // Example: with DefaultValue(10), a current value of
                                                // 12 stores 12, while a current value of 10 stores
                                                // null, which removes the entry. Equals is
                                                // type-sensitive, so an int default on a long
                                                // property never matches and the value is always
                                                // stored.
                                                td[info.Name] = value;
                                                lookup.Remove(info.Name);
                                            }
                                            else
                                            {
                                                // set the default to the default value
                                                td[info.Name] = null;

                                                // were done with this property
                                                lookup.Remove(info.Name);
                                            }
                                        }
                                    }
                                }
                            }
                        }

                    }
                    else
                    {
                        Tracing.ErrorTrace("UserDefaultsManager.SaveAsDefault(), Type '{0}' is not IConfigurable.", configobject.GetType().Name);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserDefaultsManager.SaveAsDefault(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Gets the default value for a given property on a type
        /// </summary>
        /// <param name="configobject">Configurable object</param>
        /// <param name="propertyname">property to get the default for</param>
        /// <param name="userdefault">Get a user only default (as defined by the attributes on the property)</param>
        /// <returns>defualt value of the property on the given type or none of it doesn't have one</returns>
        public object GetDefaultValue(object configobject, string propertyname, bool userdefault)
        {
            try
            {
                lock (mSyncLock)
                {
                    // Works like SetObjectDefaults for one property, but without a filter. The
                    // user value is consulted only when userdefault is true and the attribute
                    // enables UserDefaults; otherwise the declared DefaultValue is returned, or
                    // null.
                    ConfigurableAttribute attr = ConfigurableAttribute.GetAttribute(configobject);

                    if (configobject is IConfigurable && attr != null)
                    {
                        TypeDefaults types = null;
                        mTypes.TryGetValue(configobject.GetType().AssemblyQualifiedName, out types);

                        PropertyInfo info = configobject.GetType().GetProperty(propertyname);

                        // An unknown property name is traced and the method falls through to
                        // return null.
                        if (info != null)
                        {
                            object returndata = null;

                            DefaultOverridableAttribute allowscope = ConfigUtil.GetSinglePropertyAttribute<DefaultOverridableAttribute>(info);
                            if (allowscope == null)
                            {
                                allowscope = new DefaultOverridableAttribute(true);
                            }

                            if (info.GetCustomAttributes(typeof(PropertyConfigAttribute), true).Length == 1)
                            {
                                if (userdefault && attr.UserDefaults && types != null && !types.IsEmpty && allowscope.Allowed)
                                {
                                    returndata = types[info.Name];
                                }

                                if (returndata == null)
                                {
                                    object[] attrs = info.GetCustomAttributes(typeof(DefaultValueAttribute), true);
                                    if (attrs.Length == 1)
                                    {
                                        returndata = (attrs[0] as DefaultValueAttribute).Value;
                                    }
                                }
                            }

                            // Unlike SetObjectDefaults, no type conversion is done; the raw stored
                            // or attribute value is returned.
                            return returndata;
                        }
                        else
                        {
                            Tracing.ErrorTrace("UserDefaultsManager.GetDefaultValue(), Error: Property '{0}' not found on Type '{1}'", propertyname, configobject.GetType().Name);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserDefaultsManager.SetObjectDefaults(), Error: {0}", ex);
            }

            return null;
        }


        /// <summary>
        /// Keyed by assembly-qualified type name and only touched under mSyncLock.
        /// </summary>
        private Dictionary<string, TypeDefaults> mTypes = new Dictionary<string, TypeDefaults>();
        private object mSyncLock = new object();

        /// <summary>
        /// Class to hold user default property settings on a per type bases
        /// </summary>
        private class TypeDefaults
        {
            /// <summary>
            /// The type is kept so that SaveUserDefaultSettings can write its assembly name and
            /// full name.
            /// </summary>
            public TypeDefaults(Type t)
            {
                mType = t;
            }

            public Type Type { get { return mType; } }

            /// <summary>
            /// Reading a missing property returns null and assigning null removes the entry, so no
            /// stored value is null and IsEmpty counts only real overrides.
            /// </summary>
            public object this[string property]
            {
                get
                {
                    object returndata = null;
                    if (mOverrides.TryGetValue(property, out returndata))
                    {
                        return returndata;
                    }
                    return null;
                }
                set
                {
                    if (value == null)
                    {
                        mOverrides.Remove(property);
                    }
                    else
                    {
                        mOverrides[property] = value;
                    }
                }
            }

            public bool IsEmpty { get { return mOverrides.Count == 0; } }

            /// <summary>
            /// Copies the entries into a snapshot array, so callers can iterate without holding a
            /// reference to the live dictionary.
            /// </summary>
            public KeyValuePair<string, object>[] ToArray()
            {
                List<KeyValuePair<string, object>> temp = new List<KeyValuePair<string, object>>();
                foreach (string key in mOverrides.Keys)
                {
                    temp.Add(new KeyValuePair<string, object>(key, mOverrides[key]));
                }
                return temp.ToArray();
            }

            private readonly Type mType;
            private Dictionary<string, object> mOverrides = new Dictionary<string, object>();
        }
    }
}
