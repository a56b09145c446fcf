/*
 * A marker attribute, carrying no data, that can be placed once on a class; subclasses inherit it.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    internal class ScriptingFunctionAttribute : Attribute
    {
        public ScriptingFunctionAttribute()
        {
        }
    }
}
