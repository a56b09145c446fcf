/*
 * Configurable value reference, with its attribute and get/set; SetValue returns bool.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    using DALLEDEX.T4Grid.Configuration;

    interface IConfigValueRef
    {
        PropertyConfigAttribute Attr { get; }
        object GetValue();
        bool SetValue(object value);
    }
}
