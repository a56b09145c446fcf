/*
 * Builds two registries once, in the static constructor, by scanning the executing assembly for
 * ValueRef subclasses. One registry holds types marked with ScriptingFunctionAttribute and the
 * other types marked with ScriptingFieldAttribute. Every lookup upper-cases the requested name, so
 * a name in any letter case resolves to the same type. CreateFunction and CreateField turn a
 * registered name and argument values into an instance by reflection, and return null on failure.
 * ValidateArgs and ValidateArgs2 check argument kinds position by position against an expected
 * type list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Reflection;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// This class provides a way to enumerate the available functions and
	/// fields.
	/// </summary>
	class FunctionStore
	{
		/// <summary>
		/// The single shared instance, built by the static constructor; the private constructor
		/// prevents any other.
		/// </summary>
		private static FunctionStore mInstance;
		static FunctionStore()
		{
			mInstance = new FunctionStore();
		}

		public static FunctionStore Instance
		{
			get
			{
				return mInstance;
			}
		}
		
		/// <summary>
		/// Keys are the upper-cased class names of the registered types.
		/// </summary>
		private Dictionary<string, Type> mFunctionStore = new Dictionary<string, Type>();
		private Dictionary<string, Type> mFieldStore = new Dictionary<string, Type>();
		
		private FunctionStore()
		{
			Assembly thisExe = System.Reflection.Assembly.GetExecutingAssembly();
			foreach (Type t in thisExe.GetTypes())
			{
				if (t.IsSubclassOf(typeof(ValueRef)))
				{	
					object[] functions = t.GetCustomAttributes(typeof(ScriptingFunctionAttribute), false);
					// Only a type with exactly one non-inherited function attribute is registered
					// as a function; the field attribute is checked only otherwise, so a type
					// carrying both becomes a function only.
					if (functions.Length == 1)
					{
						// Dictionary.Add throws on a duplicate key, so two classes whose names
						// upper-case alike (Avg and AVG) would make the static constructor fail.
						this.mFunctionStore.Add(t.Name.ToUpper(), t);
						Tracing.Trace("Function: {0}", t.Name);
						foreach (ConstructorInfo cinfo in t.GetConstructors())
						{
							StringBuilder sb = new StringBuilder();
							ParameterInfo[] parms = cinfo.GetParameters();
							// Builds a signature text such as "NumValueRef a, Int32 b" for tracing
							// only; it does not affect registration.
							for (int i = 0; i < parms.Length; i++)
							{
								ParameterInfo parm = parms[i];
								if (i == 0)
								{
									sb.Append(String.Format("{0} {1}", parm.ParameterType.Name, parm.Name));
								}
								else
								{
									sb.Append(String.Format(", {0} {1}", parm.ParameterType.Name, parm.Name));
								}
							}
							Tracing.Trace("    + ({0})", sb);
						}
					}
					else
					{
						object[] fields = t.GetCustomAttributes(typeof(ScriptingFieldAttribute), false);
						if (fields.Length == 1)
						{	
							this.mFieldStore.Add(t.Name.ToUpper(), t);
							Tracing.Trace("Field: {0}", t.Name);
						}
					}
				}
			}
		}
		
		public Type GetFunction(string function)
		{
			Type type = null;
			if (this.mFunctionStore.TryGetValue(function.ToUpper(), out type))
			{
				return (type);
			}
			return (null);
		}

		public Type GetField(string field)
		{
			Type type = null;
			if (this.mFieldStore.TryGetValue(field.ToUpper(), out type))
			{
				return (type);
			}
			return (null);
		}

		/// <summary>
		/// Only the first constructor reported by reflection is inspected. If its first parameter
		/// is a ScriptContext, the context is prepended to the script arguments, so for a
		/// (ScriptContext, NumValueRef) constructor the script supplies one argument. Activator
		/// then chooses whichever public constructor fits the final argument list.
		/// </summary>
		public ValueRef CreateFunction(string fname, IList<ValueRef> args, ScriptContext context)
		{
			Type refType;
			if (mFunctionStore.TryGetValue(fname.ToUpper(), out refType) == true)
			{
				List<object> narg = new List<object>();
				ConstructorInfo[] cinfos = refType.GetConstructors();
				if (cinfos.Length != 0)
				{
					ParameterInfo[] parms = cinfos[0].GetParameters();
					// if 1st arg = ScriptContext, then pass the system object in
					if (parms.Length != 0 && parms[0].ParameterType == typeof(ScriptContext))
					{
						narg.Add(context);
					}
				}
				foreach (ValueRef vref in args)
				{
					narg.Add(vref);
				}
				try
				{
					ValueRef r = Activator.CreateInstance(refType, narg.ToArray()) as ValueRef;
					return (r);
				}
				catch (MissingMethodException mme)
				{
					context.ScriptInterpreter.RegisterError(context.TokenIndexRange, String.Format("Invalid arguments passed to function '{0}'.", fname));
					Tracing.Trace("FunctionStore.CreateFunction(), Invalid arguments passed to function '{0}', Error: {1}", fname, mme);
				}
				catch (Exception e)
				{
					context.ScriptInterpreter.RegisterError(context.TokenIndexRange, String.Format("Scripting system error creating function '{0}'.", fname));
					Tracing.ErrorTrace("FunctionStore.CreateFunction(), Failed to create function '{0}', Error: {1}", fname, e);
				}
			}
			else
			{
				// An unknown name is reported at the start of the token range rather than over the
				// whole range.
				context.ScriptInterpreter.RegisterError(context.TokenIndexRange.Start, String.Format("Function '{0}' is not defined.", fname));
			}
			return (null);
		}

		/// <summary>
		/// Unlike CreateFunction, no ScriptContext is injected and failures are only traced, not
		/// registered with the interpreter.
		/// </summary>
		public ValueRef CreateField(string fname, object[] args)
		{
			Type refType;
			if (mFieldStore.TryGetValue(fname.ToUpper(), out refType) == true)
			{	
				try
				{
					ValueRef r = Activator.CreateInstance(refType, args) as ValueRef;
					return (r);
				}
				catch (Exception e)
				{
					Tracing.ErrorTrace("FunctionStore.CreateField(), Failed to create field '{0}', Error: {1}", fname, e);
				}
			}
			return (null);
		}

		/// <summary>
		/// Extra provided arguments beyond the expected count are accepted. An expected plain
		/// ValueRef only requires a non-null value, and expected types other than the four listed
		/// are not checked. For example, expected {NumValueRef} with provided {NumValueRef,
		/// ColorValueRef} returns true.
		/// </summary>
		public static bool ValidateArgs(Type[] expected, ValueRef[] provided)
		{
			if (expected.Length > provided.Length)
			{
				return (false);
			}
			for (int i = 0; i < expected.Length; i++)
			{
				if (expected[i] == typeof(NumValueRef) && 
					!(provided[i] is NumValueRef))
				{
					return (false);
				}
				if (expected[i] == typeof(ColorValueRef) && 
					!(provided[i] is ColorValueRef))
				{
					return (false);
				}
				if (expected[i] == typeof(BoolValueRef) &&
					!(provided[i] is BoolValueRef))
				{
					return (false);
				}
				if (expected[i] == typeof(ValueRef) &&
					provided[i] == null)
				{
					return (false);
				}
			}
			return (true);			
		}
		/// <summary>
		/// Runs the same checks as ValidateArgs but records an error for each failing position
		/// instead of stopping at the first. Too few arguments returns a failed result without
		/// per-position errors.
		/// </summary>
		public static ArgumentValidationResult ValidateArgs2(Type[] expected, ValueRef[] provided)
		{
			if (expected.Length > provided.Length)
			{
				return new ArgumentValidationResult(false);
			}

			bool result = true;
			List<ArgumentValidationError> errors = new List<ArgumentValidationError>();

			for (int i = 0; i < expected.Length; i++)
			{
				if (expected[i] == typeof(NumValueRef) &&
					!(provided[i] is NumValueRef))
				{
					result = false;
					errors.Add(new ArgumentValidationError(i, typeof(NumValueRef), provided[i].Type));
				}
				if (expected[i] == typeof(ColorValueRef) &&
					!(provided[i] is ColorValueRef))
				{
					result = false;
					errors.Add(new ArgumentValidationError(i, typeof(ColorValueRef), provided[i].Type));
				}
				if (expected[i] == typeof(BoolValueRef) &&
					!(provided[i] is BoolValueRef))
				{
					result = false;
					errors.Add(new ArgumentValidationError(i, typeof(BoolValueRef), provided[i].Type));
				}
				if (expected[i] == typeof(ValueRef) &&
					provided[i] == null)
				{
					result = false;
					errors.Add(new ArgumentValidationError(i, typeof(ValueRef), null));
				}
			}
			return new ArgumentValidationResult(result, errors.ToArray());
		}

		/// <summary>
		/// Looks up a type case-insensitively under the DALLEDEX.T4Chart namespace and returns null
		/// when no type matches.
		/// </summary>
		public Type GetEnumType(string name)
		{
			Assembly thisExe = System.Reflection.Assembly.GetExecutingAssembly();
			Type t = thisExe.GetType("DALLEDEX.T4Chart." + name, false, true);
			if (t != null)
			{
				return t;
			}
			return null;
		}
	}
}
