using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Class posted after certain configuration events.
	/// </summary>
	public class PostConfigArgs
	{
		private ConfigParameter mParam;
		private object mOldValue;
		private object mNewValue;

		internal PostConfigArgs( ConfigParameter param, object oldval, object newval )
		{
			mParam = param;
			mOldValue = oldval;
			mNewValue = newval;
		}

		/// <summary>
		/// Gets the config parameter.
		/// </summary>
		/// <value>The parameter.</value>
		public ConfigParameter Parameter
		{
			get
			{
				return mParam;
			}
		}

		/// <summary>
		/// Gets the parameter's ObjectId (if any)
		/// </summary>
		/// <value>The object ID.</value>
		public string ObjectID
		{
			get
			{
				// Empty string, never null, when the owner is absent or does not implement
				// IConfigurable.
				string id = "";
				if ( mParam.Owner != null )
				{
					IConfigurable iconfigobject = mParam.Owner as IConfigurable;
					if ( iconfigobject != null )
						id = iconfigobject.ObjectId;
				}
				return id;
			}
		}

		/// <summary>
		/// Gets the property information (if any) for the parameter.
		/// </summary>
		/// <value>The property info.</value>
		public PropertyInfo PropertyInfo
		{
			get
			{
				// Parameters not backed by PropertyParameter, such as list items, give null.
				PropertyParameter pp = mParam.Parameter as PropertyParameter;
				if ( pp != null )
					return pp.PropertyInfo;
				return null;
			}
		}

		/// <summary>
		/// Gets the old value of the parameter.
		/// </summary>
		/// <value>The old value.</value>
		public object OldValue
		{
			get
			{
				return mOldValue;
			}
		}

		/// <summary>
		/// Gets the new value of the parameter.
		/// </summary>
		/// <value>The new value.</value>
		public object NewValue
		{
			get
			{
				return mNewValue;
			}
		}

		/// <summary>
		/// Gets a value indicating whether the containing object needs recompute based on this change.
		/// </summary>
		/// <value><c>true</c> if [needs recompute]; otherwise, <c>false</c>.</value>
		public bool NeedsRecompute
		{
			get
			{
				// True only for a property marked with RecomputeOnChangeAttribute. Without
				// property information the answer is always false.
				PropertyInfo pinfo = PropertyInfo;
				return pinfo != null && pinfo.GetCustomAttribute<RecomputeOnChangeAttribute>() != null;
			}
		}
	}
}
