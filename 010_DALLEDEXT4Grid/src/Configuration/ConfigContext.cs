using System;
using System.Collections.Generic;
using System.Reflection;

using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Configuration trnfsormations that are specifc to a application
	/// </summary>
	#if CALROVAN
	internal
	#else
	public
	#endif
	class ConfigContext
	{
		private Func<string, string> mLocalizer = (s) => s;

		/// <summary>
		/// Custom editor factories for a property based on its name
		/// </summary>
		Dictionary<string, ContextEditor> mNamedEditors = new Dictionary<string, ContextEditor>();

		/// <summary>
		/// Formatters for fields based on their names.
		/// </summary>
		private Dictionary<string, Func<object, string>> mNamedFormatters = new Dictionary<string, Func<object, string>>();

		/// <summary>
		/// Custom editor factories for a property based on its type.
		/// </summary>
		private Dictionary<Type, ContextEditor> mTypeEditors = new Dictionary<Type, ContextEditor>();

		private Dictionary<Type, Func<object, string>> mTypeFormatters = new Dictionary<Type, Func<object, string>>();

		private Dictionary<Type, Delegate> mXMLEncoders = new Dictionary<Type, Delegate>();

		private Dictionary<Type, Delegate> mXMLDecoders = new Dictionary<Type, Delegate>();

		private UserDefaultsManager mDefaultsManager  = new UserDefaultsManager();

		/// <summary>
		/// Default Configuration Context.
		/// </summary>
		public static readonly ConfigContext Default;

		static ConfigContext()
		{
			Default = new ConfigContext();
		}

		private Func<MemberInfo, FilterReason, ConfigFilter> mMemberFilter;

		/// <summary>
		/// Creat a new copy of the ConfigContext in this one would you?
		/// </summary>
		/// <returns>The copy.</returns>
		public ConfigContext Copy()
		{
			ConfigContext result = new ConfigContext();

			result.mMemberFilter += this.MemberFilter;
			result.mLocalizer = this.mLocalizer;

			foreach (var kvp in this.mNamedEditors)
			{
				result.mNamedEditors.Add(kvp.Key, mNamedEditors[kvp.Key]);
			}

			foreach (var kvp in this.mNamedFormatters)
			{
				result.mNamedFormatters.Add(kvp.Key, mNamedFormatters[kvp.Key]);
			}

			foreach (var kvp in this.mTypeEditors)
			{
				result.mTypeEditors.Add(kvp.Key, mTypeEditors[kvp.Key]);
			}

			foreach (var kvp in this.mTypeFormatters)
			{
				result.mTypeFormatters.Add(kvp.Key, mTypeFormatters[kvp.Key]);
			}

			foreach (var kvp in this.mXMLEncoders)
			{
				result.mXMLEncoders.Add(kvp.Key, mXMLEncoders[kvp.Key]);
			}

			foreach (var kvp in this.mXMLDecoders)
			{
				result.mXMLDecoders.Add(kvp.Key, mXMLDecoders[kvp.Key]);
			}

			result.mDefaultsManager = this.mDefaultsManager;

			return result;
		}

		/// <summary>
		/// Sets the optional member filter function delegate allowing customisation of configuration as a function of the member to be configured and the context in which the configuration is occuring: ExecutionFilter or ConfigurationFilter.
		/// </summary>
		public Func<MemberInfo, FilterReason, ConfigFilter> MemberFilter
		{
			set { mMemberFilter = value; }
			get { return mMemberFilter; }
		}

		/// <summary>
		/// Add an additional filter to the member filter delegate callback(s) chain that governs which properties should be configured via the user interface.
		/// </summary>
		/// <param name="filter">A function delegate that accepts the property to be considered and the intended use of the considerations e.g configuration w namely FilterState.ConfigurationGrid as well as FilterState.ExecutionGrid if the invocation occurs during execution rather than configuration.</param>
		public void AddMemberFilter(Func<MemberInfo, FilterReason, ConfigFilter> filter)
		{
			mMemberFilter += filter;
		}

		/// <summary>
		/// Optional user-provided localization callback for T4Grid candidate strings.
		/// </summary>
		public Func<string, string> Localize
		{
			set { mLocalizer = value != null ? value : (s) => s; }
			get { return mLocalizer; }
		}


		/// <summary>
		/// Optional default values for grid rows (useful for easy reset of grid.)
		/// </summary>
		public UserDefaultsManager DefaultsManager
		{
			set { mDefaultsManager = value; }
			get { return mDefaultsManager; }
		}

		/// <summary>
		/// Register a custom editor for objects with the given name.
		/// </summary>
		/// <param name="editorname">The string name of the editor.  ConfigEdit is built in (for editing embedded configurable fields,) TextEdit is also built in.</param>
		/// <param name="factorymethod">A delegate that creates the editor.</param>
		public void RegisterEditor(string editorname, Func<IGridEditor> factorymethod)
		{
			mNamedEditors[editorname] = new ContextEditor { EditorFactory = factorymethod, EditorFormatter = null, EditorRenderer = null };
		}

		/// <summary>
		/// Register a custom editor for objects with the given name, assing a custom formatter for the rendered results of the custom-editor.
		/// </summary>
		/// <param name="editorname">The string name of the editor.  ConfigEdit is built in (for editing embedded configurable fields,) TextEdit is also built in.</param>
		/// <param name="factorymethod">A delegate that creates the editor.</param>
		/// <param name="formatter">An optional method for overwriting the result of the editors (a string) custom text formatting.</param>
		public void RegisterEditor(string editorname, Func<IGridEditor> factorymethod, Func<object, string> formatter)
		{
			mNamedEditors[editorname] = new ContextEditor { EditorFactory = factorymethod, EditorFormatter = formatter, EditorRenderer = null };
		}

		/// <summary>
		/// Register a custom editor for objects with the given name, assing a custom render method for the rendered results of the custom-editor.
		/// </summary>
		/// <param name="editorname">The string name of the editor.  ConfigEdit is built in (for editing embedded configurable fields,) TextEdit is also built in.</param>
		/// <param name="factorymethod">A delegate that creates the editor.</param>
		/// <param name="rendermethod">An optional method for overwriting the result of the default editor rendering (useful when you want to render a colour swatch, string join or some graphic.)</param>
		public void RegisterEditor(string editorname, Func<IGridEditor> factorymethod, Action<CustomDrawGridCellEventArgs> rendermethod)
		{
			mNamedEditors[editorname] = new ContextEditor { EditorFactory = factorymethod, EditorFormatter = null, EditorRenderer = rendermethod };
		}

		/// <summary>
		/// Register a custom editor for the objects of the given type..
		/// </summary>
		/// <param name="type">The type of object to be enditted/</param>
		/// <param name="factorymethod">A delegate that creates the editor.</param>
		public void RegisterEditor(Type type, Func<IGridEditor> factorymethod)
		{
			mTypeEditors[type] = new ContextEditor { EditorFactory = factorymethod, EditorFormatter = null, EditorRenderer = null };
		}

		/// <summary>
		/// Register a custom editor for the objects of the given type.  Also register a string formatter for the rendered results.
		/// </summary>
		/// <param name="type">The type of object to be enditted/</param>
		/// <param name="factorymethod">A delegate that creates the editor.</param>
		/// <param name="formatter">An optional method for overwriting the result of the editors (a string) custom text formatting.</param>
		public void RegisterEditor(Type type, Func<IGridEditor> factorymethod, Func<object, string> formatter)
		{
			mTypeEditors[type] = new ContextEditor { EditorFactory = factorymethod, EditorFormatter = formatter, EditorRenderer = null };
		}

		/// <summary>
		/// Register a custom editor for objects with the given type, assing a custom render method for the rendered results of the custom-editor.
		/// </summary>
		/// <param name="type">The type of object to be enditted/</param>
		/// <param name="factorymethod">A delegate that creates the editor.</param>
		/// <param name="rendermethod">An optional method for overwriting the result of the default editor rendering (useful when you want to render a colour swatch, string join or some graphic.)</param>
		public void RegisterEditor(Type type, Func<IGridEditor> factorymethod, Action<CustomDrawGridCellEventArgs> rendermethod)
		{
			mTypeEditors[type] = new ContextEditor { EditorFactory = factorymethod, EditorFormatter = null, EditorRenderer = rendermethod };
		}

		/// <summary>
		/// Register a text formatter for objects with the given type.  When a default T4Grid editor is used for the type the formatter delegate may be used to dynamically format the result of the editor.
		/// </summary>
		/// <param name="type">The type of the objet to be formatted.</param>
		/// <param name="formatter">The formatter delegate which converts the given value to a display string.</param>
		public void RegisterTypeFormatter(Type type, Func<object, string> formatter)
		{
			mTypeFormatters[type] = formatter;
		}

		/// <summary>
		/// T4Grid will serialise all user-cofiuqable objects to a string, and may need to encode a value of a type that is not a class or struct.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="enc">The encoder.</param>
		/// <param name="dec">The dcoder.</param>
		public void RegisterXMLEncoder<T>(Func<T, string> enc, Func<string, T> dec)
		{
			mXMLEncoders[typeof(T)] = enc;
			mXMLDecoders[typeof(T)] = dec;
		}

		internal bool CanEncodeType(Type t)
		{
			return mXMLEncoders.ContainsKey(t);
		}

		internal string EncodeValue<T>(T val)
		{
			Delegate encoder;

			if (mXMLEncoders.TryGetValue(val.GetType(), out	encoder))
			{
				object result = encoder.DynamicInvoke(val);

				return result is string ? (string)result : String.Empty;
			}

			return String.Empty;
		}

		internal object DecodeValue(Type t, string val)
		{
			Delegate dec;

			if (mXMLDecoders.TryGetValue(t, out dec))
			{
				return dec.DynamicInvoke(val);
			}

			return null;
		}

		internal IGridEditor CreateEditor(string editorname)
		{
			ContextEditor ed;

			if (mNamedEditors.TryGetValue(editorname, out ed))
			{
				if (ed.EditorFactory != null)
					return ed.EditorFactory();
			}

			return null;
		}

		internal IGridEditor CreateEditor(Type type)
		{
			ContextEditor ed;

			if (mTypeEditors.TryGetValue(type, out ed))
			{
				if (ed.EditorFactory != null)
					return ed.EditorFactory();
			}

			return null;
		}

		internal bool CustomFormatEditorContents(string editorname, CustomFormatTextEventArgs e)
		{
			ContextEditor ed;

			if (mNamedEditors.TryGetValue(editorname, out ed))
			{
				if (ed.EditorFormatter != null)
				{
					e.FormattedValue = ed.EditorFormatter(e.Value);

					return true;
				}
			}

			return false;
		}

		internal void CustomRenderEditorContents(string editorname, CustomDrawGridCellEventArgs e)
		{
			ContextEditor ed;

			if (mNamedEditors.TryGetValue(editorname, out ed))
			{
				if (ed.EditorRenderer != null)
				{
					ed.EditorRenderer(e);
				}
			}
		}

		internal bool CustomFormatEditorContents(Type type, CustomFormatTextEventArgs e)
		{
			ContextEditor ed;

			if (mTypeEditors.TryGetValue(type, out ed))
			{
				if (ed.EditorFormatter != null)
				{
					e.FormattedValue = ed.EditorFormatter(e.Value);

					return true;
				}
			}

			return false;
		}

		internal void CustomRenderEditorContents(Type type, CustomDrawGridCellEventArgs e)
		{
			ContextEditor ed;

			if (mTypeEditors.TryGetValue(type, out ed))
			{
				if (ed.EditorRenderer != null)
				{
					ed.EditorRenderer(e);
				}
			}
		}

		internal Func< object, string> GetTypeFormatter(Type type)
		{
			Func<object, string> formatter = null;

			if (mTypeFormatters.TryGetValue(type, out formatter))
			{
				return formatter;
			}

			return null;
		}

		class ContextEditor
		{
			public Func<IGridEditor> EditorFactory;

			public Action<CustomDrawGridCellEventArgs> EditorRenderer;

			public Func<object, string> EditorFormatter;
		}
	}
}
