/*
 * Wraps an enum value so a combo or list shows friendly text: ToString returns the label set in
 * the constructor, and Value returns the enum member. The label is the member's non-empty
 * DescriptionAttribute text, or the member name when there is none. It is then passed through
 * ResourceManager.GetResourceString with this wrapper's type.
 */
using System.ComponentModel;
using System.Reflection;

namespace DALLEDEX.T4Chart.Util
{
    public class EnumComboValue<T>
    {
        private T menValue;
        private string msText;

        public EnumComboValue(T enValue)
        {
            menValue = enValue;

            FieldInfo fi = menValue.GetType().GetField(menValue.ToString());
            object[] attributes = fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
            if (attributes.Length > 0)
            {
                DescriptionAttribute da = (DescriptionAttribute)attributes[0];
                if (!string.IsNullOrEmpty(da.Description))
                {
                    msText = da.Description;
                }
                else
                {
                    msText = menValue.ToString();
                }
            }
            else
            {
                msText = menValue.ToString();
            }

            // resource lookup
            msText = ResourceManager.GetResourceString(GetType(), msText);
        }

        public T Value
        {
            get
            {
                return menValue;
            }
        }

        public override string ToString()
        {
            return msText;
        }
    }
}
