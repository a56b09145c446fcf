/*
 * Defines an expression tree of values read per data index. Every node returns a raw object from
 * GetValue, and the typed getters convert that object or return null. ValueConditional picks a
 * branch by evaluating a boolean node at the same index. Value holds a constant that ignores the
 * index.
 */
using System;

using System.Drawing;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Scripting
{
	internal sealed class ValueConditional : ValueRef
	{
		private ValueRef mExprRef;
		private ValueRef mTrueRef;
		private ValueRef mFalseRef;
		
		public ValueConditional(ValueRef expr, ValueRef tvref, ValueRef fvref)
		{
			mExprRef = expr;
			mTrueRef = tvref;
			mFalseRef = fvref;
		}

		public override ValueRef[] Children
		{
			get { return new ValueRef[]{mExprRef, mTrueRef, mFalseRef}; }
		}

		public override Type Type
		{
			// Reports the true branch's type even when the false branch yields a different type.
			get { return mTrueRef.Type; }
		}
		/// <summary>
		/// A null or false condition both choose the false branch.
		/// </summary>
		public override object GetValue(int index)
		{
			bool? result = mExprRef.GetBoolValue(index);
			if (result != null && result.Value)
				return mTrueRef.GetValue(index);
			return mFalseRef.GetValue(index);
		}
	}
	internal sealed class Value : ValueRef
	{
		public static readonly Value Empty = new Value(null);
		
		private object mValue;

		public Value(object val)
		{
			mValue = val;
		}
		public override ValueRef[] Children
		{
			get { return new ValueRef[0]; }
		}

		public override Type Type
		{
			// A null constant reports typeof(object).
			get { return mValue != null ? mValue.GetType() : typeof(object);  }
		}

		public override object GetValue(int index)
		{
			return mValue;
		}
	}

	internal abstract class ValueRef
	{
		/// <summary>
		/// Starts as Range&lt;int&gt;.Empty until a value is assigned.
		/// </summary>
		private Range<int> mTokenIndexRange = Range<int>.Empty;
		

		protected ValueRef()
		{ }
		
		public Range<int> TokenIndexRange
		{
			get { return mTokenIndexRange; }
			set { mTokenIndexRange = value; }
		}
		public virtual SCriptProperties ScriptProperties
		{
			get { return SCriptProperties.Empty; }
		}
		public abstract Type Type
		{
			get;
		}
		
		public double? GetDoubleValue(int index)
		{
			object val = GetValue(index);
			if (val != null)
			{
				if ( val is double)
					return (double)val;
				// Other types go through Convert.ChangeType, which throws for values that cannot
				// be converted.
				return (double)Convert.ChangeType(val, typeof(double));
			}
			return null;

		}
		public int? GetIntValue(int index)
		{
			object val = GetValue(index);
			if (val != null)
			{
				if (val is int)
					return (int)val;
				return (int)Convert.ChangeType(val, typeof(int));
			}
			return null;

		}
		public string GetStringValue(int index)
		{
			object val = GetValue(index);
			// No conversion: any non-string value gives null.
			if (val != null && val is string)
			{
				return (string)val;
			}
			return null;
		}
		public virtual Color? GetColorValue(int index)
		{
			object val = GetValue(index);
			if (val != null && val is Color)
			{
				return (Color)val;
			}
			return null;
		}
		public virtual bool? GetBoolValue(int index)
		{
			object val = GetValue(index);
			if (val != null && val is bool)
			{
				return (bool)val;
			}
			return null;
		}
		
		public abstract object GetValue(int index);
		public abstract ValueRef[] Children
		{
			get;
		}
		
	}
}
