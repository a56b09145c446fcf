using System.Xml;
using System.Globalization;
using System.Drawing;
using DALLEDEX.T4Grid.Types;
using System.Text;
using System;

namespace DALLEDEX.T4Grid.Configuration
{
    public static class XmlUtil
    {
        /// <summary>
        /// Gets the stored version of an Xml Config Node
        /// </summary>
        /// <param name="node">node</param>
        /// <returns>version number; default is 1</returns>
        public static int GetNodeVersion(XmlNode node)
        {
            if (node is XmlElement
                && node.Attributes["ver"] != null)
            {
                int version;
                if (int.TryParse(node.Attributes["ver"].Value, out version))
                {
                    return version;
                }
            }

            return 1;
        }

        
        /// <summary>
        /// Serializes a value in its invariant string value for Xml
        /// </summary>
        /// <param name="val">Value</param>
        /// <returns>String representation of the value</returns>
        public static string EncodeXmlValue(Object val)
        {
            // Unhandled types fall back to ToString; a null val, such as an empty nullable, gives "".
            string strval = "";
            if (val is Color)
            {
                Color c = (Color) val;
                if (false == c.IsEmpty)
                {
                    // Color is written as "#" plus the ARGB value in hex, for example opaque red
                    // becomes #FFFF0000. An empty color is written as "", which decodes back to
                    // Color.Empty.
                    strval = "#" + c.ToArgb().ToString("X8");
                }
            }
            else if (val is DateTime)
            {
                // DateTime is stored as raw ticks, so Kind is lost and decoding yields an
                // Unspecified DateTime.
                strval = ((DateTime)val).Ticks.ToString(CultureInfo.InvariantCulture);
            }
            else if (val is double)
            {
                // "R" round-trip format keeps the exact double so decoding gives back the same
                // value.
                strval = ((double)val).ToString("R", CultureInfo.InvariantCulture);
            }
            else if (val is float)
            {
                strval = ((float)val).ToString("R", CultureInfo.InvariantCulture);
            }
            else if (val is decimal)
            {
                strval = ((decimal)val).ToString(CultureInfo.InvariantCulture);
            }
            else if (val is int?)
            {
                // A boxed nullable with a value boxes as its underlying type, so int values are
                // normally caught by this branch, and an empty nullable is null and passes
                // every branch, leaving "".
                if (((int?)val).HasValue)
                {
                    strval = ((int?)val).Value.ToString(CultureInfo.InvariantCulture);
                }
            }
            else if (val is double?)
            {
                if (((double?)val).HasValue)
                {
                    strval = ((double?)val).Value.ToString("R", CultureInfo.InvariantCulture);
                }
            }
            else if (val is decimal?)
            {
                if (((decimal?)val).HasValue)
                {
                    strval = ((decimal?)val).Value.ToString(CultureInfo.InvariantCulture);
                }
            } 
            else if (val is Range<double>)
            {
                var v = (Range<double>) val;
                
                // Ranges are "start;end", each part encoded invariantly, for example 1.5;3.
                strval = string.Format("{0};{1}", EncodeXmlValue(v.Start), EncodeXmlValue(v.End));
            }
            else if (val is Range<int>)
            {
                var v = (Range<int>) val;
                
                strval = string.Format("{0};{1}", EncodeXmlValue(v.Start), EncodeXmlValue(v.End));
            }
            else if (val is Range<float>)
            {
                var v = (Range<float>) val;
                
                strval = string.Format("{0};{1}", EncodeXmlValue(v.Start), EncodeXmlValue(v.End));
            }
            else if (val is string[])
            {
                var v = val as string[];
                StringBuilder sb = new StringBuilder();
                
                foreach (var s in v)
                {
                    // Items joined by ';'; an item containing ';' will split into extra items on
                    // decode.
                    sb.Append(string.Format("{0};", s));
                }
                // remove trailing ;           
                if (sb.Length > 0)
                {
                    sb.Remove(sb.Length - 1, 1);
                }
                strval = sb.ToString();

            }
            else if (val != null)
            {
                strval = val.ToString();
            }
            return strval;
        }


        /// <summary>
        /// Converts a string into the value based on the specified type
        /// </summary>
        /// <param name="type">type to convert to</param>
        /// <param name="valstring">string to convert</param>
        /// <returns>value or null if the conversion fails</returns>
        public static object DecodeXmlValue(Type type, string valstring)
        {
            // Unsupported types leave value null, which is logged and returned.
            object value = null;

