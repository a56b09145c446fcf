using System;
using System.Collections.Generic;
using System.Reflection;

using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types.Extensions;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// ConfigBuilder is used to build a list of ConfigParameter(s) for display in a grid.
	/// </summary>
	#if CALROVAN
	internal
	#else
	public
	#endif
	class ConfigBuilder : IEnumerable<ConfigParameter>
	{
		List<ConfigParameter> mParams = new List< ConfigParameter >();

		IConfigHost mConfigHost;
		ConfigContext mCContext;
		bool mForDefaults; // are we constructing for the 'default' value - just show the property, not annotate with defaults array, edit button
		int mGroupOrdinal;


		/// <summary>
		/// Construct a builder.
		/// </summary>
		/// <param name="h">The configured object supporting interface IConfigHost, which is a container for member IConfigurable(s).</param>
		/// <param name="cc">Optional - an object containing configuration context.</param>
		public ConfigBuilder(IConfigHost h, ConfigContext cc = null)
		{
			mConfigHost = h;
			mCContext = cc != null ? cc : ConfigContext.Default;
		}

		/// <summary>
		/// Add a group of parameters making them available for enumeration.
		/// </summary>
		/// <param name="p">An IEnumerable&lt;ConfigParameter&gt; containing the parameters to add.</param>
		public void AddParams(IEnumerable< ConfigParameter > p, bool incrementgroupids = false)
		{
			if (incrementgroupids)
			{
				Dictionary<int, int> remap = new Dictionary<int,int>();
				foreach (var param in p)
				{
					int group;

					if (!remap.TryGetValue(param.GroupOrdinal, out group))
					{
						group = ++mGroupOrdinal;

						remap.Add(param.GroupOrdinal, group);
					}

					param.GroupOrdinal = group;

					mParams.Add(param);
				}
			}
			else
			{
				mParams.AddRange(p);
			}
		}

		/// <summary>
		/// Add configurable component.
		/// </summary>
		/// <param name="configobject">The object to update.  Needs to support IConfigurable</param>
		public void AddComponent(object configobject)
		{
			List<ConfigParameter> results = new List<ConfigParameter>();

			bool forEnum = true;

			mGroupOrdinal++;

			int grpoffset = mGroupOrdinal;

			Dictionary<string, CustomGroup> customgroups = new Dictionary<string,CustomGroup>();

			if (configobject is IConfigurable)
			{
				PropertyInfo[] pilist = configobject.GetType().GetProperties();
				List<PropertyInfo> pi = new List<PropertyInfo>(pilist);

				pi.StableSortInPlace((a, b) => (a != null && b != null) ? a.MetadataToken.CompareTo(b.MetadataToken) : 0);

				if (configobject.GetType().GetCustomAttribute<ConfigurableAttribute>(true) != null)
				{
					for (var i = 0; i < pi.Count; ++i)
					{
						PropertyInfo prop = pi[i];

						if (((IConfigurable)configobject).FilterProperty(prop.Name))
							continue;

						PropertyConfigAttribute pca = prop.GetCustomAttribute<PropertyConfigAttribute>(true);

						if (pca != null)
						{
							switch (ConfigUtil.EvaluateMemberFilter(mCContext.MemberFilter, prop, FilterReason.ConfigBuilding))
							{
								case ConfigFilter.NotAllowed: break;
								default:
									{
										int grpid = grpoffset;
										string grpname = ((IConfigurable)configobject).ObjectName;

										CustomGroup cg = null;

										if (!string.IsNullOrEmpty(pca.CustomGroup))
										{
											if (!customgroups.TryGetValue(pca.CustomGroup, out cg))
											{
												mGroupOrdinal++;

												customgroups[pca.CustomGroup] = new CustomGroup(mGroupOrdinal, pca.CustomGroup);

												grpid = mGroupOrdinal;
												grpname = pca.CustomGroup;
											}
											else
											{
												grpid = cg.GroupOrdinal;
												grpname = cg.GroupName;
											}
										}

										forEnum &= (pca.Ordinal == 0);

										string name = ((IConfigurable)configobject).ObjectName;

										if (configobject is IConfigurableListHost && prop.PropertyType.IsGenericType && prop.PropertyType.GetGenericTypeDefinition() == typeof(List<>))
										{
											System.Collections.IList list = prop.GetValue(configobject) as System.Collections.IList;

											Type listtype = prop.PropertyType.GenericTypeArguments[0];

											if (list != null)
											{
												for (int l = 0; l < list.Count; l++)
												{
													IParameter param = new ListItemParameter("", list, l, listtype);

													ConfigParameter cp = new ConfigParameter(mConfigHost, configobject as IConfigurable, grpid, grpname, prop.Name + "[" + l.ToString() + "]", pca.Ordinal, prop.MetadataToken, param, pca);
													results.Add(cp);
												}
											}
										}
										else
										{
											IParameter param = PropertyParameter.CreatePropertyParameter(configobject, prop, mForDefaults);

											ConfigParameter cp = new ConfigParameter(mConfigHost, configobject as IConfigurable, grpid, grpname, prop.Name, pca.Ordinal, prop.MetadataToken, param, pca);
											results.Add(cp);
										}
									}
									break;
							}
						}
						else
						{
							IncludeConfigAttribute includeConfigsAttr = configobject.GetType().GetCustomAttribute<IncludeConfigAttribute>(true);

							if (includeConfigsAttr == null)
							{
								IncludeConfigsAttribute includeconfigsAttr = configobject.GetType().GetCustomAttribute<IncludeConfigsAttribute>(true);
							}
						}
					}
				}
				else
				{
					Tracing.WarnTrace( "ConfigUtil.GetObjectConfigParameters(), The IConfigurable class '{0}' must also have a UserConfigurableAttribute decalred on it in order for it to be configurable.", configobject.GetType().Name);
				}
			}

			if (configobject is IConfigurableEx)
			{
				foreach (var cp in ((IConfigurableEx)configobject).GetExConfigParameters(grpoffset))
				{
					forEnum &= cp.ParamOrdinal == 0;
					results.Add(cp);
				}
			}

			if (forEnum)
			{
				results.Sort((a, b) => a.ParamOrdinal2.CompareTo(b.ParamOrdinal2));
						
				for (int i = 0; i < results.Count; ++i)
					results[i].SetParamOrdinal(i);
			}

			mParams.AddRange(results);
		}

		class CustomGroup
		{
			public int GroupOrdinal;
			public string GroupName;

			public CustomGroup(int go, string nm)
			{
				GroupOrdinal = go;
				GroupName = nm;
			}
		}

		#region IEnumerable<ConfigParameter>

		/// <summary>
		/// Required by IEnumerable+ is an interface for enuemration of ConfigParameter objects.
		/// </summary>
		/// <returns>An <see cref="IEnumerator{ConfigParameter}"/></returns>
		public IEnumerator<ConfigParameter> GetEnumerator()
		{
			return mParams.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return mParams.GetEnumerator();
		}
		#endregion
	}
}
