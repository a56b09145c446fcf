using System;

namespace DALLEDEX.T4Grid.Configuration.Attributes
{
    /// <summary>
    /// How a configured value is checked.
    /// </summary>
    [Flags]
    public enum ValidationType
    {
        None = 0,
        TypeConverter = 1,
        ErrorMessage = 2,
    }

    /// <summary>
    /// Marks a class whose values of the given type are validated the given way.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property, AllowMultiple = true)]
    public sealed class ConfigValueValidationAttribute : Attribute
    {
        public ConfigValueValidationAttribute(Type valueType, ValidationType validation)
        {
            ValueType = valueType;
            Validation = validation;
        }

        public Type ValueType { get; }

        public ValidationType Validation { get; }
    }

    /// <summary>
    /// Marks a class as editing a complex (configurable) value of the given type.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property, AllowMultiple = true)]
    public sealed class ComplexConfigValueAttribute : Attribute
    {
        public ComplexConfigValueAttribute(Type valueType)
        {
            ValueType = valueType;
        }

        public Type ValueType { get; }
    }
}

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    /// <summary>
    /// Marks a grid editor class with the value type it edits.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class GridEditorAttribute : Attribute
    {
        public GridEditorAttribute(Type editedType)
        {
            EditedType = editedType;
        }

        public Type EditedType { get; }
    }

    /// <summary>
    /// A length of time in hours, minutes and seconds, as a configuration value. Encode gives
    /// HHMMSS, which the string constructor reads back.
    /// </summary>
    public class TimeSpanValue : IComparable
    {
        private readonly TimeSpan mTimeSpan;

        public TimeSpanValue()
        {
            mTimeSpan = TimeSpan.Zero;
        }

        public TimeSpanValue(int hours, int minutes, int seconds)
        {
            mTimeSpan = new TimeSpan(hours, minutes, seconds);
        }

        /// <summary>
        /// Reads the HHMMSS form written by Encode; anything else gives zero.
        /// </summary>
        public TimeSpanValue(string enc)
        {
            if (enc != null && enc.Length == 6 &&
                int.TryParse(enc.Substring(0, 2), out int h) &&
                int.TryParse(enc.Substring(2, 2), out int m) &&
                int.TryParse(enc.Substring(4, 2), out int s))
            {
                mTimeSpan = new TimeSpan(h, m, s);
            }
            else
            {
                Tracing.ErrorTrace("TimeSpanValue(), Encoding not valid: '{0}'", enc);
                mTimeSpan = TimeSpan.Zero;
            }
        }

        public int Hours => (int)mTimeSpan.TotalHours;

        public int Minutes => mTimeSpan.Minutes;

        public int Seconds => mTimeSpan.Seconds;

        public double TotalSeconds => mTimeSpan.TotalSeconds;

        public TimeSpan GetTimeSpan()
        {
            return mTimeSpan;
        }

        public string Encode()
        {
            return string.Format("{0:00}{1:00}{2:00}", Hours, Minutes, Seconds);
        }

        public override string ToString()
        {
            return string.Format("{0}:{1:00}:{2:00}", Hours, Minutes, Seconds);
        }

        public override bool Equals(object obj)
        {
            return obj is TimeSpanValue other && other.mTimeSpan == mTimeSpan;
        }

        public override int GetHashCode()
        {
            return mTimeSpan.GetHashCode();
        }

        public int CompareTo(object obj)
        {
            if (obj is TimeSpanValue other) return mTimeSpan.CompareTo(other.mTimeSpan);
            return 1;
        }
    }
}
