/*
 * Keeps one shared registry of chart scripts in memory and moves them to and from XML. Scripts
 * live in mScripts under their StudyID, template scripts read by LoadFromXML go to a separate
 * list, and at most one editor form is tracked per StudyID. CreateScript, DuplicateScript,
 * UpdateScript, RemoveScript, Clear and ImportFromXML raise the matching event after changing
 * mScripts, and handler exceptions are logged and swallowed. LoadFromXML fills the registry
 * silently and keeps stored ids, while ImportFromXML assigns fresh ids and renames clashes.
 * SaveToXML writes only user defined scripts, in the element layout that both loaders read back.
 */
using System;
using System.Collections.Generic;
using System.Text;
using DALLEDEX.T4Chart.Studies.Definitions;
using System.Xml;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// Loads and saves user scripts.
	/// </summary>
	public class ScriptRegistry
	{

		/// <summary>
		/// Singleton
		/// </summary>
		public static readonly ScriptRegistry Instance = new ScriptRegistry();
		
		/// <summary>
		/// Every non-template script, keyed by StudyID; a later entry with the same id replaces the
		/// earlier one.
		/// </summary>
		private Dictionary<string, ScriptedStudyDefinition> mScripts = new Dictionary<string,ScriptedStudyDefinition>();
		/// <summary>
		/// Filled only by LoadFromXML, for elements whose scripttype is Template; these never enter
		/// mScripts through that path.
		/// </summary>
		private List<ScriptedStudyDefinition> mScriptTemplates = new List<ScriptedStudyDefinition>();
		/// <summary>
		/// At most one open editor form per StudyID.
		/// </summary>
		private Dictionary<string, System.Windows.Forms.Form> mEditorWindows = new Dictionary<string, System.Windows.Forms.Form>();
		
		/// <summary>
		/// Ctor
		/// </summary>
		private ScriptRegistry()
		{ }


		/// <summary>
		/// Returns the form registered for the script's StudyID, or null when none is registered.
		/// </summary>
		internal Form GetEditorWindow(ScriptedStudyDefinition sdef)
		{
			Form editorwindow = null;
			if (mEditorWindows.TryGetValue(sdef.StudyID, out editorwindow))
				return editorwindow;
			return null;
		}
		/// <summary>
		/// A null definition is ignored; any form already held for the same id is closed before the
		/// new one takes its slot.
		/// </summary>
		public void RegisterEditorWindow(ScriptedStudyDefinition sdef, Form form)
		{
			if (sdef == null)
				return;
			if (mEditorWindows.ContainsKey(sdef.StudyID))
			{
				mEditorWindows[sdef.StudyID].Close();
				mEditorWindows.Remove(sdef.StudyID);
			}
			mEditorWindows[sdef.StudyID] = form;
		}
		/// <summary>
		/// Only forgets the form and does not close it, so a form can call this from its own
		/// closing path without closing twice.
		/// </summary>
		public void DeRegisterEditorWindow(ScriptedStudyDefinition sdef)
		{
			if (mEditorWindows.ContainsKey(sdef.StudyID))
			{
				mEditorWindows.Remove(sdef.StudyID);
			}
		}

		/// <summary>
		/// Raised by CreateScript, DuplicateScript and ImportFromXML, but not by LoadFromXML.
		/// </summary>
		public event EventHandler<ScriptChangedEventArgs> ScriptAdded;
		/// <summary>
		/// A throwing handler is logged and ignored, so the script stays registered and later
		/// handlers on the same delegate are not reached.
		/// </summary>
		private void OnScriptAdded(ScriptedStudyDefinition sdef)
		{
			if (ScriptAdded != null)
			{
				try
				{
					ScriptAdded(this, new ScriptChangedEventArgs(sdef));
				}
				catch (Exception e)
				{

					Tracing.ErrorTrace("ScriptRegistry.OnRegistryUpdated(), Event handler raised an unhandled exception: {0}", e);
				}
			}
		}
		/// <summary>
		/// The event args carry both the old and the replacing definition, because UpdateScript
		/// changes the StudyID.
		/// </summary>
		public event EventHandler<ScriptChangedEventArgs> ScriptUpdated;
		private void OnScriptUpdated(ScriptedStudyDefinition sdef, ScriptedStudyDefinition newsdef)
		{
			if (ScriptUpdated != null)
			{
				try
				{
					ScriptUpdated(this, new ScriptChangedEventArgs(sdef, newsdef));
				}
				catch (Exception e)
				{

					Tracing.ErrorTrace("ScriptRegistry.OnScriptUpdated(), Event handler raised an unhandled exception: {0}", e);
				}
			}
		}
		/// <summary>
		/// Raised by RemoveScript and, once per removed script, by Clear.
		/// </summary>
		public event EventHandler<ScriptChangedEventArgs> ScriptDeleted;
		private void OnScriptDeleted(ScriptedStudyDefinition sdef)
		{
			if (ScriptDeleted != null)
			{
				try
				{
					ScriptDeleted(this, new ScriptChangedEventArgs(sdef));
				}
				catch (Exception e)
				{

					Tracing.ErrorTrace("ScriptRegistry.OnScriptDeleted(), Event handler raised an unhandled exception: {0}", e);
				}
			}
		}

		/// <summary>
		/// Returns null for an unknown id instead of throwing.
		/// </summary>
		public ScriptedStudyDefinition GetScript(string scriptid)
		{
			ScriptedStudyDefinition definition = null;
			if (mScripts.TryGetValue(scriptid, out definition))
				return definition;
			return null;
		}
		/// <summary>
		/// Checks if we already have a script by this name. Returns false if we do.
		/// </summary>
		public bool CheckScriptName(string name, string scriptid)
		{
			// Names are compared ordinally across all categories, and the script whose id is
			// scriptid is skipped, so a script keeping its own name passes.
			foreach (ScriptedStudyDefinition sdef in mScripts.Values)
			{
				if (sdef.StudyName == name && sdef.StudyID != scriptid)
				{
					return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Builds a new user defined script with a fresh GUID id and a name unique within its
		/// category, registers it and raises ScriptAdded.
		/// </summary>
		public ScriptedStudyDefinition CreateScript(StudyType studytype, string name, string shortname, string description, string template, StudyCategory category)
		{
			ScriptedStudyDefinition sdef = null;
			string scriptid = Guid.NewGuid().ToString();
			string newname = name;
			int count = 1;
			bool needclash = true;
			// The scan restarts after every rename, since the new name may match an entry already
			// passed. Example: with "Trend" and "Trend (2)" in the category, "Trend" becomes
			// "Trend (2)" and then "Trend (3)".
			while (needclash)
			{
				needclash = false;
				foreach (ScriptedStudyDefinition s in mScripts.Values)
				{
					if (s.StudyName == newname && s.StudyCategory == category)
					{
						count++;
						needclash = true;
						newname = String.Format("{0} ({1})", name, count);
						break;
					}
				}
			}

			sdef = new ScriptedStudyDefinition(scriptid, studytype, template, newname, shortname, description, ChartScriptType.UserDefined, category);
			mScripts[sdef.StudyID] = sdef;
			Tracing.InfoTrace("ScriptRegistry.CreateScript(), New script created: {0}", sdef);
			OnScriptAdded(sdef);
			return sdef;
		}
		/// <summary>
		/// Returns null for null input; otherwise copies study type, script text, label,
		/// description and category under a new name.
		/// </summary>
		public ScriptedStudyDefinition DuplicateScript(ScriptedStudyDefinition sdef)
		{
			if (sdef == null)
				return null;
			
			string name = String.Format("Copy of {0}", sdef.StudyName);
			int count = 1;
			bool needclash = true;
			// Names go "Copy of X", then "Copy 2 of X", "Copy 3 of X", until none matches in the
			// same category.
			while (needclash)
			{
				needclash = false;
				foreach (ScriptedStudyDefinition s in mScripts.Values)
				{
					if (s.StudyName == name && s.StudyCategory == sdef.StudyCategory)
					{
						needclash = true;
						name = String.Format("Copy {0} of {1}", (++count), sdef.StudyName);
						break;
					}
				}
			}
			// The copy gets a fresh id and is always a user defined script.
			ScriptedStudyDefinition newsdef = new ScriptedStudyDefinition(Guid.NewGuid().ToString(), sdef.StudyType, sdef.Script,
				name, sdef.ScriptLabel, sdef.StudyDescription, ChartScriptType.UserDefined, sdef.StudyCategory);

			mScripts[newsdef.StudyID] = newsdef;
			OnScriptAdded(newsdef);
			return newsdef;
		}
		/// <summary>
		/// ScriptDeleted is raised only when the id was registered; an unknown script is only
		/// logged.
		/// </summary>
		public void RemoveScript(ScriptedStudyDefinition sdef)
		{
			if (mScripts.ContainsKey(sdef.StudyID))
			{
				mScripts.Remove(sdef.StudyID);
				OnScriptDeleted(sdef);
				Tracing.InfoTrace("ScriptRegistry.RemoveScript(), Script '{0}' deleted.", sdef.StudyName);
			}
			else
			{
				Tracing.InfoTrace("ScriptRegistry.RemoveScript(), Script '{0}' does not exist.", sdef.StudyName);
			}
		}
		/// <summary>
		/// Returns null and changes nothing when the script is not registered; otherwise returns
		/// the replacing definition, which keeps the study type and script type.
		/// </summary>
		public ScriptedStudyDefinition UpdateScript(ScriptedStudyDefinition sdef, string newname, string newlabel, string newdescr, string newscript, StudyCategory newcategory)
		{
			if (!mScripts.ContainsKey(sdef.StudyID))
			{
				Tracing.ErrorTrace("ScriptRegistry.UpdateScript(), Script not registered: {0}", sdef);
				return null;
			}

			// The update yields a new object with a new GUID, so callers must switch to the
			// returned definition and its id.
			ScriptedStudyDefinition newsdef = new ScriptedStudyDefinition(Guid.NewGuid().ToString(), sdef.StudyType, newscript,
				newname, newlabel, newdescr, sdef.ScriptType, newcategory);
			// The old id is removed before the new one is added, so the old and new definitions
			// never both sit in mScripts.
			mScripts.Remove(sdef.StudyID);
			mScripts[newsdef.StudyID] = newsdef;
			OnScriptUpdated(sdef, newsdef);
			if (sdef.StudyName != newname)
			{
				Tracing.InfoTrace("ScriptRegistry.UpdateScript(), Script '{0}' updated. Now known as '{1}. {2}'", sdef.StudyName, newname, sdef);
			}
			else
			{
				Tracing.InfoTrace("ScriptRegistry.UpdateScript(), Script updated: {0}", sdef);
			}
			return newsdef;
		}
		
		/// <summary>
		/// Returns all scripts (predefined or user defined).
		/// </summary>
		public IList<ScriptedStudyDefinition> AllScripts
		{
			// Returns a new list each call, so callers may enumerate it while the registry
			// changes.
			get
			{
				List<ScriptedStudyDefinition> scriptedDefinitions = new List<ScriptedStudyDefinition>();
				scriptedDefinitions.AddRange(mScripts.Values);
				return scriptedDefinitions;
			}
		}
		/// <summary>
		/// Returns read only collection of all the script templates.
		/// </summary>
		public IList<ScriptedStudyDefinition> ScriptTemplates
		{
			get
			{
				// A read only wrapper over the live list, so later loads show through it.
				return mScriptTemplates.AsReadOnly();
			}
		}
		
		/// <summary>
		/// Removes all user scripts.
		/// </summary>
		public void Clear()
		{
			// BuiltIn and Template scripts stay; every other script type is removed.
			List<ScriptedStudyDefinition> todelete = new List<ScriptedStudyDefinition>();
			foreach (ScriptedStudyDefinition sdef in mScripts.Values)
			{
				if (sdef.ScriptType != ChartScriptType.BuiltIn && sdef.ScriptType != ChartScriptType.Template)
				{
					todelete.Add(sdef);
				}
			}
			// Removal runs over a separate list because changing a Dictionary while enumerating
			// its Values throws.
			foreach (ScriptedStudyDefinition sdef in todelete)
				mScripts.Remove(sdef.StudyID);
			// Events fire only after all removals, so every handler sees the registry already
			// without any of the removed scripts.
			foreach (ScriptedStudyDefinition sdef in todelete)
				OnScriptDeleted(sdef);
		}
		/// <summary>
		/// Reads Script elements into the registry without raising events; a null node does
		/// nothing.
		/// </summary>
		public void LoadFromXML(XmlNode xmlSrc)
		{
			if (xmlSrc == null)
				return;
			// Matches Script children of any ChartScripts element at or below the given node,
			// including the node itself.
			foreach (XmlElement elm in xmlSrc.SelectNodes("descendant-or-self::ChartScripts/Script"))
			{
				try
				{
					StudyType studytype = (StudyType)Enum.Parse(typeof(StudyType), elm.Attributes["type"].Value);
					// A missing enabled attribute means enabled; a disabled script is skipped
					// entirely.
					bool enabled = elm.Attributes["enabled"] != null ? (bool)XmlUtil.DecodeXmlValue(typeof(bool), elm.Attributes["enabled"].Value) : true;
					if (!enabled)
					{
						continue;
					}
					// A missing id becomes an empty string, so several scripts without an id end
					// up sharing one key and the last one wins.
					string scriptid = elm.Attributes["id"] != null ? elm.Attributes["id"].Value : String.Empty;
					string name = elm.Attributes["name"].Value;
					string label = elm.Attributes["label"].Value;
					string descr = elm.Attributes["descr"].Value;
					bool compressed = XmlUtil.DecodeXmlAttribute(elm, "compressed", false);

					ChartScriptType scripttype = XmlUtil.DecodeXmlAttribute(elm, "scripttype", ChartScriptType.Undefined);
					StudyCategory category = XmlUtil.DecodeXmlAttribute(elm, "category", StudyCategory.None);
					// The script text must be the element's first child as a CDATA section;
					// otherwise the element is logged and skipped.
					XmlCDataSection cdata = elm.ChildNodes[0] as XmlCDataSection;
					if (cdata == null)
					{
						Tracing.ErrorTrace("ScriptRegistry.LoadFromXML(), Script element does not contain a CData section: {0}", elm.OuterXml);
						continue;
					}
					string script = cdata.Value;
					// Compressed text is Base64, holding compressed UTF-8 bytes, the reverse of
					// what the save and export methods write.
					if (compressed)
					{
						byte[] bytes = System.Convert.FromBase64String(script);
						bytes = CompressionUtil.UncompressBytes(bytes);
						script = Encoding.UTF8.GetString(bytes);
					}
					ScriptedStudyDefinition sdef = new ScriptedStudyDefinition(scriptid, studytype, script, name, label, descr, scripttype, category);
					if (scripttype == ChartScriptType.Template)
					{
						mScriptTemplates.Add(sdef);
					}
					else
					{
						if (mScripts.ContainsKey(sdef.StudyID))
						{
							Tracing.WarnTrace("ScriptRegistry.LoadFromXML(), Replacing existing script '{0}', with script of the same id. {0}}", name, sdef);
						}
						else
						{
							Tracing.InfoTrace("ScriptRegistry.LoadFromXML(), Loaded script: {0}", sdef);
						}
						// A script with an id already present replaces the existing entry.
						mScripts[sdef.StudyID] = sdef;
					}
				}
				catch (Exception e)
				{
					// A missing required attribute (type, name, label, descr) or a bad value fails
					// only this element; the loop goes on with the next one.
					Tracing.ErrorTrace("ScriptingRegistry.LoadFromXML(), Error parsing xml node: {0}, Error: {1}", elm.OuterXml, e);
				}
			}
		}
		/// <summary>
		/// Adds scripts from XML under fresh ids, skipping or renaming name clashes, and returns
		/// one message per element that got past parsing; failed elements add no message.
		/// </summary>
		internal string[] ImportFromXML(XmlNode xmlSrc)
		{
			List<string> resultlist = new List<string>();
			if (xmlSrc == null)
				return new string[0];
			foreach (XmlElement elm in xmlSrc.SelectNodes("descendant-or-self::ChartScripts/Script"))
			{
				try
				{
					string sresult = "";
					StudyType studytype = (StudyType)Enum.Parse(typeof(StudyType), elm.Attributes["type"].Value);
					string name = elm.Attributes["name"].Value;
					string label = elm.Attributes["label"].Value;
					string descr = elm.Attributes["descr"].Value;
					// Here any compressed attribute, whatever its value, selects decompression.
					bool compressed = elm.Attributes["compressed"] != null;
					ChartScriptType scripttype = XmlUtil.DecodeXmlAttribute(elm, "scripttype", ChartScriptType.Undefined);
					StudyCategory category = XmlUtil.DecodeXmlAttribute(elm, "category", StudyCategory.None);
					// Stored ids and the enabled attribute are ignored; every imported script gets
					// a new GUID.
					string scriptid = Guid.NewGuid().ToString();
					XmlCDataSection cdata = elm.ChildNodes[0] as XmlCDataSection;
					if (cdata == null)
					{
						Tracing.ErrorTrace("ScriptRegistry.LoadFromXML(), Script element does not contain a CData section: {0}", elm.OuterXml);
						continue;
					}
					string script = cdata.Value;
					if (compressed)
					{
						byte[] bytes = System.Convert.FromBase64String(script);
						bytes = CompressionUtil.UncompressBytes(bytes);
						script = Encoding.UTF8.GetString(bytes);
					}
					// check if the script already exists and check the scripts that do for one that we can skip import for or one whose name we need 
					// to change
					bool skip = false;
					// Name clashes are checked across all categories. Equal text means the script
					// is skipped; different text means a rename, e.g. "RSI" becomes "RSI (2)" with
					// the message "RSI - imported as RSI (2)".
					foreach(ScriptedStudyDefinition existing in mScripts.Values)
					{
						// same name - duplicate already exists
						if (existing.StudyName == name)
						{
							if (existing.Script == script)
							{
								// same script text - skip, by avoiding import
								sresult = String.Format("{0} - skipped (already exists)",name);
								skip = true;
								break;
							}
							else
							{
								string newname = name;
								int count = 1;
								bool needclash = true;
								while (needclash)
								{
									needclash = false;
									foreach (ScriptedStudyDefinition s in mScripts.Values)
									{
										if (s.StudyName == newname)
										{
											count++;
											needclash = true;
											newname = String.Format("{0} ({1})", name, count);
											break;
										}
									}
								}
								sresult = String.Format("{0} - imported as {1}", name, newname);
								name = newname;
							}
						}
					}
					// if message hasn't been set - message this is imported
					if (String.IsNullOrEmpty(sresult))
					{
						sresult = String.Format("{0} - imported successfully", name);
					}
					// The message is recorded before the skip test, so skipped scripts are still
					// reported.
					resultlist.Add(sresult);
					// if skip - skip
					if (skip) continue;
					
					ScriptedStudyDefinition sdef = new ScriptedStudyDefinition(scriptid,studytype, script, name, label, descr, scripttype, category);
					mScripts[sdef.StudyID] = sdef;
					OnScriptAdded(sdef);
				}
				catch (Exception e)
				{
					Tracing.ErrorTrace("ScriptingRegistry.ImportFromXML(), Error parsing xml node: {0}, Error: {1}", elm.OuterXml, e);
				}
			}
			return resultlist.ToArray();
		}
		/// <summary>
		/// Appends a new ChartScripts element on every call and fills it with the user defined
		/// scripts only.
		/// </summary>
		public void SaveToXML(XmlNode xmlDest, bool compressscript)
		{
			// An XmlDocument has no OwnerDocument, so the element is created from the document
			// itself in that case.
			XmlElement rootelement = xmlDest is XmlDocument? ((XmlDocument)xmlDest).CreateElement("ChartScripts"):xmlDest.OwnerDocument.CreateElement("ChartScripts");
			xmlDest.AppendChild(rootelement);

			foreach (ScriptedStudyDefinition sdef in AllScripts)
			{
				if (sdef.ScriptType == ChartScriptType.UserDefined)
				{
					XmlElement scriptelement = rootelement.OwnerDocument.CreateElement("Script");
					rootelement.AppendChild(scriptelement);
					scriptelement.SetAttribute("name", sdef.StudyName);
					scriptelement.SetAttribute("label", sdef.ScriptLabel);
					scriptelement.SetAttribute("type", sdef.StudyType.ToString());
					scriptelement.SetAttribute("scripttype", sdef.ScriptType.ToString());
					scriptelement.SetAttribute("category", sdef.StudyCategory.ToString());
					scriptelement.SetAttribute("descr", sdef.StudyDescription);
					scriptelement.SetAttribute("id", sdef.StudyID);
					string script = sdef.Script;
					// When compressing, the UTF-8 bytes are compressed and Base64 encoded so the
					// result fits in a CDATA section, and the compressed flag is set for
					// LoadFromXML.
					if (compressscript)
					{
						scriptelement.SetAttribute("compressed", "true");
						byte[] bytes = CompressionUtil.CompressBytes(Encoding.UTF8.GetBytes(script));
						script = Convert.ToBase64String(bytes);
					}
					scriptelement.AppendChild(scriptelement.OwnerDocument.CreateCDataSection(script));
				}
			}
		}
		/// <summary>
		/// Any load or parse failure is logged and yields an empty array, the same result as a file
		/// with no scripts.
		/// </summary>
		public string[] ImportScripts(string pathtofile)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.Load(pathtofile);
				string[] results = ImportFromXML(doc.DocumentElement);
				return results;
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ScriptRegistry.ImportScripts(), Error reading scripts from file '{0}': {1}", pathtofile, e);
				return new string[0];
			}
		}
		/// <summary>
		/// Writes the given scripts, of any script type, to a new file with their ids; errors are
		/// logged and not passed to the caller.
		/// </summary>
		public void ExportScripts(IList<ScriptedStudyDefinition> scriptdefinitions, string pathtofile, bool compressscript)
		{
			try
			{
				// export
				XmlDocument doc = new XmlDocument();

				XmlDeclaration decl = doc.CreateXmlDeclaration("1.0", "utf-8", "");
				// The document has no root yet, so the declaration is inserted at the end, which
				// leaves it first once the root is appended.
				doc.InsertBefore(decl, doc.DocumentElement);

				XmlElement rootelement = doc.CreateElement("ChartScripts");
				doc.AppendChild(rootelement);
				foreach (ScriptedStudyDefinition sdef in scriptdefinitions)
				{
					XmlElement scriptelement = rootelement.OwnerDocument.CreateElement("Script");
					rootelement.AppendChild(scriptelement);
					scriptelement.SetAttribute("name", sdef.StudyName);
					scriptelement.SetAttribute("label", sdef.ScriptLabel);
					scriptelement.SetAttribute("type", sdef.StudyType.ToString());
					scriptelement.SetAttribute("scripttype", sdef.ScriptType.ToString());
					scriptelement.SetAttribute("category", sdef.StudyCategory.ToString());
					scriptelement.SetAttribute("descr", sdef.StudyDescription);
					scriptelement.SetAttribute("id", sdef.StudyID);
					string script = sdef.Script;
					if (compressscript)
					{
						scriptelement.SetAttribute("compressed", "true");
						byte[] bytes = CompressionUtil.CompressBytes(Encoding.UTF8.GetBytes(script));
						script = Convert.ToBase64String(bytes);
					}
					scriptelement.AppendChild(scriptelement.OwnerDocument.CreateCDataSection(script));
				}
				doc.Save(pathtofile);
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ScriptRegistry.ExportScripts(), Error exporting scripts to file '{0}': {1}", pathtofile, e);
			}
		}
		/// <summary>
		/// Adds the given scripts to an existing ChartScripts child of xmlSrc, creating it if
		/// absent; a null xmlSrc does nothing and xmlSrc must belong to a document.
		/// </summary>
		public void ExportToXML(IList<ScriptedStudyDefinition> scriptdefinitions, XmlNode xmlSrc, bool compressscript)
		{
			try
			{
				if (xmlSrc != null)
				{
					XmlElement rootelement = xmlSrc.SelectSingleNode("child::ChartScripts") as XmlElement;
					if (rootelement == null)
					{
						rootelement = xmlSrc.OwnerDocument.CreateElement("ChartScripts");
						xmlSrc.AppendChild(rootelement);
					}
					foreach (ScriptedStudyDefinition sdef in scriptdefinitions)
					{
						XmlElement scriptelement = rootelement.OwnerDocument.CreateElement("Script");
						rootelement.AppendChild(scriptelement);
						scriptelement.SetAttribute("name", sdef.StudyName);
						scriptelement.SetAttribute("label", sdef.ScriptLabel);
						scriptelement.SetAttribute("type", sdef.StudyType.ToString());
						scriptelement.SetAttribute("scripttype", sdef.ScriptType.ToString());
						scriptelement.SetAttribute("category", sdef.StudyCategory.ToString());
						scriptelement.SetAttribute("descr", sdef.StudyDescription);
						scriptelement.SetAttribute("id", sdef.StudyID);
						string script = sdef.Script;
						if (compressscript)
						{
							scriptelement.SetAttribute("compressed", "true");
							byte[] bytes = CompressionUtil.CompressBytes(Encoding.UTF8.GetBytes(script));
							script = Convert.ToBase64String(bytes);
						}
						scriptelement.AppendChild(scriptelement.OwnerDocument.CreateCDataSection(script));
					}
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ScriptRegistry.ExportToXML(), Error exporting scripts to xml: {1}", e);
			}
		}
		/// <summary>
		/// Overlay studies get only the Overlay category; every other study type gets the same five
		/// categories in a fixed order.
		/// </summary>
		public static StudyCategory[] GetUserCategories(StudyType studytype)
		{
			List<StudyCategory> cats = new List<StudyCategory>();
			if (studytype == StudyType.Overlay)
			{
				cats.Add(StudyCategory.Overlay);
			}
			else
			{
				cats.Add(StudyCategory.PriceAndVolume);
				cats.Add(StudyCategory.Volatility);
				cats.Add(StudyCategory.Other);
				cats.Add(StudyCategory.Oscillator);
				cats.Add(StudyCategory.MoneyFlow);
			}
			return cats.ToArray();
		}
	}
}
