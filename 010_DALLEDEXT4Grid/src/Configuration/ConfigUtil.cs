/*
 * Reflects over enum types and configurable objects to supply configuration UI and to persist
 * settings. The enum list helpers turn enum members into localized EnumValue entries: they keep
 * only members whose combined member-filter result is NoFilter, hide members whose
 * DescriptionAttribute text is empty or starts with a dot, and can order the result by a
 * ValueSortAttribute. GetObjectConfigParameters builds ConfigParameter lists from
 * PropertyConfigAttribute-marked properties plus IConfigurableEx extras. SaveConfigSettings writes
 * values as XML attributes and nested PropertySettings/ListPropertySettings elements,
 * RestoreConfigSettings reads that same layout back onto an existing object graph, and
 * ResetConfigDefaults pushes IDefaultValueFilter defaults into properties. Values pass through the
 * context's encoder or XmlUtil in both directions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Xml;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// Stateless helpers; every method takes what it needs as arguments, and a null ConfigContext
    /// falls back to ConfigContext.Default.
    /// </summary>
    public static class ConfigUtil
    {
        #region -- Public Interface --
        /// <summary>
        /// True only when val is an enum value whose member passes every member filter with a
        /// NoFilter result for ConfigBuilding. A null val, a non-enum val or any exception gives
        /// false, and each case is traced.
        /// </summary>
        public static bool IsAllowedMember(object val, ConfigContext context = null)
        {
            context = context ?? ConfigContext.Default;

            if(val == null)
            {
                Tracing.ErrorTrace("ConfigUtil.IsAllowedForUserRole(), val is null");
                return false;
            }

            Type valType = val.GetType();

            try
            {
                if(valType.IsEnum == false)
                {
                    Tracing.ErrorTrace("ConfigUtil.IsAllowedForUserRole(), This method current only supports enum values. val is of type: {0}", valType.Name);
                    return false;
                }

                // The field is looked up by the value's ToString() name, so a value with no single
                // named member, such as a combined flags value or an undefined number, yields a
                // null MemberInfo, and that null is what the filters receive.
                MemberInfo mi = valType.GetField(val.ToString());
                // Stricter than the property checks in this class: any result other than NoFilter,
                // not just NotAllowed, counts as disallowed here.
                return EvaluateMemberFilter(context.MemberFilter, mi, FilterReason.ConfigBuilding) == ConfigFilter.NoFilter;
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("ConfigUtil.IsAllowedForUserRole(), val: {0}, Type: {1}, Error: {2}", val, valType, e);
            }
            return false;
        }


        public static bool IsFlagsEnum(Type enumtype)
        {
            // Inherit is false, so only a FlagsAttribute declared directly on the enum counts;
            // exactly one such attribute gives true.
            if(enumtype.IsEnum && enumtype.GetCustomAttributes(typeof(FlagsAttribute), false).Length == 1)
                return true;

            return false;
        }

        /// <summary>
        /// This method will get all the values contained within the passed-in enum type, indetifying them for config UI use.
        /// </summary>
        /// <param name="enumtype"></param>
        /// <returns>
        /// This will return an array that contains all the values identified with the enum type that should be used as values for any control(s) related to user configuration.
        /// </returns>
        public static EnumValue[] GetEnumValues(Type enumtype)
        {
            // Passes a null context, which the two-argument overload replaces with
            // ConfigContext.Default.
            return GetEnumValues(enumtype, null);
        }


        /// <summary>
        /// This method will get all the values contained within the passed-in enum type, indetifying them for config UI use.
        /// </summary>
        /// <param name="enumtype"></param>
        /// <returns>
        /// This will return an array that contains all the values identified with the enum type that should be used as values for any control(s) related to user configuration.
        /// </returns>
        /// <param name="context">
        /// The current config context that controls and limits configuration options.
        /// </param>
        public static EnumValue[] GetEnumValues(Type enumtype, ConfigContext context = null)
        {
            context = context ?? ConfigContext.Default;

            // A non-enum type gives an empty array rather than an exception.
            if(enumtype.IsEnum == false)
                return new EnumValue[] { };

            List<EnumValue> configVals = new List<EnumValue>();

            // Enum.GetValues lists aliases (two names with one value) separately; Distinct
            // compares the boxed values, so each underlying value becomes at most one entry.
            // Without a ValueSortAttribute the entries keep the order GetValues returns, which is
            // by the unsigned magnitude of the underlying value.
            foreach(object val in Enum.GetValues(enumtype).Cast<object>().Distinct())
            {
                MemberInfo mi = enumtype.GetField(val.ToString());
                // Members that any filter restricts, even short of NotAllowed, never reach the UI
                // list.
                if(EvaluateMemberFilter(context.MemberFilter, mi, FilterReason.ConfigBuilding) == ConfigFilter.NoFilter)
                {
                    object[] attribs = mi.GetCustomAttributes(typeof(DescriptionAttribute), false);
                    // With exactly one DescriptionAttribute, its text becomes the label. An empty
                    // text or one starting with "." hides the member completely. Without a
                    // description, the localized member name is used.
                    if(attribs.Length == 1)
                    {
                        DescriptionAttribute desc = attribs[0] as DescriptionAttribute;
                        if(!String.IsNullOrEmpty(desc.Description) && !desc.Description.StartsWith("."))
                            configVals.Add(new EnumValue(context.Localize(desc.Description), val));
                    }
                    else
                        configVals.Add(new EnumValue(context.Localize(val.ToString()), val));
                }
            }

            // The sort attribute is read from the enum type only; the ConfigParameter overload
            // below checks the property first.
            object[] attrs = enumtype.GetCustomAttributes(typeof(ValueSortAttribute), false);
            if(attrs.Length > 0)
            {
                ValueSortAttribute sortAttr = (ValueSortAttribute)attrs[0];

                switch(sortAttr.Sort)
                {
                    case ValueSortAttribute.SortBy.Name:
                        {
                            // Name sorting compares the localized Text with string.CompareTo,
                            // which is culture-sensitive. Descending order is obtained by swapping
                            // the operands rather than by negating the result.
                            configVals.Sort((EnumValue a, EnumValue b) =>
                            {
                                return (sortAttr.Direction == ValueSortAttribute.SortDirection.Ascending) ? a.Text.CompareTo(b.Text) : b.Text.CompareTo(a.Text);
                            });
                            break;
                        }
                    case ValueSortAttribute.SortBy.Value:
                        {
                            configVals.Sort((EnumValue a, EnumValue b) =>
                            {
                                // Boxed enum values implement IComparable and compare by their
                                // underlying numbers, so Value sorting follows numeric order, for
                                // example 1 before 5 when ascending. Non-comparable values compare
                                // as equal, and List.Sort does not keep the relative order of
                                // equal entries.
                                IComparable compA = a.Value as IComparable;
                                IComparable compB = b.Value as IComparable;
                                if(compA != null && compB != null)
                                {
                                    return (sortAttr.Direction == ValueSortAttribute.SortDirection.Ascending) ? compA.CompareTo(compB) : compB.CompareTo(compA);
                                }
                                return 0;
                            });
                            break;
                        }
                }
            }

            return configVals.ToArray();
        }


        /// <summary>
        /// This method will attempt to locate an EnumValue instance correspnding a particular enum value 
        /// </summary>
        /// <typeparam name="T">
        /// The enum type.
        /// </typeparam>
        /// <param name="value">
        /// An instance of T to resolve
        /// </param>
        /// <param name="enval">
        /// If the resolution succeeds, the EnumValue instance is returned in this variable
        /// </param>
        /// <returns>
        /// True if an EnumValue for value is found, otherwise false.
        /// </returns>
        public static bool TryGetEnumValue<T>(T value, ref EnumValue enval)
        {
            // Uses ConfigContext.Default for localization; no member filter is applied on this
            // path.
            return TryGetEnumValue<T>(value, ConfigContext.Default, ref enval);
        }


        /// <summary>
        /// This method will attempt to locate an EnumValue instance correspnding a particular enum value 
        /// </summary>
        /// <typeparam name="T">
        /// The enum type.
        /// </typeparam>
        /// <param name="value">
        /// An instance of T to resolve
        /// </param>
        /// <param name="enval">
        /// If the resolution succeeds, the EnumValue instance is returned in this variable.
        /// </param>
        /// <param name="context">
        /// The config context used to localize the resolved text.
        /// </param>
        /// <returns>
        /// True if an EnumValue for value is found, otherwise false.
        /// </returns>
        public static bool TryGetEnumValue<T>(T value, ConfigContext context, ref EnumValue enval)
        {
            bool retval = false;
            // value.GetType() needs a non-null value; a boxed null T would throw here.
            Type enumtype = value.GetType();
            if(value.GetType().IsEnum)
            {
                // Every defined value is compared with Equals, so a value that no member defines,
                // such as a flags combination, finds no match and returns false.
                foreach(object val in Enum.GetValues(enumtype))
                {
                    if(val.Equals(value))
                    {
                        FieldInfo fi = enumtype.GetField(val.ToString());
                        object[] attribs = fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
                        if(attribs.Length == 1)
                        {
                            DescriptionAttribute desc = attribs[0] as DescriptionAttribute;
                            // A matched member whose description is empty or dot-prefixed returns
                            // false even though the value exists, keeping hidden members out of
                            // the UI here too.
                            if(!String.IsNullOrEmpty(desc.Description) && !desc.Description.StartsWith("."))
                            {
                                enval = new EnumValue(context.Localize(desc.Description), val);
                                retval = true;
                            }
                        }
                        else
                        {
                            enval = new EnumValue(context.Localize(val.ToString()), val);
                            retval = true;
                        }
                    }
                }
            }
            return retval;
        }


        /// <summary>
        /// This method will get all the values contained within the passed-in enum type, indetifying them for config UI use.
        /// </summary>
        /// <param name="p">
        /// The parameter whose type and attributes are to be evaluated to produce the result.
        /// </param>
        /// <param name="context">
        /// The current config context that controls and limits configuration options.
        /// </param>
        /// <returns>
        /// This will return an array that contains all the values identified with the enum type that should be used as values for any control(s) related to user configuration.
        /// </returns>
        public static EnumValue[] GetEnumValues(ConfigParameter p, ConfigContext context = null)
        {
            Type enumtype = p.ParamType;
            context = context ?? ConfigContext.Default;

            if(enumtype.IsEnum == false)
                return new EnumValue[] { };

            List<EnumValue> configVals = new List<EnumValue>();

            foreach(object val in Enum.GetValues(enumtype).Cast<object>().Distinct())
            {
                FieldInfo fi = enumtype.GetField(val.ToString());
                if(EvaluateMemberFilter(context.MemberFilter, fi, FilterReason.ConfigBuilding) == ConfigFilter.NoFilter)
                {
                    object[] attribs = fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
                    if(attribs.Length == 1)
                    {
                        DescriptionAttribute desc = attribs[0] as DescriptionAttribute;
                        if(!String.IsNullOrEmpty(desc.Description) && !desc.Description.StartsWith("."))
                            configVals.Add(new EnumValue(context.Localize(desc.Description), val));
                    }
                    else
                        configVals.Add(new EnumValue(context.Localize(val.ToString()), val));
                }
            }

            // Starts empty so that a parameter not backed by a PropertyParameter falls straight
            // through to the enum type's attribute.
            object[] attrs = new object[] { };

            // A ValueSortAttribute declared directly on the property (inherit false) overrides the
            // one on the enum type. Only when the property has none is the enum's attribute used.
            if(p.Parameter is PropertyParameter)
                attrs = (p.Parameter as PropertyParameter).PropertyInfo.GetCustomAttributes(typeof(ValueSortAttribute), false);

            if(attrs.Length == 0)
                attrs = enumtype.GetCustomAttributes(typeof(ValueSortAttribute), false);

            if(attrs.Length > 0)
            {
                // Only the first attribute found is honoured.
                ValueSortAttribute sortAttr = (ValueSortAttribute)attrs[0];

                switch(sortAttr.Sort)
                {
                    case ValueSortAttribute.SortBy.Name:
                        {
                            configVals.Sort((EnumValue a, EnumValue b) =>
                            {
                                return (sortAttr.Direction == ValueSortAttribute.SortDirection.Ascending) ? a.Text.CompareTo(b.Text) : b.Text.CompareTo(a.Text);
                            });
                            break;
                        }
                    case ValueSortAttribute.SortBy.Value:
                        {
                            configVals.Sort((EnumValue a, EnumValue b) =>
                            {
                                IComparable compA = a.Value as IComparable;
                                IComparable compB = b.Value as IComparable;
                                if(compA != null && compB != null)
                                {
                                    return (sortAttr.Direction == ValueSortAttribute.SortDirection.Ascending) ? compA.CompareTo(compB) : compB.CompareTo(compA);
                                }
                                return 0;
                            });
                            break;
                        }
                }
            }
            return configVals.ToArray();
        }


        /// <summary>
        /// This method will enumerate all values contained within an enum type with the local context's (or default context's) member filters taken under consideration.
        /// </summary>
        /// <param name="context">
        /// The current config context that controls and limits configuration options.
        /// </param>
        public static IEnumerable<EnumValue<T>> GetEnumValues<T>(ConfigContext context = null)
        {
            context = context ?? ConfigContext.Default;

            Type enumtype = typeof(T);
            if(!typeof(T).IsEnum)
                yield break;

            // Values are materialized and deduplicated before iteration, with the same alias
            // collapsing as GetEnumValues.
            object[] rawvalues = Enum.GetValues(typeof(T)).Cast<object>().Distinct().ToArray();
            foreach(object ov in rawvalues)
            {
                // ov is already a boxed T from Enum.GetValues(typeof(T)), so this unboxing cast
                // cannot fail.
                T val = (T)ov;

                FieldInfo mi = enumtype.GetField(ov.ToString());
                if(EvaluateMemberFilter(context.MemberFilter, mi, FilterReason.ConfigBuilding) == ConfigFilter.NoFilter)
                {
                    object[] attribs = mi.GetCustomAttributes(typeof(DescriptionAttribute), false);
                    if(attribs.Length == 1)
                    {
                        DescriptionAttribute desc = attribs[0] as DescriptionAttribute;
                        // Labels follow the same rules as the array versions, but each entry is a
                        // typed EnumValue<T>.
                        if(!String.IsNullOrEmpty(desc.Description) && !desc.Description.StartsWith("."))
                            yield return new EnumValue<T>(context.Localize(desc.Description), val);
                    }
                    else
                        yield return new EnumValue<T>(context.Localize(val.ToString()), val);
                }
            }
        }


        /// <summary>
        /// This method will build a deliniated string from a flags enum value.
        /// If the enumvalue is from a non-flags enum the returned value is the same as calling enumvalue.ToString()
        /// </summary>
        /// <param name="enumvalue"></param>
        /// <param name="context">
        /// The current config context that controls and limits configuration options.
        /// </param>
        /// <returns>
        /// If enumvalue is from a normal enum, this returns enumvalue.ToString(). If it is from a flags enum, this method will return a
        /// single string with all the flags that are set.
        /// </returns>
        public static string GetEnumValueDescription(object enumvalue, ConfigContext context = null)
        {
            context = context ?? ConfigContext.Default;

            Type enumtype = enumvalue.GetType();
            if(enumtype.IsEnum)
            {
                // The flags check uses inherit false, matching IsFlagsEnum.
                if(enumtype.GetCustomAttributes(typeof(FlagsAttribute), false).Length == 0)
                {
                    // For an undefined numeric value ToString() returns digits, GetField finds
                    // nothing, and control reaches the ToString() fallback at the end.
                    FieldInfo fi = enumtype.GetField(enumvalue.ToString());
                    if(fi != null)
                    {
                        object[] attribs = fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
                        if(attribs.Length == 1)
                        {
                            DescriptionAttribute desc = attribs[0] as DescriptionAttribute;
                            // TrimStart removes every leading dot, so "..Hidden" becomes "Hidden".
                            return context.Localize(desc.Description.TrimStart('.'));
                        }
                    }
                }
                else
                {
                    // Duplicate values from aliases are not collapsed on this path.
                    Array av = Enum.GetValues(enumtype);
                    List<string> strvals = new List<string>();
                    foreach(object val in av)
                    {
                        // Both sides are widened to 64 bits the same way, so mask tests work for
                        // any underlying integer type.
                        ulong bits = ToUInt64Bits(val);
                        ulong ebits = ToUInt64Bits(enumvalue);
                        // A zero member matches only a zero value; a nonzero member matches when
                        // all of its bits are present. Example with None=0, Read=1, Write=2,
                        // ReadWrite=3: the value 3 gives "Read, Write, ReadWrite" because the
                        // composite member also qualifies, and 0 gives just "None". Bits that no
                        // defined member covers produce no text.
                        if(bits == 0 && ebits == 0 || bits != 0 && (bits & ebits) == bits)
                        {
                            object[] attribs = enumtype.GetField(val.ToString()).GetCustomAttributes(typeof(DescriptionAttribute), false);
                            if(attribs.Length == 1)
                            {
                                DescriptionAttribute desc = attribs[0] as DescriptionAttribute;
                                // Flags members with an empty description are left out of the
                                // joined text instead of falling back to their name.
                                if(!String.IsNullOrEmpty(desc.Description))
                                    strvals.Add(context.Localize(desc.Description.TrimStart('.')));
                            }
                            else
                                strvals.Add(context.Localize(val.ToString()));
                        }
                    }
                    // When nothing matches, for example a nonzero value made only of undefined
                    // bits, the result is an empty string.
                    return string.Join(", ", strvals.ToArray());
                }
            }
            return context.Localize(enumvalue.ToString());
        }


        public static ConfigParameter[] GetObjectConfigParameters(IConfigHost owner, object configobject, int groupordinal, ConfigContext context = null)
        {
            // Builds parameters for editing current values, not defaults.
            return GetObjectConfigParameters(owner, configobject, groupordinal, false, context);
        }


        public static ConfigParameter[] GetObjectConfigParameters(IConfigHost owner, object configobject, int groupordinal, bool fordeafults, ConfigContext context = null)
        {
            context = context ?? ConfigContext.Default;

            List<ConfigParameter> retval = new List<ConfigParameter>();

            // Stays true only while every collected parameter reports ordinal 0.
            bool reIndex = true;

            if(configobject is IConfigurable)
            {
                PropertyInfo[] properties = configobject.GetType().GetProperties();
                object[] attributes = configobject.GetType().GetCustomAttributes(typeof(ConfigurableAttribute), true);
                // An IConfigurable must carry exactly one ConfigurableAttribute (inheritance
                // included). With none or several, its properties are skipped with a warning, but
                // IConfigurableEx parameters below are still collected.
                if(attributes.Length == 1)
                {
                    for(int p = 0; p < properties.Length; p++)
                    {
                        PropertyInfo pi = properties[p];
                        // The object itself can veto individual properties by name before any
                        // attribute or filter check.
                        if((configobject as IConfigurable).FilterProperty(pi.Name) == false)
                        {
                            // Each PropertyConfigAttribute on a property produces its own
                            // ConfigParameter, so a property with two such attributes appears
                            // twice.
                            foreach(object attr in pi.GetCustomAttributes(typeof(PropertyConfigAttribute), true))
                            {
                                // Only a NotAllowed result excludes the property. Other restricted
                                // results still produce a parameter.
                                if(EvaluateMemberFilter(context.MemberFilter, pi, FilterReason.ConfigBuilding) != ConfigFilter.NotAllowed)
                                {
                                    PropertyConfigAttribute pca = attr as PropertyConfigAttribute;

                                    // Params are only re-indexed when none of them is explicitly marked with an ordinal.
                                    reIndex &= pca.Ordinal == 0;

                                    // fordeafults is handed to the parameter factory, which
                                    // decides what value the parameter represents.
                                    IParameter param = PropertyParameter.CreatePropertyParameter(configobject, pi, fordeafults);

                                    // The property's metadata token is passed along with the
                                    // explicit ordinal.
                                    ConfigParameter cp = new ConfigParameter(owner, configobject as IConfigurable, groupordinal, pi.Name, pca.Ordinal, pi.MetadataToken, param, pca);
                                    retval.Add(cp);
                                }
                            }
                        }
                    }
                }
                else
                    Tracing.WarnTrace("ConfigUtil.GetObjectConfigParameters(), The IConfigurable class '{0}' must also have a UserConfigurableAttribute decalred on it in order for it to be configurable.", configobject.GetType().Name);
            }

            if(configobject is IConfigurableEx)
            {
                // Extra parameters are requested for the same group ordinal and take part in the
                // all-zero ordinal check.
                foreach(ConfigParameter p in (configobject as IConfigurableEx).GetExConfigParameters(groupordinal))
                {
                    // Params are only re-indexed when none of them is explicitly marked with an ordinal.
                    reIndex &= p.ParamOrdinal == 0;

                    retval.Add(p);
                }
            }
            // Example: three parameters all with ordinal 0 are sorted by ParamOrdinal2 and then
            // receive ordinals 0, 1 and 2. If any one declared, say, ordinal 5, nothing is sorted
            // or renumbered, and the list stays in discovery order.
            if(reIndex)
            {
                retval.Sort(delegate(ConfigParameter a, ConfigParameter b)
                {
                    return a.ParamOrdinal2.CompareTo(b.ParamOrdinal2);
                });
                for(int i = 0; i < retval.Count; i++)
                {
                    retval[i].SetParamOrdinal(i);
                }
            }

            return retval.ToArray();
        }


        /// <summary>
        /// Assigns 0, 1, 2 and onward in the order the sequence enumerates; it does not sort. A
        /// lazy sequence is enumerated exactly once.
        /// </summary>
        public static void ReIndexParams(IEnumerable<ConfigParameter> configparams)
        {
            int i = 0;
            foreach(ConfigParameter cp in configparams)
            {
                cp.SetParamOrdinal(i++);
            }
        }


        /// <summary>
        /// Iterates the configurable properties of an IConfigurable instance and writes the settings to the passed-in XmlNode.
        /// </summary>
        /// <param name="chartobject">
        /// The IConfigurable object whose configuration information is to be saved.
        /// </param>
        /// <param name="xmlNode">The parent Xml node to save the setting into.</param>
        /// <param name="defaultonly">
        /// If this parameter is set to true, only those setting that have a [DefaultOverridable] attribute decalred on them with a true value for the
        /// .Allowed property will be saved to the XML node.
        /// </param>
        /// <param name="createsetttingsnode">
        /// True if the settings node should be created and the configuration settings saved into that node. False if the settings should be saved
        /// directly into the passed-in XmlNode.
        /// </param>
        public static void SaveConfigSettings(object chartobject, XmlNode xmlNode, bool defaultonly = false, bool createsetttingsnode = false, ConfigContext context = null, bool autoRecurse = true)
        {
            context = context ?? ConfigContext.Default;

            XmlElement settingsnode = xmlNode as XmlElement;
            // An existing ConfigSettings child is reused; otherwise a new one is created but
            // attached only at the end, and only if something was written into it.
            if(createsetttingsnode)
            {
                settingsnode = xmlNode.SelectSingleNode("child::ConfigSettings") as XmlElement;
                if(settingsnode == null)
                    settingsnode = xmlNode.OwnerDocument.CreateElement("ConfigSettings");
            }

            // GetCustomAttribute<T> throws AmbiguousMatchException when several
            // ConfigurableAttributes apply, so exactly zero or one is expected.
            if((chartobject is IConfigurable) && chartobject.GetType().GetCustomAttribute<ConfigurableAttribute>(true) != null)
            {
                PropertyInfo[] properties = chartobject.GetType().GetProperties();
                for(int i = 0; i < properties.Length; i++)
                {
                    PropertyInfo pi = properties[i];
                    PropertyConfigAttribute pca = pi.GetCustomAttribute<PropertyConfigAttribute>(true);
                    // A property that is not restorable, or that is restore-only, is never written
                    // by any branch below.
                    bool restoreOnly = pca != null && (pca.Restorable == false || pca.RestoreOnly);

                    // The interface is matched by name through GetInterface, so any interface
                    // named IConfigurable satisfies the check.
                    if(pi.PropertyType.GetInterface("IConfigurable", false) != null && !restoreOnly)
                    {
                        object[] attributes = pi.GetCustomAttributes(typeof(PropertyConfigAttribute.RecurseAttribute), true);
                        // A nested object is saved when its property has a RecurseAttribute with
                        // Recurse true, or whenever autoRecurse is set. Recursive calls always
                        // pass true, so autoRecurse=false affects only the top-level object.
                        // Without either condition the property falls through to the plain
                        // attribute path below.
                        if((attributes.Length > 0 && ((PropertyConfigAttribute.RecurseAttribute)attributes[0]).Recurse) || autoRecurse)
                        {
                            // A property whose getter takes parameters is an indexer, and it
                            // cannot be read without an index.
                            if(pi.GetGetMethod().GetParameters().Length != 0)
                            {
                                // cannot save indexed properties
                                continue;
                            }

                            XmlElement propertysettings = xmlNode.OwnerDocument.CreateElement("PropertySettings");
                            propertysettings.SetAttribute("propertyname", pi.Name);
                            object defaultValue = null;
                            object currentValue = pi.GetValue(chartobject, null);

                            // A nested value equal to its DefaultValueAttribute value is skipped
                            // entirely, so nothing is written for it.
                            object[] defaultAttribs = pi.GetCustomAttributes(typeof(DefaultValueAttribute), false);
                            if(defaultAttribs.Length != 0)
                                defaultValue = (defaultAttribs[0] as DefaultValueAttribute).Value;

                            if(defaultValue != null && defaultValue.Equals(currentValue))
                                continue;

                            // Recursing with createsetttingsnode=true places the nested object's
                            // plain values in a ConfigSettings child of PropertySettings, which is
                            // the layout RestoreConfigSettings expects. A null nested value writes
                            // nothing, because null matches none of the type checks.
                            SaveConfigSettings(pi.GetValue(chartobject, null), propertysettings, defaultonly, true, context, true);
                            // An empty PropertySettings element is dropped, so the continue means
                            // nothing else is written for this property.
                            if(propertysettings.ChildNodes.Count > 0)
                                xmlNode.AppendChild(propertysettings);
                            continue;
                        }
                    }
                    else if((chartobject is IConfigurableListHost) && !restoreOnly && pi.PropertyType.IsGenericType && pi.PropertyType.GetGenericTypeDefinition() == typeof(List<>))
                    {
                        // Applies only to hosts exposing closed List<T> properties, and it runs
                        // whether or not the property has a PropertyConfigAttribute. defaultonly
                        // and member filters are not consulted here.
                        XmlElement listroot = xmlNode.OwnerDocument.CreateElement("ListPropertySettings");
                        listroot.SetAttribute("propertyname", pi.Name);

                        // A null list still reaches the check below and produces no element.
                        if(pi.GetValue(chartobject) is System.Collections.IList elements)
                        {
                            for(int x = 0; x < elements.Count; x++)
                            {
                                XmlElement node = xmlNode.OwnerDocument.CreateElement("ListItem");
                                // Each item is saved like a top-level object with its own
                                // ConfigSettings child.
                                SaveConfigSettings(elements[x], node, defaultonly, true, context, true);
                                // Items that write nothing are dropped, so on restore the list is
                                // rebuilt with only the items that had saved values.
                                if(node.ChildNodes.Count > 0)
                                    listroot.AppendChild(node);
                            }
                        }
                        if(listroot.ChildNodes.Count > 0)
                            xmlNode.AppendChild(listroot);
                        continue;
                    }

                    // Plain values are written only for properties whose PropertyConfigAttribute
                    // is restorable and not restore-only.
                    if(pca != null && pca.Restorable == true && !pca.RestoreOnly)
                    {
                        // With defaultonly, only a property whose DefaultOverridableAttribute has
                        // Allowed false is skipped. A property with no such attribute is still
                        // written.
                        if(defaultonly && pi.GetCustomAttribute<DefaultOverridableAttribute>(true) is DefaultOverridableAttribute attr && !attr.Allowed)
                            continue;

                        object defaultValue = null;
                        object val = pi.GetValue(chartobject, null);

                        object[] defaultAttribs = pi.GetCustomAttributes(typeof(DefaultValueAttribute), false);

                        foreach(object defattr in defaultAttribs)
                        {
                            // The check passes only when the attribute's runtime type is exactly
                            // DefaultValueAttribute (or a base of it), so a derived attribute
                            // class never supplies the default here.
                            if(defattr.GetType().IsAssignableFrom(typeof(DefaultValueAttribute)))
                            {
                                defaultValue = (defattr as DefaultValueAttribute).Value;
                                break;
                            }
                        }

                        // Values equal to their declared default are omitted. A null value is
                        // never written, because of the null check below.
                        if(defaultValue == null || val == null || !val.Equals(defaultValue))
                        {
                            // Handles a default declared as an int on an enum property, where the
                            // boxed enum never Equals the boxed int. Example: with Blue = 2 and
                            // [DefaultValue(2)], the value Blue converts to 2 and matches, so it
                            // is skipped. Convert.ToInt32 throws OverflowException for enum values
                            // outside the int range.
                            if(defaultValue != null && val != null && val.GetType().IsEnum)
                            {
                                int oval = Convert.ToInt32(val);
                                Type t = defaultValue.GetType();
                                if(t == oval.GetType() && oval.Equals(defaultValue))
                                    continue;
                            }

                            if(pi.GetValue(chartobject, null) != null)
                                settingsnode.SetAttribute(pi.Name, EncodePropertyValue(pi.GetValue(chartobject, null), context));
                        }
                    }
                }
            }

            if(chartobject is IConfigurableEx)
            {
                // Extra parameters are always requested for group 0. Each is stored as an
                // attribute named by its ParamId, and a null ParamValue is written as an empty
                // string.
                IEnumerable<ConfigParameter> parms = (chartobject as IConfigurableEx).GetExConfigParameters(0);
                XmlElement exnode = xmlNode.OwnerDocument.CreateElement("ConfigExSettings");
                foreach(ConfigParameter p in parms)
                {
                    exnode.SetAttribute(p.ParamId, EncodePropertyValue(p.ParamValue, context));
                }

                if(exnode.Attributes.Count > 0)
                    xmlNode.AppendChild(exnode);
            }

            if(createsetttingsnode)
            {
                // The ConfigSettings element is attached, or moved to the end if it was already a
                // child, only when it holds attributes or children.
                if(settingsnode.Attributes.Count > 0 || settingsnode.ChildNodes.Count > 0)
                    xmlNode.AppendChild(settingsnode);
            }
        }


        /// <summary>
        /// Iterates the configurable properties of an IConfigurable instance and writes the settings to the passed-in XmlNode.
        /// </summary>
        /// <param name="chartobject">
        /// The IConfigurable object whose configuration information is to be saved.
        /// </param>
        /// <param name="xmlNode">The parent Xml node to save the setting into.</param>
        /// <param name="defaultonly">
        /// If this parameter is set to true, only those setting that have a [DefaultOverridable] attribute decalred on them with a true value for the
        /// .Allowed property will be saved to the XML node.
        /// </param>
        /// <param name="createsetttingsnode">
        /// True if the settings node should be created and the configuration settings saved into that node. False if the settings should be saved
        /// directly into the passed-in XmlNode.
        /// </param>
        /// <param name="filter">
        /// The filter used to resolve the default values of properties marked with a theme default value.
        /// </param>
        public static void SaveConfigSettings(object chartobject, XmlNode xmlNode, bool defaultonly, bool createsetttingsnode, ConfigContext context, IDefaultValueFilter filter, bool autoRecurse = true)
        {
            context = context ?? ConfigContext.Default;

            XmlElement settingsnode = xmlNode as XmlElement;
            if(createsetttingsnode)
            {
                settingsnode = xmlNode.SelectSingleNode("child::ConfigSettings") as XmlElement;
                if(settingsnode == null)
                    settingsnode = xmlNode.OwnerDocument.CreateElement("ConfigSettings");
            }

            if(chartobject is IConfigurable)
            {
                object[] attributes = chartobject.GetType().GetCustomAttributes(typeof(ConfigurableAttribute), true);
                // Here the ConfigurableAttribute count is checked directly: none or several means
                // no properties are saved, without any warning.
                if(attributes.Length == 1)
                {
                    PropertyInfo[] properties = chartobject.GetType().GetProperties();
                    for(int i = 0; i < properties.Length; i++)
                    {
                        PropertyInfo pi = properties[i];

                        object[] configAttribs = pi.GetCustomAttributes(typeof(PropertyConfigAttribute), true);
                        // Only the first PropertyConfigAttribute is considered, for both the
                        // restore-only test and the write decision below.
                        bool restoreOnly = configAttribs.Length > 0 && ((((PropertyConfigAttribute)configAttribs[0]).Restorable == false || ((PropertyConfigAttribute)configAttribs[0]).RestoreOnly));

                        if(pi.PropertyType.GetInterface("IConfigurable", false) != null && !restoreOnly)
                        {
                            object[] a = pi.GetCustomAttributes(typeof(PropertyConfigAttribute.RecurseAttribute), true);
                            if((a.Length > 0 && ((PropertyConfigAttribute.RecurseAttribute)a[0]).Recurse) || autoRecurse)
                            {
                                if(pi.GetGetMethod().GetParameters().Length != 0)
                                {
                                    // cannot save indexed properties
                                    continue;
                                }

                                XmlElement propertysettings = xmlNode.OwnerDocument.CreateElement("PropertySettings");
                                propertysettings.SetAttribute("propertyname", pi.Name);
                                object defaultValue = null;
                                object currentValue = pi.GetValue(chartobject, null);

                                // The theme default takes precedence over DefaultValueAttribute
                                // when deciding whether a nested object still matches its default.
                                if(pi.GetCustomAttributes(typeof(ThemeDefaultValueAttribute), true).Length != 0)
                                {
                                    defaultValue = filter.GetDefaultValue(chartobject, pi);
                                }

                                if(defaultValue == null)
                                {
                                    object[] defaultAttribs = pi.GetCustomAttributes(typeof(DefaultValueAttribute), false);
                                    if(defaultAttribs.Length != 0)
                                        defaultValue = (defaultAttribs[0] as DefaultValueAttribute).Value;
                                }

                                if(defaultValue != null && defaultValue.Equals(currentValue))
                                    continue;

                                // The filter is passed down so nested objects resolve their theme
                                // defaults the same way.
                                SaveConfigSettings(pi.GetValue(chartobject, null), propertysettings, defaultonly, true, context, filter, true);
                                if(propertysettings.ChildNodes.Count > 0)
                                    xmlNode.AppendChild(propertysettings);
                                continue;
                            }
                        }

                        if(configAttribs.Length > 0)
                        {
                            PropertyConfigAttribute pca = configAttribs[0] as PropertyConfigAttribute;
                            if(pca != null && pca.Restorable == true && !pca.RestoreOnly)
                            {
                                // The rule is the same as in the first overload: only an explicit
                                // Allowed=false excludes the property when saving defaults.
                                if(defaultonly)
                                {
                                    object[] defAttribs = pi.GetCustomAttributes(typeof(DefaultOverridableAttribute), true);
                                    if(defAttribs.Length != 0 && !(defAttribs[0] as DefaultOverridableAttribute).Allowed)
                                        continue;
                                }

                                object defaultValue = null;
                                object val = pi.GetValue(chartobject, null);
                                if(pi.GetCustomAttributes(typeof(ThemeDefaultValueAttribute), true).Length != 0)
                                {
                                    defaultValue = filter.GetDefaultValue(chartobject, pi);
                                }

                                // DefaultValueAttribute is consulted only when the theme filter
                                // supplied nothing or the property has no theme attribute.
                                if(defaultValue == null)
                                {
                                    object[] defaultAttribs = pi.GetCustomAttributes(typeof(DefaultValueAttribute), false);

                                    foreach(object attr in defaultAttribs)
                                    {
                                        if(attr.GetType().IsAssignableFrom(typeof(DefaultValueAttribute)))
                                        {
                                            defaultValue = (attr as DefaultValueAttribute).Value;
                                            break;
                                        }
                                    }
                                }

                                if(defaultValue == null || val == null || !val.Equals(defaultValue))
                                {
                                    // Same int-versus-enum default comparison as in the first
                                    // overload, including the overflow behaviour of
                                    // Convert.ToInt32.
                                    if(defaultValue != null && val != null && val.GetType().IsEnum)
                                    {
                                        int oval = Convert.ToInt32(val);
                                        Type t = defaultValue.GetType();
                                        if(t == oval.GetType() && oval.Equals(defaultValue))
                                            continue;
                                    }

                                    if(pi.GetValue(chartobject, null) != null)
                                        settingsnode.SetAttribute(pi.Name, EncodePropertyValue(pi.GetValue(chartobject, null), context));
                                }
                            }
                        }
                    }
                }
            }


            if(chartobject is IConfigurableEx)
            {
                IEnumerable<ConfigParameter> parms = (chartobject as IConfigurableEx).GetExConfigParameters(0);
                XmlElement exnode = xmlNode.OwnerDocument.CreateElement("ConfigExSettings");
                foreach(ConfigParameter p in parms)
                {
                    exnode.SetAttribute(p.ParamId, EncodePropertyValue(p.ParamValue, context));
                }

                if(exnode.Attributes.Count > 0)
                    xmlNode.AppendChild(exnode);
            }


            if(createsetttingsnode)
            {
                if(settingsnode.Attributes.Count > 0 || settingsnode.ChildNodes.Count > 0)
                    xmlNode.AppendChild(settingsnode);
            }
        }


        public static void RestoreConfigSettings(object chartobject, XmlNode xmlNode, bool findsetttingsnode = false, ConfigContext context = null)
        {
            context = context ?? ConfigContext.Default;

            // A null or non-element node is a no-op, which also ends recursion on missing nested
            // nodes.
            if(xmlNode == null || xmlNode.NodeType != XmlNodeType.Element)
                return;

            XmlElement settingsnode = xmlNode as XmlElement;
            if(findsetttingsnode)
                settingsnode = xmlNode.SelectSingleNode("child::ConfigSettings") as XmlElement;

            {
                if(settingsnode != null)
                {
                    for(int i = 0; i < settingsnode.Attributes.Count; i++)
                    {
                        XmlAttribute attrib = settingsnode.Attributes[i];
                        // Attributes that match no public property are ignored silently.
                        PropertyInfo pi = chartobject.GetType().GetProperty(attrib.Name);
                        // Only a NotAllowed result for SettingsRestore blocks a value; other
                        // filter results still allow it.
                        if(pi != null && EvaluateMemberFilter(context.MemberFilter, pi, FilterReason.SettingsRestore) != ConfigFilter.NotAllowed)
                        {
                            PropertyConfigAttribute pca = pi.GetCustomAttribute<PropertyConfigAttribute>(true);
                            if(pca != null && pca != null)
                            {
                                // Restore-only properties, which are never saved, are still
                                // accepted here when present in the XML.
                                if(pca.Restorable || pca.RestoreOnly)
                                {
                                    var val = attrib.Value;
                                    // Float, double and decimal properties, nullable or not, with
                                    // a MaxValue below 1000 and text containing a comma but no
                                    // dot, have the comma read as the decimal mark. Such a value
                                    // never needs a thousands separator, so "0,5" becomes "0.5",
                                    // while "1,5.0" is left unchanged.
                                    if(pi.PropertyType == typeof(float) || pi.PropertyType == typeof(float?) ||
                                        pi.PropertyType == typeof(double) || pi.PropertyType == typeof(double?) ||
                                        pi.PropertyType == typeof(decimal) || pi.PropertyType == typeof(decimal?))
                                    {
                                        if(pca.HasMaxValue && pca.MaxValue < 1000 && val.Contains(",") && !val.Contains("."))
                                            val = val.Replace(',', '.');
                                    }
                                    // Decoding uses the declared property type, whereas saving
                                    // chose its encoder from the runtime value type.
                                    object value = DecodePropertyValue(pi.PropertyType, val, context);

                                    // A null decode leaves the property at its current value.
                                    if(value != null)
                                    {
                                        if(pi.CanWrite)
                                            pi.SetValue(chartobject, value, null);
                                        else
                                            Tracing.WarnTrace("ConfigUtil.RestoreConfigSettings(), Unable to restore {0}.{1} to value {2} because property {1} is readonly.", chartobject.GetType().Name, pi.Name, value);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            {
                // Nested settings are restored into the object the property currently holds rather
                // than into a new instance. If that property is null, its saved nested settings
                // are ignored. Each node needs a propertyname attribute.
                foreach(XmlNode node in xmlNode.SelectNodes("child::PropertySettings"))
                {
                    PropertyInfo pi = chartobject.GetType().GetProperty(node.Attributes["propertyname"].Value);
                    if(pi != null)
                    {
                        object value = pi.GetValue(chartobject, null);
                        // findsetttingsnode=true matches the ConfigSettings child that the save
                        // path creates inside PropertySettings.
                        if(value != null)
                            RestoreConfigSettings(value, node, true, context);
                    }
                }
            }

            {
                // Lists are rebuilt only when the object implements IConfigurableListHost,
                // mirroring the condition used when saving.
                if(chartobject is IConfigurableListHost hostobj)
                {
                    foreach(XmlNode node in xmlNode.SelectNodes("child::ListPropertySettings"))
                    {
                        PropertyInfo pi = chartobject.GetType().GetProperty(node.Attributes["propertyname"].Value);
                        if(pi != null)
                        {
                            System.Collections.IList cl = pi.GetValue(chartobject) as System.Collections.IList;
                            Type itemtype = pi.PropertyType.GenericTypeArguments[0];
                            // The list is emptied before any item is created, so items that fail
                            // to construct or restore are lost rather than kept from before.
                            cl.Clear();
                            foreach(XmlNode itemnode in node.SelectNodes("child::ListItem"))
                            {
                                try
                                {
                                    // Each item needs a public parameterless constructor of the
                                    // list's element type.
                                    object item = Activator.CreateInstance(itemtype);
                                    if(item != null)
                                    {
                                        RestoreConfigSettings(item, itemnode, true, context);
                                        // The host adds the restored item itself, by property
                                        // name, instead of this method calling IList.Add.
                                        hostobj.AddItem(pi.Name, item);
                                    }
                                }
                                catch(Exception e)
                                {
                                    // A failing item is traced and skipped, and the remaining
                                    // items are still restored.
                                    Tracing.ErrorTrace("ConfigUtil.RestoreConfigSettings(), Error creating instance of type {0}, while restoring config settings for list property {1} of {2}. Error: {3}", itemtype, pi.Name, chartobject.GetType().Name, e);
                                }
                            }
                        }
                    }
                }
            }
        }


        public static void ResetConfigDefaults(object chartobject)
        {
            // Uses the shared SystemDefaultValueFilter instance as the source of defaults.
            ResetConfigDefaults(chartobject, SystemDefaultValueFilter.instance);
        }


        public static void ResetConfigDefaults(object chartobject, IDefaultValueFilter filter)
        {
            if(chartobject is IConfigurable)
            {
                object[] attributes = chartobject.GetType().GetCustomAttributes(typeof(ConfigurableAttribute), true);
                // Objects without exactly one ConfigurableAttribute are left untouched.
                if(attributes.Length == 1)
                {
                    PropertyInfo[] properties = chartobject.GetType().GetProperties();
                    for(int i = 0; i < properties.Length; i++)
                    {
                        PropertyInfo pi = properties[i];

                        bool ignoreAttribChecks = false;
                        bool isConfigurable = pi.PropertyType.GetInterface("IConfigurable", false) != null;
                        bool hasDefaultThemeValueAttrib = pi.GetCustomAttributes(typeof(ThemeDefaultValueAttribute), true).Length != 0;

                        if(isConfigurable)
                        {
                            // A theme-defaulted nested object is replaced by the filter's instance
                            // only when that instance is non-null and the current value is null or
                            // of the same runtime type. Either way the plain value reset below is
                            // skipped.
                            if(hasDefaultThemeValueAttrib)
                            {
                                var definst = filter.GetDefaultValue(chartobject, pi);
                                var curr = pi.GetValue(chartobject, null);
                                if(definst != null && (curr == null || definst.GetType() == curr.GetType()))
                                    pi.SetValue(chartobject, definst, null);

                                ignoreAttribChecks = true;
                            }
                            else
                            {
                                // Other nested objects are reset in place. A null nested value
                                // does nothing, because null is not IConfigurable.
                                ResetConfigDefaults(pi.GetValue(chartobject, null), filter);
                                ignoreAttribChecks = true;
                            }
                        }

                        if(pi.CanRead && pi.CanWrite && !ignoreAttribChecks)
                        {
                            object val = filter.GetDefaultValue(chartobject, pi);
                            object curr = pi.GetValue(chartobject, null);
                            // A null default never clears a value. A default whose runtime type
                            // differs from the current value's, such as a boxed int for an enum
                            // property, is not applied. An equal value is not set again.
                            if(val != null && (curr == null || (val.GetType() == curr.GetType() && !curr.Equals(val))))
                            {
                                pi.SetValue(chartobject, val, null);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the single T on a property, inherited ones included. With several, it returns
        /// the first whose runtime type is exactly T, skipping derived attribute types. With none,
        /// or with no exact match, it returns null.
        /// </summary>
        public static T GetSinglePropertyAttribute<T>(PropertyInfo pi)
            where T : class
        {
            var attribs = pi.GetCustomAttributes(typeof(T), true);
            if(attribs.Length == 1)
                return attribs[0] as T;

            foreach(var attr in attribs)
            {
                if(attr.GetType() == typeof(T))
                    return attr as T;
            }
            return default(T);
        }


        /// <summary>
        /// Returns a property's declared DefaultValueAttribute value, or null. Null also stands for
        /// a missing property, an object that is not configurable, and any exception, all of which
        /// are traced except the non-configurable case. ThemeDefaultValueAttribute is not
        /// consulted.
        /// </summary>
        public static object GetDefaultValue(object configobject, string propertyname)
        {
            try
            {
                ConfigurableAttribute configurableAttribute = ConfigurableAttribute.GetAttribute(configobject);

                if(configobject is IConfigurable && configurableAttribute != null)
                {
                    PropertyInfo pi = configobject.GetType().GetProperty(propertyname);
                    if(pi != null)
                    {
                        object defaultValue = null;
                        object[] allAttrs = pi.GetCustomAttributes(typeof(PropertyConfigAttribute), true);

                        // If this property has config attributes, go ahead and try to get the default value.
                        if(allAttrs.Length == 1)
                        {
                            object[] defaultAttribs = pi.GetCustomAttributes(typeof(DefaultValueAttribute), true);
                            if(defaultAttribs.Length == 1)
                                defaultValue = (defaultAttribs[0] as DefaultValueAttribute)!.Value;
                        }

                        return defaultValue;
                    }
                    Tracing.ErrorTrace("ConfigUtil.GetDefaultValue(), Error: Property '{0}' not found on Type '{1}'", propertyname, configobject.GetType().Name);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("ConfigUtil.GetDefaultValue(), Error: {0}", e);
            }
            return null;
        }

        /// <summary>
        /// Converts a MemberInfo, such as an enum field handed to member filters by this class,
        /// back into a T value. It requires T to be an enum and the member to be a field declared
        /// by T. Otherwise value is default(T) and the result is false.
        /// </summary>
        public static bool TryGetEnumValue<T>(MemberInfo mi, out T value)
            where T : struct, IConvertible
        {
            // The struct and IConvertible constraints also admit types like int, so the enum
            // requirement is enforced at run time.
            if(!typeof(T).IsEnum)
                throw new ArgumentException("T must be an Enum type.");

            if(mi.DeclaringType == typeof(T))
            {
                if(mi is FieldInfo fi)
                {
                    // Enum members are static fields, so they are read with a null target.
                    value = (T)fi.GetValue(null)!;
                    return true;
                }
            }


            value = default(T);
            return false;
        }

        #region -- Basic Filter support --

        /// <summary>
        /// Combines a possibly multicast filter delegate. Each subscriber is invoked on its own,
        /// the first NotAllowed wins immediately, and otherwise the result with the largest
        /// underlying value is returned. A null delegate gives NoFilter.
        /// </summary>
        public static ConfigFilter EvaluateMemberFilter(Func<MemberInfo, FilterReason, ConfigFilter> func, MemberInfo mi, FilterReason r)
        {
            // Starting at NoFilter means a filter result whose underlying value is below
            // NoFilter's can never be returned.
            int ufilter = (int)ConfigFilter.NoFilter;
            if(func != null)
            {
                foreach(var d in func.GetInvocationList())
                {
                    try
                    {
                        ConfigFilter f = ((Func<MemberInfo, FilterReason, ConfigFilter>)d).Invoke(mi, r);
                        // Later subscribers are not invoked once one returns NotAllowed.
                        if(f == ConfigFilter.NotAllowed)
                            return f;
                        ufilter = Math.Max(ufilter, (int)f);
                    }
                    catch(Exception e)
                    {
                        Tracing.ErrorTrace("ConfigUtil.EvaluateMemberFilter(), Member filter raised an uhandled exception: {0}", e);
                        // A throwing filter counts as NotAllowed and stops evaluation, so errors
                        // never widen access.
                        return ConfigFilter.NotAllowed;
                    }
                }
            }
            return (ConfigFilter)ufilter;
        }
        #endregion

        #endregion

        #region -- Private Interface --

        /// <summary>
        /// UInt64-based enums convert directly. All other underlying types go through Int64 and are
        /// reinterpreted, so negatives sign-extend, for example an int -1 becomes all 64 bits set.
        /// </summary>
        private static ulong ToUInt64Bits(object value)
        {
            if(Type.GetTypeCode(Enum.GetUnderlyingType(value.GetType())) == TypeCode.UInt64)
                return Convert.ToUInt64(value);
            return unchecked((ulong)Convert.ToInt64(value));
        }

        /// <summary>
        /// A null value encodes as an empty string. Otherwise the context's encoder is used when it
        /// claims the runtime type, and XmlUtil handles everything else.
        /// </summary>
        internal static string EncodePropertyValue(object val, ConfigContext context)
        {
            if(val != null)
            {
                if(context.CanEncodeType(val.GetType()))
                {
                    return context.EncodeValue(val);
                }


                return XmlUtil.EncodeXmlValue(val);
            }
            return String.Empty;
        }

        /// <summary>
        /// Returns null for null text. The choice between the context decoder and XmlUtil depends
        /// on the declared type passed in, not on the text.
        /// </summary>
        internal static object? DecodePropertyValue(Type type, string enc, ConfigContext context)
        {
            if(enc != null)
            {
                if(context.CanEncodeType(type))
                {
                    return context.DecodeValue(type, enc);
                }
                return XmlUtil.DecodeXmlValue(type, enc);
            }
            return null;
        }
        #endregion
    }
}
