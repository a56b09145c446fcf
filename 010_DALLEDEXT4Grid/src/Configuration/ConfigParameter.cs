using System;
using System.Linq;
using System.Reflection;
using System.ComponentModel;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// Object for passing dynamic parameters for user configuration
    /// via the MT4Grid configuration system. Parameters defined as such, 
    /// are automatically shown on the configuration pane if the object 
    /// providing them is added to the system as a configuration object.
    /// </summary>
    public class ConfigParameter
    {
        /// <summary>
        /// Null is allowed here; without a host, IsEnabled skips the member filter and UpdateValue
        /// sets the value without posting a PostConfig event.
        /// </summary>
        private IConfigHost    mHost;
        /// <summary>
        /// Starts empty so GroupName falls back to the config object's ObjectName unless the
        /// nine-argument constructor supplies a group name.
        /// </summary>
        private string         mGroupName = string.Empty;
        private IConfigurable mConfigObject;
        private int            mGroupOrdinal;
        private string         mParamName;
        private int            mParamOrdinal;
        private int mParamOrdinal2;
        private IParameter      mParameter;
        private PropertyConfigAttribute mAttr;

        /// <summary>
        /// creates a dynamic configuration param from members and attributes of a
        /// class implementing IConfigurable
        /// </summary>
        /// <param name="host">config host (host of plugin)</param>
        /// <param name="configobject">the config object to which this refers</param>
        /// <param name="groupordinal">sort order within a group</param>
        /// <param name="paramname">name of parameter</param>
        /// <param name="paramordinal">sort order withing parameters</param>
        /// <param name="paramordinal2">sort order withing parameters</param>
        /// <param name="pinfo">property targeted by the parameter</param>
        /// <param name="attr">config attribute on field</param>
        internal ConfigParameter( IConfigHost host, 
			                  IConfigurable configobject,
			                  int   groupordinal, 
			                  string paramname, 
			                  int paramordinal,
			                  int paramordinal2,
			                  PropertyInfo pinfo,
			                  PropertyConfigAttribute attr )
        {
            mHost         = host;
            mConfigObject = configobject;
            mGroupOrdinal = groupordinal;
            mParamName    = paramname;
            mParamOrdinal = paramordinal;
            mParamOrdinal2 = paramordinal2;
            // The property is wrapped here, so IsEnabled can later reach its PropertyInfo and
            // apply the host's member filter.
            mParameter    = new PropertyParameter (configobject,pinfo);
            mAttr         = attr;
        }

        /// <summary>
        /// Takes a ready-made IParameter. If it is not a PropertyParameter, IsEnabled only asks the
        /// config object and never applies the member filter.
        /// </summary>
        public ConfigParameter (IConfigHost host,
                          IConfigurable configobject,
                          int groupordinal,
                          string paramname,
                          int paramordinal,
                          int paramordinal2,
                          IParameter param,
                          PropertyConfigAttribute attr)
        {
            mHost = host;
            mConfigObject = configobject;
            mGroupOrdinal = groupordinal;
            mParamName = paramname;
            mParamOrdinal = paramordinal;
            mParamOrdinal2 = paramordinal2;
            mParameter = param;
            mAttr = attr;
        }

        /// <summary>
        /// Same as the previous constructor, but with an explicit group name that overrides the
        /// config object's ObjectName in GroupName.
        /// </summary>
        public ConfigParameter (IConfigHost host,
                          IConfigurable configobject,
                          int groupordinal,
                          string groupname,
                          string paramname,
                          int paramordinal,
                          int paramordinal2,
                          IParameter param,
                          PropertyConfigAttribute attr)
        {
            mHost = host;
            mConfigObject = configobject;
            mGroupOrdinal = groupordinal;
            mGroupName = groupname;
            mParamName = paramname;
            mParamOrdinal = paramordinal;
            mParamOrdinal2 = paramordinal2;
            mParameter = param;
            mAttr = attr;
        }

        /// <summary>
        /// Configuration host associated with this parameter
        /// </summary>
        public IConfigHost Host
        {
            get { return mHost; }
        }

        /// <summary>
        /// Underlying parameter (targeted field)
        /// </summary>
        public IParameter Parameter
        {
            get { return mParameter; }
        }

        /// <summary>
        /// Sets the relative ordinal for sorting this parameter amongst other but within its
        /// group.
        /// </summary>

        public void SetParamOrdinal (int i)
        {
            mParamOrdinal = i;
        }
        /// <summary>
        /// Parameter Id is the fully qualified name of the targeted field (parameter)
        /// </summary>
        public string ParamId
        {
            get { return mParameter.Id; }
        }
        /// <summary>
        /// relative order of group associated with this parameter
        /// </summary>
        public int GroupOrdinal
        {
            get
            {
                return mGroupOrdinal;
            }
            set
            {
                mGroupOrdinal = value;
            }
        }

        public string GroupName
        {
            get
            {
                // Both null and empty count as unset, so the group then takes the owning object's
                // name.
                if ( !string.IsNullOrEmpty (mGroupName) ) return mGroupName;
                return mConfigObject.ObjectName;
            }
        }

        /// <summary>
        /// the object owning the configuration object to which this parameter refers.
        /// </summary>
        public object Owner
        {
            get
            {
                return mConfigObject;
            }
        }

        /// <summary>
        /// Configurable attributes associated with the object to which this parameter belongs.
        /// </summary>
        public ConfigurableAttribute OwnerConfig
        {
            get
            {
                try
                {
                    // Inherited attributes are included. If more than one matches, the result is
                    // null, the same as when none is found.
                    object[] o = mConfigObject.GetType ().GetCustomAttributes (typeof(ConfigurableAttribute), true);
                    if ( o.Length == 1 )
                    {
                        return o [ 0 ] as ConfigurableAttribute;
                    }
                }
                catch ( Exception ex )
                {
                    // Reflection failures are traced and reported as null, so callers cannot tell
                    // an error from a missing attribute.
                    Tracing.ErrorTrace ("ConfigParameter.get_OwnerConfig(), Error: {0}", ex);
                    return null;
                }
                return null;
            }
        }
        /// <summary>
        /// name of parameter (as configured either by Attribute ParamConfig, or by default
        /// derived from field name sans m-Variable
        /// </summary>
        public string ParamName
        {
            get
            {
                // Only an exactly empty DisplayName falls back to the constructor name. A null
                // DisplayName is returned as it is.
                return mAttr.DisplayName == string.Empty ? mParamName : mAttr.DisplayName;
            }
        }
        /// <summary>
        /// Description used for tool tip
        /// </summary>
        public string ParamDescription
        {
            get { return mAttr.Description; }
        }
        /// <summary>
        /// Hot key (one character) that can be used to jump of the parameter.
        /// </summary>
        public string HotKeyText
        {
            get
            {
                // Modifier prefixes are expanded in place, for example "^S" becomes "Ctrl-S" and
                // "*&X" becomes "Shift-Alt-X".
                if ( mAttr.HotKey != string.Empty ) return mAttr.HotKey.Replace ("^", "Ctrl-").Replace ("&", "Alt-").Replace ("*", "Shift-");
                return string.Empty;
            }
        }
        /// <summary>
        /// relative ordinal (sorting order)
        /// </summary>
        public int ParamOrdinal
        {
            get { return mParamOrdinal; }
        }
        /// <summary>
        /// secondary ordinal field (sorting)
        /// </summary>
        public int ParamOrdinal2
        {
            get { return mParamOrdinal2; }
        }
        /// <summary>
        /// Actual value of parameter
        /// </summary>
        public object ParamValue
        {
            get
            {
                if ( mParameter == null ) return null;
                return mParameter.GetValue ();
            }
        }
        /// <summary>
        /// Type of parameter
        /// </summary>
        public Type ParamType
        {
            get
            {
                if ( mParameter == null ) return null;
                return mParameter.ParameterType;
            }
        }
        /// <summary>
        /// can be set by container / host
        /// </summary>
        public bool IsEnabled
        {
            get
            {
                if ( ( mHost != null ) &&
                   ( mParameter is PropertyParameter ) )
                {
                    PropertyParameter pp = mParameter as PropertyParameter;
                    // A parameter is enabled only when the owner allows it by name and the host's
                    // member filter, evaluated for config building, returns NoFilter.
                    return mConfigObject.IsEnabled (mParamName) && ( ConfigUtil.EvaluateMemberFilter (mHost.ConfigContext.MemberFilter,
                                                                                       pp.PropertyInfo, FilterReason.ConfigBuilding) == ConfigFilter.NoFilter );

                }
                return mConfigObject.IsEnabled (mParamName);
            }
        }

        /// <summary>
        /// Retrieves configuration data from this parameter (including factory default
        /// and type/value).
        /// </summary>
        public object [] GetData ()
        {
            // Order of entries: row key (ObjectId.GroupOrdinal.ParamName), object id, this
            // parameter, zero-padded group ordinal, display name, ordinal, current value,
            // category. Callers read them by position.
            return new object []
				{   string.Format("{0}.{1}.{2}", mConfigObject.ObjectId, mGroupOrdinal,  mParamName),
					mConfigObject.ObjectId,
					this,
					string.Format("{0:000}", mGroupOrdinal),
					this.ParamName,
					mParamOrdinal,
					this.ParamValue,
					mConfigObject is IConfigurable2 ? ((IConfigurable2)mConfigObject).ConfigCategory : new SimpleConfigCategory (mConfigObject)
				};
        }
        /// <summary>
        /// retrieves a string indicating the "kind" of object this param represents
        /// which is used by the controller for looking up suitable "editors" and
        /// "factories" used for binding configuration information to the targeted
        /// field/class/value.
        /// 
        /// </summary>
        /// <returns></returns>
        public string GetEditorName ()
        {
            // A non-empty CustomEditor always wins over the type mapping, and so does a missing
            // parameter; either way the attribute's value is returned.
            if ( ( mParameter != null ) && ( mAttr.CustomEditor == string.Empty ) )
            {
                // Enums are checked first because they are not matched by any of the exact type
                // comparisons below.
                if ( mParameter.ParameterType.IsEnum )
					return ConfigUtil.IsFlagsEnum(mParameter.ParameterType)? "FlagsEdit": "ComboEdit";

                // Only int maps to IntegerEdit; other integral types such as long or short fall
                // through to their full type name.
                if ( mParameter.ParameterType == typeof (int) )
                    return "IntegerEdit";

                if ( ( mParameter.ParameterType == typeof (System.Double) ) ||
                     ( mParameter.ParameterType == typeof (System.Single) ) ||
                     ( mParameter.ParameterType == typeof (System.Decimal) ) )
                    return "NumericSpinEdit";

                if ( ( mParameter.ParameterType == typeof (System.Drawing.Color) ) )
                    return "ColorEdit";

                if ( mParameter.ParameterType == typeof (System.Boolean) )
                    return "BooleanCombo";

                if ( mParameter.ParameterType == typeof (System.String) )
                    return "StringEdit";

                if ( mParameter.ParameterType == typeof (ButtonValue) )
                    return "ButtonEditor";

                // Unmapped types are identified by full type name, so the controller can register
                // editors per type.
                return ParamType.FullName;
            }
            return mAttr.CustomEditor != string.Empty ? mAttr.CustomEditor : string.Empty;
        }
        /// <summary>
        /// extended configuration string (currently instructions on how to evaluate/
        /// dispatch a OnButtonPressed for a ButtonValue parameter) which is one of 
        /// external, fire-event, or null. External indicates the parameter value,
        /// a  ButtonValue, when configured as "pressed", should be checked each
        /// time the parameter is evaluated for running
        /// </summary>
        public string EditorExConfig
        {
            get { return mAttr.ExConfig;}
        }

        /// <summary>
        /// updates param with new value, and generates a PostConfig event to
        /// let the system and the object know something happened.
        /// </summary>
        /// <param name="newvalue">value to set</param>
        public void UpdateValue (object newvalue)
        {
            if ( mParameter != null )
            {
                // The old value is captured before setting so the PostConfig event can report both
                // the old and the new value.
                object o = mParameter.GetValue ();

                // The event is raised only when SetValue reports success.
                if ( mParameter.SetValue (newvalue) )
                {
                    if ( mHost != null ) mHost.PostConfig (new PostConfigArgs (this, o, newvalue));
                }               
            }
        }

        /// <summary>
        /// retrieves min/max range for parameter.
        /// </summary>
        /// <returns></returns>
        public Range<decimal> GetValueRange ()
        {
            if ( mParameter != null )
            {
                // Without a limit, the bound defaults to the decimal extreme, so an unset range
                // covers every decimal value.
                decimal min = mAttr.HasMinValue ? (decimal)mAttr.MinValue : decimal.MinValue;
                decimal max = mAttr.HasMaxValue ? (decimal)mAttr.MaxValue : decimal.MaxValue;
                // The min and max are not checked against each other here; whatever the attribute
                // holds is passed through.
                return Range.Of (min, max);
            }
            // The empty range is returned only when there is no underlying parameter; attribute
            // limits are then ignored.
            return Range<decimal>.Empty;
        }
        /// <summary>
        /// retrieves the number of decimals to display for parameter (when
        /// such an attribute is specified
        /// </summary>
        public int? GetDisplayDecimals ()
        {
            // Null means no decimals attribute (or no parameter), which leaves formatting to the
            // editor.
            return mParameter != null && mAttr.HasDisplayDecimals ? mAttr.DisplayDecimals : null as int?;
        }
        /// <summary>
        /// retrieves the value increment amount (when such a thing is applicable)
        /// </summary>
        /// <returns></returns>
        public decimal? GetValueIncrement ()
        {
            return mParameter != null && mAttr.HasValueIncrement ? (decimal)mAttr.ValueIncrement : null as decimal?;
        }
        /// <summary>
        /// retrieves default value for parameter if specified (if not specified, may throw
        /// exception - it does not indicate a null value. Be careful).
        /// </summary>
        /// <returns></returns>
        public object GetDefaultValue ()
        {
            // No null check on mParameter here, unlike the other accessors; behaviour with no
            // default depends on the IParameter implementation.
            return mParameter.GetDefaultValue ();
        }
        /// <summary>
        /// group and parameter name, separated by a slash
        /// </summary>
        public override string ToString ()
        {
            // Example: group "Chart" and parameter "Width" give "Chart/Width".
            return string.Format ("{0}/{1}", GroupName, ParamName);
        }
    }
}