            if (type == typeof(string))
            {
                value = valstring;
            } 
            else if (type.IsEnum)
            {
                // value is an enum 
                try
                {
                    // Parse is case-sensitive and also accepts numeric strings and comma-separated
                    // flag names.
                    value = Enum.Parse(type, valstring);
                }
                catch
                {
                    Tracing.ErrorTrace("XmlUtil.DecodeXmlValue(), '{0}' is not valid {1} enum value.", valstring, type.Name);
                    return null;
                }
            }
            else if (type == typeof(int))
            {
                // value is an int
                value = int.Parse(valstring, CultureInfo.InvariantCulture);
            }
            else if (type == typeof(int?))
            {
                int tempint = 0;
                if (int.TryParse(valstring, NumberStyles.Integer, CultureInfo.InvariantCulture, out tempint))
                {
                    value = (int?)tempint;
                }
            }
            else if (type == typeof(double?))
            {
                double tempdouble = 0.0;
                if (double.TryParse(valstring, NumberStyles.Float, CultureInfo.InvariantCulture, out tempdouble))
                {
                    value = (double?)tempdouble;
                }
            }
            else if (type == typeof(decimal?))
            {
                decimal tempdec = 0;
                if (decimal.TryParse(valstring, NumberStyles.Float, CultureInfo.InvariantCulture, out tempdec))
                {
                    value = (decimal?)tempdec;
                }
            }
            else if (type == typeof (double))
            {
                value = double.Parse(valstring, CultureInfo.InvariantCulture);
            }
            else if (type == typeof(Range<double>))
            {
                
                var parsed = valstring.Split(';');
                // Each part is decoded recursively; fewer than two ';' parts throws
                // IndexOutOfRangeException.
                value = new Range<double>((double) DecodeXmlValue(typeof (double), parsed[0]),(double) DecodeXmlValue(typeof (double), parsed[1]));
            }
            else if (type == typeof(Range<int>))
            {
                var parsed = valstring.Split(';');
                value = new Range<int>((int)DecodeXmlValue(typeof(int), parsed[0]), (int)DecodeXmlValue(typeof(int), parsed[1]));
            }
            else if (type == typeof(Range<float>))
            {
                
                var parsed = valstring.Split(';');
                // Relies on the float branch below, since DecodeXmlValue checks types in the order
                // written.
                value = new Range<float>((float) DecodeXmlValue(typeof (float), parsed[0]),(float) DecodeXmlValue(typeof (float), parsed[1]));
            }
            else if (type == typeof (float))
            {
                value = float.Parse(valstring, CultureInfo.InvariantCulture);
            }
            else if (type == typeof (decimal))
            {
                value = decimal.Parse(valstring, CultureInfo.InvariantCulture);
            }
            else if (type == typeof(bool))
            {
                // value is a boolean
                value = bool.Parse(valstring);
            }
            else if (type == typeof(DateTime))
            {
                value = new DateTime(long.Parse(valstring, CultureInfo.InvariantCulture));
            }
            else if (type == typeof(Color))
            {
                // value is a color
                if (string.IsNullOrWhiteSpace(valstring))
                {
                    value = Color.Empty;
                }
                else if (valstring.StartsWith("#"))
                {
                    // The "#AARRGGBB" form produced by EncodeXmlValue is read here through
                    // ColorTranslator.
                    value = ColorTranslator.FromHtml(valstring);
                }
                else
                {
                    int colorval;
                    if (int.TryParse(valstring, NumberStyles.Integer, CultureInfo.InvariantCulture, out colorval))
                    {
                        value = Color.FromArgb(colorval);
                    }
                    else
                    {
                        // Unknown names give a Color with zero ARGB rather than null.
                        value = Color.FromName(valstring);
                    }
                }
            }
            else if (type == typeof (string[]))
            {
                value = valstring.Split(';');
            } 

            if (value == null)
            {
                Tracing.InfoTrace("XmlUtil.DecodeXmlValue(), Unable to convert type: {0}, value string: {1}", type.ToString(), valstring);
            }

            return value;
        }

        /// <summary>
        /// Decodes an Xml node attribute to a type stored in the attribute
        /// </summary>
        /// <typeparam name="T">type attribute will represent</typeparam>
        /// <param name="node">xml node storing the attribute</param>
        /// <param name="name">name of the attribute</param>
        /// <param name="defaultvalue">default value to use if the attribute doesn't exist or can't be converted</param>
        /// <returns>Type read from the stored attribute value or the default value specified if the attribute fails to be read</returns>
        public static T DecodeXmlAttribute<T>(XmlNode node, string name, T defaultvalue)
        {
            if (node != null && node.Attributes[name] != null)
            {
                object returndata = DecodeXmlValue(typeof(T), node.Attributes[name].Value);
                if (returndata != null)
                {
                    // Cast fails if the decoded value's runtime type differs from T, for example
                    // when T is object.
                    return (T)returndata;
                }
            }

            return defaultvalue;
        }
       
    }
}
