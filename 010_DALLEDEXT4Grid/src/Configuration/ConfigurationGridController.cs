/*
 * Binds a T4Grid to one or more IConfigHost components so that their configuration parameters
 * appear as editable rows, one row per parameter ID, grouped by group ID. LoadChartStudyParameters
 * is the central refresh. It pulls every host's parameters, then updates, adds or removes rows to
 * match, rebuilds the category list, and raises CategoriesChanged or CategoryChanged when these
 * change. It runs at construction, when hosts are added or removed, and whenever a host raises
 * ConfigurationChanged while no suspension is counted. The grid event handlers choose editors,
 * draw and format value cells, hide rows by component, category or search text, and write user
 * edits back through ConfigParameter.UpdateValue while updates are suspended, so the grid reloads
 * once on resume. Dispose unhooks the handlers from the hosts and the grid.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration.GridEditors;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Util;


namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Holds the host list, the filter state and the category list; every grid row is derived from
	/// host parameters and can be rebuilt at any time by LoadChartStudyParameters.
	/// </summary>
	public class ConfigurationGridController : IDisposable
	{
		/// <summary>
		/// Assigned once in the constructor and then set up fully by InitializeGrid, which also
		/// replaces its ContextMenuStrip.
		/// </summary>
		public readonly T4Grid Grid;
		#region public classes
		/// <summary>
		/// Carries the controller's category array; it is the same array instance that Categories
		/// returns, so a later rename in LoadChartStudyParameters can change its entries in place.
		/// </summary>
		public class CategoriesChangedEventArgs : EventArgs
		{
			public readonly IConfigCategory[] Categories;
			internal CategoriesChangedEventArgs(IConfigCategory[] categories)
			{
				this.Categories = categories;
			}
		}
		/// <summary>
		/// Raised during a reload when the selected category's description changes; OldCategory is
		/// the category the row held and NewCategory the one the parameter now reports.
		/// </summary>
		public class CategoryChangedEventArgs : EventArgs
		{
			public readonly IConfigCategory OldCategory;
			public readonly IConfigCategory NewCategory;
			internal CategoryChangedEventArgs(IConfigCategory oldCategory, IConfigCategory newCategory)
			{
				this.OldCategory = oldCategory;
				this.NewCategory = newCategory;
			}
		}
		public delegate void CategoryChangedEventHandler(object sender, CategoryChangedEventArgs e);
		/// <summary>
		/// Indexes into the object array that ConfigParameter.GetData returns and that each grid
		/// row stores; columns bind to them through DataIndex and FindRow looks rows up by ParamID,
		/// so these positions must match GetData's layout.
		/// </summary>
		public static class GridData
		{
			public const int ParamID = 0;
			public const int ComponentID = 1;
			public const int ConfigParameter = 2;
			public const int GroupId = 3;
			public const int ParamName = 4;
			public const int ParamOrdinal = 5;
			public const int ParamValue = 6;
			public const int Category = 7;
		}
		#endregion

		#region events
		public event EventHandler<CategoriesChangedEventArgs> CategoriesChanged;
		public event CategoryChangedEventHandler CategoryChanged;
		#endregion

		#region private variables
		/// <summary>
		/// Hosts whose parameters fill the grid; the first one also supplies the localization used
		/// by Localize, so list order matters.
		/// </summary>
		private List<IConfigHost> mHostComponents = new List<IConfigHost>();

		/// <summary>
		/// Component ID to show; empty means all components. Grid_CustomFilterRow compares it with
		/// each row's ComponentID.
		/// </summary>
		private string mFilter = string.Empty;

		/// <summary>
		/// ID of the category selected for display; empty means no category filter.
		/// LoadChartStudyParameters rewrites it when the selected category is renamed.
		/// </summary>
		private string mCategoryID = string.Empty;
		/// <summary>
		/// Categories from the last reload in first-seen parameter order, without the UserObject
		/// category and with each ID once.
		/// </summary>
		private IConfigCategory[] mCategories = new IConfigCategory[] { };

		private bool mShowSetDefaults = true;

		/// <summary>
		/// Static, so changing these colors affects every controller; Grid_CustomCellStyle applies
		/// them to value cells of disabled parameters.
		/// </summary>
		public static Color DisabledBackColor = SystemColors.ButtonFace;
		public static Color DisabledForeColor = Color.DarkGray;

		/// <summary>
		/// Vertical scroll position remembered per category ID, so switching back to a category
		/// restores where the user left it.
		/// </summary>
		private readonly Dictionary<string, int> mCategoryScrolls = new Dictionary<string,int>();
		/// <summary>
		/// Nesting depth of SuspendConfigurationUpdates; host notifications are ignored while it is
		/// above zero.
		/// </summary>
		private int mSuspendConfigUpdatesCounter = 0;
		#endregion

		#region Constructor/Destructor
		/// <summary>
		/// The host is added before InitializeGrid because column headers are localized through the
		/// first host; the first load runs before the ConfigurationChanged subscription.
		/// </summary>
		public ConfigurationGridController(IConfigHost host, T4Grid grid)
		{
			mHostComponents.Add(host);
			this.Grid = grid;
			InitializeGrid();
			LoadChartStudyParameters();
			host.ConfigurationChanged += Host_ConfigurationChanged;
		}
		/// <summary>
		/// hosts is enumerated twice, once to fill the list and once to subscribe, so it must yield
		/// the same items each time. With no hosts, Localize returns header text unchanged.
		/// </summary>
		public ConfigurationGridController(IEnumerable<IConfigHost> hosts, T4Grid grid)
		{
			mHostComponents.AddRange(hosts);
			this.Grid = grid;
			InitializeGrid();
			LoadChartStudyParameters();
			foreach (IConfigHost host in hosts)
			{
				host.ConfigurationChanged += Host_ConfigurationChanged;
			}
		}
		/// <summary>
		/// Unhooks every handler attached by the constructors, AddHostComponent and InitializeGrid;
		/// the grid and its context menu strip are not disposed here.
		/// </summary>
		public void Dispose()
		{
			foreach (IConfigHost host in mHostComponents)
			{
				host.ConfigurationChanged -= Host_ConfigurationChanged;
			}
			this.Grid.CustomFormatGroupRowText -= Grid_CustomFormatGroupRowText;
			this.Grid.CustomGridCellEditor -= Grid_CustomGridCellEditor;
			this.Grid.EditValueCommitted -= Grid_EditValueCommitted;
			this.Grid.EditValueChanged -= Grid_EditValueChanged;
			this.Grid.CustomDrawGridCell -= Grid_CustomDrawGridCell;
			this.Grid.CustomFormatCellDisplayText -= Grid_CustomFormatCellDisplayText;
			this.Grid.CustomFilterRow -= Grid_CustomFilterRow;
			this.Grid.CustomCellStyle -= Grid_CustomCellStyle;
			this.Grid.GroupHeaderRowClick -= Grid_GroupHeaderRowClick;
			this.Grid.CustomDrawGroupRow -= Grid_CustomDrawGroupRow;
			this.Grid.MouseMove -= Grid_MouseMove;
			this.Grid.MouseDown -= Grid_MouseDown;
			this.Grid.MouseUp -= Grid_MouseUp;
			if (this.Grid.ContextMenuStrip != null)
			{
				// The strip can be reassigned after InitializeGrid, so it is checked for null
				// before unhooking.
				this.Grid.ContextMenuStrip.Opening -= ContextMenuStrip_Opening;
			}
		}
		/// <summary>
		/// Add a configuration component to the controller. Once the component is added
		/// the client will receive notifications regarding configuration changes made to the component.
		/// </summary>
		/// <param name="host"></param>
		public void AddHostComponent(IConfigHost host)
		{
			//Clear the rows so that the data grid won't freakout when new data is added that has nothing to do with
			//the old data
			this.Grid.ClearRows();

			// The host is listed and subscribed before the reload, which refills the cleared grid
			// with the parameters of every host.
			mHostComponents.Add(host);
			host.ConfigurationChanged += new EventHandler<ConfigChangedEventArgs>(Host_ConfigurationChanged);
			LoadChartStudyParameters();
		}
		/// <summary>
		/// Remove the specified host component from the configuration controller.
		/// </summary>
		/// <param name="host"></param>
		public void RemoveHostComponent(IConfigHost host)
		{
			// Rows are cleared before the membership check; only a host that was in the list gets
			// unsubscribed and triggers the refill.
			this.Grid.ClearRows();
			if (mHostComponents.Remove(host))
			{
				// A new delegate for the same method on the same target removes the existing
				// subscription, since delegate equality compares target and method.
				host.ConfigurationChanged -= new EventHandler<ConfigChangedEventArgs>(Host_ConfigurationChanged);
				LoadChartStudyParameters();
			}
		}
		/// <summary>
		/// Leaves the grid empty and neither reloads nor resets Categories, so the category list
		/// still reflects the last reload until a host is added.
		/// </summary>
		public void RemoveAllHostComponents()
		{
			foreach (IConfigHost host in mHostComponents)
			{
				host.ConfigurationChanged -= new EventHandler<ConfigChangedEventArgs>(Host_ConfigurationChanged);
			}
			mHostComponents.Clear();
			this.Grid.ClearRows();
		}
		#endregion

		#region Properties
		/// <summary>
		/// If this property is true the configuration controller will show a save as default prompt 
		/// if a user saves any of the UserDefaults specified for the host components. Setting this to false
		/// disables the prompt if set to true the prompt will be shown is any of the UserDefaults in the 
		/// host component's config properties are set.
		/// </summary>
		public bool ShowSaveAsDefaultButtons
		{
			// Read on every group-row paint and group-header click, so a change takes effect on
			// the next repaint.
			get { return mShowSetDefaults; }
			set { mShowSetDefaults = value; }
		}
		/// <summary>
		/// The categories that are in the rows.
		/// </summary>
		public IConfigCategory[] Categories
		{
			// Returns the live array rather than a copy; changing its entries changes the
			// controller's list.
			get { return mCategories; }
		}
		/// <summary>
		/// The filter is used to display only the parameters from a specified host component.
		/// </summary>
		public string Filter
		{
			get
			{
				return mFilter;
			}
			set
			{
				// Only the text is stored here; rows are hidden by Grid_CustomFilterRow, which
				// reads mFilter.
				mFilter = value;
				this.Grid.SetRowFilter(null);
			}
		}
		/// <summary>
		/// The category filter displays the configuration parameters by the category specified.
		/// </summary>
		public string CategoryFilter
		{
			get
			{
				return mCategoryID;
			}
			set
			{
				// Example: viewing category A at scroll 120, then setting B stores A=120 and
				// scrolls to B's saved position, or to 0 if B was never shown; setting A again
				// restores 120.
				mCategoryScrolls[mCategoryID] = this.Grid.VerticalScrollPosition;
				mCategoryID = value;
				//Remove Filter
				this.Grid.SetRowFilter(null);
				int position = 0;
				mCategoryScrolls.TryGetValue(mCategoryID, out position);
				this.Grid.ScrollVerticalTo(position);
			}
		}
		#endregion

		#region Public methods

		public void SuspendConfigurationUpdates()
		{
			// Calls nest, and each call must be matched by ResumeConfigurationUpdates.
			mSuspendConfigUpdatesCounter++;
		}
		public void ResumeConfigurationUpdates()
		{
			mSuspendConfigUpdatesCounter--;
			// The clamp keeps an unmatched Resume from driving the counter negative; that Resume
			// still reloads, because the counter is then zero.
			mSuspendConfigUpdatesCounter = Math.Max(0, mSuspendConfigUpdatesCounter);

			// Example: two Suspend calls followed by one Resume leave 1 and no reload; the second
			// Resume reaches 0 and reloads once, picking up host changes that were ignored
			// meanwhile.
			if (mSuspendConfigUpdatesCounter == 0)
				LoadChartStudyParameters();
		}

		/// <summary>
		/// This method retrieves all the categories that have visible parameters in them.
		/// </summary>
		/// <returns></returns>
		public IConfigCategory[] GetVisibleCategories()
		{
			// Categories are collected in grid row order, so the result keeps the display order of
			// the groups.
			List<IConfigCategory> lstCategories = new List<IConfigCategory>();
			//When filter there could be some categories with no visible rows
			//Even if filter, keep the same order of the categories
			if (mFilter != string.Empty)
			{
				// With a component filter only visible rows count, so categories whose rows are
				// all hidden are left out.
				foreach (var gridRow in this.Grid.Rows.VisibleRows)
				{
					IConfigCategory category = (IConfigCategory)gridRow[GridData.Category];

					// A UserObject row is reported under a category built from its owning
					// configurable object's ObjectName, so that object can be listed by name.
					if (category.CategoryID == "UserObject")
					{
						var configurable = (gridRow[GridData.ConfigParameter] as ConfigParameter).Owner as IConfigurable;
						category = new SimpleConfigCategory(configurable.ObjectName, configurable.ObjectName);
					}

					// Duplicates are detected with List.Contains, which relies on the category
					// objects' Equals.
					if (category.CategoryID != string.Empty &&
						category.CategoryID != "UserObject" &&
						!lstCategories.Contains(category))
					{
						lstCategories.Add(category);
					}
				}
			}
			else
			{
				// Without a component filter every row counts, hidden or not, and UserObject rows
				// are skipped.
				foreach (var gridRow in this.Grid.Rows)
				{
					IConfigCategory category = (IConfigCategory)gridRow[GridData.Category];

					if (category.CategoryID != string.Empty &&
						category.CategoryID != "UserObject" &&
						!lstCategories.Contains(category))
					{
						lstCategories.Add(category);
					}
				}
			}

			return lstCategories.ToArray();
		}
		#endregion

		#region Helper methods

		/// <summary>
		/// Reconciles the grid with the hosts' current parameters. Every existing row starts as a
		/// removal candidate; each parameter either updates the row found by its ParamID, taking
		/// that row off the candidate list, or adds a new row; rows left at the end are removed.
		/// BeginUpdate and EndUpdate bracket the whole pass. An exception is logged rather than
		/// thrown, leaving the grid as far as the pass got.
		/// </summary>
		private void LoadChartStudyParameters()
		{
			bool bCategoriesChanged = false;
			this.Grid.BeginUpdate();
			try
			{
				// Keyed by the row object itself, so a row found again through FindRow is struck
				// off by reference.
				Hashtable hash = new Hashtable();
				int rowsCount = this.Grid.Rows.Count;
				int visibleRowsCount = this.Grid.Rows.VisibleRows.Count;
				foreach (GridRow row in this.Grid.Rows)
				{
					//Add each visible row to a hashtable
					//Check for existant or removed rows.
					hash.Add(row, row);
				}
				var categories = new List<IConfigCategory>();
				var addedCategories = new HashSet<string>();

				//It is possible for a component to have no configuration parameters.
				//So other entries in this List may not contain configuration parameters
				var parameters = new List<ConfigParameter>();
				foreach (IConfigHost component in mHostComponents)
				{
					parameters.AddRange(component.GetConfigurationParameters());
				}

				foreach (ConfigParameter parameter in parameters)
				{
					object[] data = parameter.GetData();
					//If a row already exists and the category has changed then that means that the row is
					//going to get moved to a different location since the rows are grouped based on the category.
					GridRow row = this.Grid.FindRow(data[GridData.ParamID]);
					IConfigCategory currentCategory = null;
					if (row != null)
					{
						IConfigCategory oldcategory = (IConfigCategory)row[GridData.Category];
						IConfigCategory newCategory = (IConfigCategory)data[GridData.Category];
						//If show filter is on then all the categories are changed, so I need to only change the rows
						//in the current CategoryID selected.
						if (this.mFilter == string.Empty &&
							this.mCategoryID != string.Empty &&
							oldcategory != null && newCategory != null &&
							oldcategory.CategoryID == this.mCategoryID &&
							newCategory.Description != oldcategory.Description)
						{
							// Follows a rename: the selected category ID switches to the new one
							// before the event fires, so handlers and later filtering see the new
							// ID. Only a description change on the currently selected category,
							// with no component filter, triggers this.
							this.mCategoryID = newCategory.CategoryID;
							CategoryChangedEventArgs e = new CategoryChangedEventArgs(oldcategory, newCategory);
							OnCategoryChanged(e);
							//Change the name of the category
							for (int i = 0; i < mCategories.Length; i++)
							{
								if (mCategories[i].CategoryID == oldcategory.CategoryID)
									mCategories[i] = newCategory;
							}
						}
						// The existing row object is kept and refreshed with the new data, then
						// taken off the removal list.
						this.Grid.UpdateRow(row, data);
						hash.Remove(row);
					}
					else
					{
						// A parameter with no row yet gets a new one; it was never on the removal
						// list.
						this.Grid.AddRow(data);
					}
					// Categories are gathered for every parameter, existing or new, in parameter
					// order; UserObject is excluded and the first instance seen for each ID wins.
					currentCategory = (IConfigCategory)data[GridData.Category];
					if (currentCategory.CategoryID != "UserObject" &&
						!addedCategories.Contains(currentCategory.CategoryID))
					{
						categories.Add(currentCategory);
						addedCategories.Add(currentCategory.CategoryID);
					}
				}
				//Remove rows that no longer have a parameter.
				foreach (GridRow row in hash.Values)
				{
					this.Grid.RemoveRow(row);
				}
				//Fire the categories changed event
				if (this.mCategories.Length == categories.Count)
				{
					for (int i = 0; i < mCategories.Length; i++)
					{
						if (mCategories[i].CategoryID != categories[i].CategoryID)
						{
							bCategoriesChanged = true;
							break;
						}
					}
				}
				else
				{
					bCategoriesChanged = true;
				}
				// The array is replaced even when nothing changed, so Categories holds the latest
				// instances; the event fires only on a change.
				mCategories = categories.ToArray();
				if (bCategoriesChanged)
					OnCategoriesChanged(new CategoriesChangedEventArgs(this.mCategories));
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("ConfigurationGridController.LoadChartStudyParameters(), Error: {0}", exp);
			}
			finally
			{
				// In finally so every BeginUpdate is matched, even after an error.
				this.Grid.EndUpdate();
			}
		}

		/// <summary>
		/// Handler exceptions are logged and swallowed so that a failing subscriber cannot abort
		/// the reload that raised the event.
		/// </summary>
		private void OnCategoriesChanged(CategoriesChangedEventArgs e)
		{
			if (this.CategoriesChanged != null)
			{
				try
				{
					this.CategoriesChanged(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ConfigurationGridController.OnCategoriesChanged(), Event handler caused exception: {0}", ex.ToString());
				}
			}
		}
		private void OnCategoryChanged(CategoryChangedEventArgs e)
		{
			if (this.CategoryChanged != null)
			{
				try
				{
					this.CategoryChanged(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ConfigurationGridController.OnCategoryChanged(), Event handler caused exception: {0}", ex.ToString());
				}
			}
		}

		/// <summary>
		/// Runs once per controller: it sets grid behavior, adds the columns bound to GridData
		/// indexes, registers the named editors that parameters refer to through GetEditorName, and
		/// attaches the event handlers that Dispose later removes.
		/// </summary>
		private void InitializeGrid()
		{
			this.Grid.AsyncMode = AsyncMode.Syncronous;
			this.Grid.AutoOpenComboEditors = true;
			// Relative to the grid's current height: a default of 20 becomes 24.
			this.Grid.DefaultRowHeight += 4;
			this.Grid.SelectionMode = SelectionMode.None;
			this.Grid.FocusMode = FocusMode.CellFocus;
			this.Grid.GroupMode = GroupMode.RowGrouping;
			this.Grid.GroupSelectionMode = GroupSelectionMode.SelectFirstGroupItem;
			this.Grid.IndentGroups = false;
			this.Grid.EditMode = EditMode.EditOnInput;
			this.Grid.AllowUserSorting = false;
			// FindRow in LoadChartStudyParameters looks rows up by the value at this index, so it
			// must be unique per parameter.
			this.Grid.SetFindDataIndex(GridData.ParamID);
			this.Grid.GridLines = GridLines.Both;
			this.Grid.DefaultGridStyles.GroupHeader.FontStyle = FontStyle.Bold;

			// Hidden column carrying the component ID that Grid_CustomFilterRow compares with
			// Filter.
			GridColumn emptyColumn = this.Grid.AddColumn("StudyId", Localize("Study Id"));
			emptyColumn.DataIndex = GridData.ComponentID;
			emptyColumn.Visible = false;

			// Hidden grouped column; its GroupId values form the group headers, whose text
			// Grid_CustomFormatGroupRowText supplies.
			GridColumn groupColumn = this.Grid.AddColumn("StudyName", Localize("Study"));
			groupColumn.DataIndex = GridData.GroupId;
			groupColumn.IsGrouped = true;
			groupColumn.Visible = false;
			groupColumn.Style.ForeColor = Color.Blue;
			groupColumn.Style.BackColor = Color.Gray;

			GridColumn column = this.Grid.AddColumn("Parameter", Localize("Parameter"));
			column.DataIndex = GridData.ParamName;

			column = this.Grid.AddColumn("Value", Localize("Value"));
			column.DataIndex = GridData.ParamValue;
			column.Style.TextAlignment = TextAlignment.LeftMiddle;
			column.Editable = true;
			column.Stretch = 1;

			// Hidden column whose ascending sort direction orders parameters by ordinal; user
			// sorting is turned off above, so this order is not overridden.
			column = this.Grid.AddColumn("ParameterOrdinal", Localize("ParameterOrdinal"));
			column.DataIndex = GridData.ParamOrdinal;
			column.Visible = false;
			column.SortDirection = SortDirection.Ascending;
			column.Style.ForeColor = Color.Blue;
			column.Style.BackColor = Color.Gray;

			// Add Editors
			var combo = new GridEditors.EnumCombo();
			combo.DropDownStyle = ComboBoxStyle.DropDownList;
			this.Grid.AddEditor("ComboEdit", combo);

			var flags = new GridEditors.FlagsEnumEditor();
			this.Grid.AddEditor("FlagsEdit", flags);

			var integer = new DALLEDEX.T4Grid.UserEdit.Editors.IntegerEditor();
			this.Grid.AddEditor("IntegerEdit", integer);
			
            var numericSpin = new DALLEDEX.T4Grid.UserEdit.Editors.NumericSpinEditor();
            this.Grid.AddEditor("NumericSpinEdit", numericSpin);
			
            var stringEdit = new TextEditor();
			this.Grid.AddEditor("StringEdit", stringEdit);

			var genericCombo = new ComboBoxEditor();
			genericCombo.DropDownStyle = ComboBoxStyle.DropDownList;
			this.Grid.AddEditor("GenericCombo", genericCombo);

			var colorEditor = new ColorEditor();
			this.Grid.AddEditor("ColorEdit", colorEditor);

			var booleanCheck = new CheckBoxEditor();
			this.Grid.AddEditor("BooleanCombo", booleanCheck);

			var dialogEditor = new DALLEDEX.T4Grid.UserEdit.Editors.DialogEditor(DialogEditorRequestHandler);
			this.Grid.AddEditor("DialogEditor", dialogEditor);

			var fontFaceCombo = new ComboBoxEditor();
			fontFaceCombo.DropDownStyle = ComboBoxStyle.DropDownList;
			this.Grid.AddEditor("FontFaceCombo", fontFaceCombo);

            var directoryPickerEditor = new DALLEDEX.T4Grid.UserEdit.Editors.DirectoryPickerEditor();
            this.Grid.AddEditor("DirectoryPicker", directoryPickerEditor);

            // FontFaceCombo lists the name of every installed font family, read once here.
            InstalledFontCollection fontCollection = new InstalledFontCollection();
			foreach (var fontFamily in fontCollection.Families)
			{
				fontFaceCombo.Items.Add(fontFamily.Name);
			}

			// Cleared so that the first load adds every parameter instead of matching rows already
			// on the grid.
			this.Grid.ClearRows();
			this.Grid.CustomFormatGroupRowText += Grid_CustomFormatGroupRowText;
			this.Grid.CustomGridCellEditor += Grid_CustomGridCellEditor;
			this.Grid.EditValueCommitted += Grid_EditValueCommitted;
			this.Grid.EditValueChanged += Grid_EditValueChanged;
			this.Grid.CustomDrawGridCell += Grid_CustomDrawGridCell;
			this.Grid.CustomFormatCellDisplayText += Grid_CustomFormatCellDisplayText;
			this.Grid.CustomFilterRow += Grid_CustomFilterRow;
			this.Grid.CustomCellStyle += Grid_CustomCellStyle;
			this.Grid.GroupHeaderRowClick += Grid_GroupHeaderRowClick;
			this.Grid.CustomDrawGroupRow += Grid_CustomDrawGroupRow;
			this.Grid.MouseMove += Grid_MouseMove;
			this.Grid.MouseDown += Grid_MouseDown;
			this.Grid.MouseUp += Grid_MouseUp;
			// A new strip replaces any existing one; its items are rebuilt on each opening.
			this.Grid.ContextMenuStrip = new System.Windows.Forms.ContextMenuStrip();
			this.Grid.ContextMenuStrip.Opening += ContextMenuStrip_Opening;
		}
		/// <summary>
		/// Localizes a string using the first config host component.
		/// </summary>
		/// <param name="value">The text to localize.</param>
		/// <returns>The localized string</returns>
		private string Localize(string value)
		{
			// With no hosts the text is returned unchanged.
			if (this.mHostComponents.Count > 0)
			{
				return this.mHostComponents[0].ConfigContext.Localize(value);
			}
			return value;
		}

		/// <summary>
		/// While updates are suspended, notifications are dropped rather than queued; the reload on
		/// the final Resume covers them. When the host asks for it, an open cell edit is ended with
		/// EndGridEdit(false) before the refresh.
		/// </summary>
		private void Host_ConfigurationChanged(object sender, ConfigChangedEventArgs e)
		{
			if (mSuspendConfigUpdatesCounter == 0)
			{
				if (e.CloseEditors)
				{
					this.Grid.EndGridEdit(false);
				}
				LoadChartStudyParameters();
			}
		}
		#region Grid Interactions

		/// <summary>
		/// Only group headers whose owner config has UserDefaults get custom painting: the standard
		/// background, text and glyph, plus a 16x16 star 4 pixels from the right edge, drawn with a
		/// second image while the mouse is over it. Other headers keep the grid's own drawing
		/// because Handled stays false.
		/// </summary>
		private void Grid_CustomDrawGroupRow(object sender, CustomDrawGroupRowEventArgs e)
		{
			if (this.mShowSetDefaults)
			{
				bool showDefaultSetting = false;
				try
				{
					//O.w. we aren't going to show the save as default icons on the right
					ConfigurableAttribute config = (e.GroupRow[GridData.ConfigParameter] as ConfigParameter).OwnerConfig;
					// A group row without a ConfigParameter or an owner config ends in the catch
					// and is drawn normally.
					if (config != null && config.UserDefaults == true)
					{
						showDefaultSetting = true;
					}
				}
				catch (Exception exception)
				{
					Tracing.ErrorTrace("ConfigurationGridController.Grid_CustomDrawGroupRow(), Error getting config setup: {0}", exception);
					showDefaultSetting = false;
				}
				if (showDefaultSetting)
				{
					//Which image to show: mouse is hovering over the default pin
					bool hovering = false;

					//If the mouse is over the group header
					Point screenPoint = this.Grid.PointToClient(Cursor.Position);
					HitInfo hitRow = Grid.ComputeHitInfo(screenPoint);
					// Same zone as the click test in Grid_GroupHeaderRowClick: with a client right
					// edge of 300 it spans X 280 to 296.
					Range<int> range = new Range<int>(this.Grid.ClientRectangle.Right - 4 - 16, this.Grid.ClientRectangle.Right - 4);
					if (hitRow.InGroupHeader &&
						e.GroupRow.Equals(hitRow.Row))
					{
						if (range.Contains(hitRow.Point.X))
						{
							hovering = true;
						}
					}
					e.DrawGroupRowBackgroundAndBorders();
					e.DrawGroupRowText();
					e.DrawExpandCollapseGlyph();
					
					string imageSource = hovering ?
						@"DALLEDEX.T4Grid.Configuration.Resources.award_star_bronze_3a.png" :
						@"DALLEDEX.T4Grid.Configuration.Resources.award_star_bronze_3.png";

					Image img;

					// The image is loaded from the assembly's embedded resources on every paint of
					// such a header.
					using (var imageStream = GetType().Assembly.GetManifestResourceStream(imageSource))
					{
						img = Image.FromStream(imageStream);
					}

					// The star is placed from the row bounds while the hover test uses the client
					// rectangle, so the two line up when the row spans the client width.
					var starRect = new Rectangle(e.BoundingRect.Right - 4 - 16,
												 e.BoundingRect.Top + 1,
												 16,
												 16);

					e.Graphics.DrawImageUnscaled(img, starRect);
					e.Handled = true;
				}
			}
		}
		private void Grid_CustomGridCellEditor(object sender, CustomGridCellEditorEventArgs e)
		{
			// Only the value column gets a custom editor; other columns keep whatever the grid
			// chose.
			if (e.Column.DataIndex != GridData.ParamValue) return;

			//Check if the row is disabled. If it is disable then set the editor to null
			//Everything else, fine..
			var param = e.Row[GridData.ConfigParameter] as ConfigParameter;
			string editorName = param.GetEditorName();

			// A disabled parameter gets no editor, so its value cell cannot be edited;
			// Grid_CustomCellStyle greys it.
			if (!param.IsEnabled)
			{
				e.Editor = null;
				return;
			}

			// If editor specified for parameter, look it up among registered editors
			if (!string.IsNullOrEmpty(editorName))
			{
				DALLEDEX.T4Grid.UserEdit.IGridEditor editor = e.Grid.GetEditor(editorName);
				
				// Editor registered
                if (editor != null && editor is GridEditors.EnumCombo)
				{
					var enumCombo = editor.Control as GridEditors.EnumCombo;

					EnumValue[] enumValues = ConfigUtil.GetEnumValues(param, param.Host.ConfigContext);

					enumCombo.Items.Clear();
					enumCombo.Items.AddRange(enumValues);

					enumCombo.EnumType = param.ParamType;
				}
				else if (editor != null && editor is DALLEDEX.T4Grid.UserEdit.Editors.DialogEditor)
				{
					(editor as DALLEDEX.T4Grid.UserEdit.Editors.DialogEditor).CallbackArg = param;
				}

				// Editor not registered but component knows where to find it
				if (editor == null && param.Host != null)
				{
					editor = param.Host.ConfigContext.CreateEditor(editorName);
					if (editor != null)
					{
						this.Grid.AddEditor(editorName, editor);
					}
					else
					{
						// Editor not found by parameter's editor name so try host's preference based on param type
						editor = param.Host.ConfigContext.CreateEditor(param.ParamType);
						if (editor != null)
						{
							this.Grid.AddEditor(editorName, editor);
						}
					}
				}
				e.Editor = editor;
			}

			// Ensure editor has correct configured settings
			if (e.Editor != null && e.Editor is INumericEditor)
			{
				var numericEditor = e.Editor as INumericEditor;
				numericEditor.ValueRange = param.GetValueRange();
                numericEditor.Increment = param.GetValueIncrement() ?? new Decimal(0.1);
				numericEditor.DisplayDecimals = param.GetDisplayDecimals() ?? 1;
			}

			if (e.Editor != null && e.Editor is IExConfigurable)
			{
				( e.Editor as IExConfigurable ).SetExConfig(param.EditorExConfig);
			}

			// Make callback to InitializeEditor delegate
			if (e.Editor != null && e.Editor is IInitializable)
			{
				var initializeEd = e.Editor as IInitializable;
				if (initializeEd.InitializeEditor != null)
				{
					try
					{
                        System.Reflection.MemberInfo memberInfo = null;

                        if ( param.Parameter as PropertyParameter != null )
						{
                            memberInfo = ( (PropertyParameter) param.Parameter ).PropertyInfo;
						}

						initializeEd.InitializeEditor( param, memberInfo );
					}
					catch (Exception exception)
					{
						Tracing.ErrorTrace("ConfigurationGridController.Grid_CustomGridCellEditor(), <editor>.InitializeEditor() raised an unhandled exception: {0}", exception);
					}
				}
			}
		}
		/// <summary>
		/// Suspend and Resume around UpdateValue keep the host's change notifications from
		/// reloading the grid in the middle of the write; Resume then reloads once, and Refresh
		/// repaints cells that depend on the new value.
		/// </summary>
		private void Grid_EditValueCommitted(object sender, DALLEDEX.T4Grid.GridEditorEventArgs e)
		{
			if (e.OldValue != e.NewValue)
			{
				SuspendConfigurationUpdates();
				
				( e.Row[GridData.ConfigParameter] as ConfigParameter ).UpdateValue(e.NewValue);

				ResumeConfigurationUpdates();
				this.Grid.Refresh();
			}
		}
		/// <summary>
		/// Writes every intermediate value back while the user edits, not only on commit, using the
		/// same suspend-and-reload pattern but with no comparison and no Refresh.
		/// </summary>
		private void Grid_EditValueChanged(object sender, DALLEDEX.T4Grid.GridEditorEventArgs e)
		{
			SuspendConfigurationUpdates();

			( e.Row[GridData.ConfigParameter] as ConfigParameter ).UpdateValue(e.NewValue);

			ResumeConfigurationUpdates();
		}
		/// <summary>
		/// A value cell is painted by the first step that claims it: the host's renderer by editor
		/// name, then by parameter type, then the built-in cases for Color, bool or CheckState, and
		/// ButtonValue. Unclaimed cells get the grid's default painting.
		/// </summary>
		private void Grid_CustomDrawGridCell(object sender, CustomDrawGridCellEventArgs e)
		{
			// Value column
			if (e.Column.DataIndex == GridData.ParamValue)
			{
				// Based on host's preferences and param's options, dynamically render value cell
				object val = e.Row[e.Column.DataIndex];
				var param = e.Row[GridData.ConfigParameter] as ConfigParameter;

				// Check custom param's editor handler
                if ( param != null && param.Host != null )
				{
                    param.Host.ConfigContext.CustomRenderEditorContents(param.GetEditorName(), e);
					if (!e.Handled)
					{
                        param.Host.ConfigContext.CustomRenderEditorContents(param.ParamType, e);
					}
				}

				// Check default rendering
				if (!e.Handled)
				{
					// For Color values, the editor registered under the parameter's editor name
					// (created by the host and registered if missing) draws the cell when it
					// implements IContentRenderer; otherwise the default drawing is used.
					if (val != null && val.GetType() == typeof(Color))
					{
						DALLEDEX.T4Grid.UserEdit.IGridEditor editor = Grid.GetEditor(param.GetEditorName());
						if (editor == null && !string.IsNullOrEmpty(param.GetEditorName()) && param.Host != null)
						{
							editor = param.Host.ConfigContext.CreateEditor(param.GetEditorName());
							if (editor != null)
							{
								this.Grid.AddEditor(param.GetEditorName(), editor);
							}
						}
						var renderer = editor as IContentRenderer;
						if (renderer != null)
						{
							e.DrawCellBackground();
							e.DrawCellBorder();
							renderer.DrawCellContents(e);
							e.Handled = true;
						}
					}
					else if (val != null && (val is bool || val is CheckState))
					{
						DALLEDEX.T4Grid.UserEdit.IGridEditor editor = Grid.GetEditor(param.GetEditorName());
						if (editor == null && !string.IsNullOrEmpty(param.GetEditorName()) && param.Host != null)
						{
							editor = param.Host.ConfigContext.CreateEditor(param.GetEditorName());
							if (editor != null)
							{
								this.Grid.AddEditor(param.GetEditorName(), editor);
							}
						}
						var renderer = editor as IContentRenderer;
						if (renderer != null)
						{
							e.DrawCellBackground();
							e.DrawCellBorder();
							renderer.DrawCellContents(e);
							e.Handled = true;
						}
						else
						{
							// Paint check using DrawCellContents() since it won't be overridden by boilerplate formatting
							e.DrawCellBackground();
							e.DrawCellBorder();

							Rectangle rect = e.BoundingRect;
							rect.Offset(0, 1);

							CheckState state = CheckState.Unchecked;
							if (val is bool)
							{
								bool boolVal = (bool)val;
								state = (boolVal ? CheckState.Checked : CheckState.Unchecked);
							}
							if (val is CheckState)
							{
								CheckState csVal = (CheckState)val;
								state = csVal;
							}

							DALLEDEX.T4Grid.UserEdit.Editors.CheckBoxEditor.DrawItem(e.Graphics, rect, state, !param.IsEnabled);

							e.Handled = true;
						}
					}
					else if (val != null && val is ButtonValue)
					{
						var buttonValue = val as ButtonValue;

						// Get mouse state
						Point pnt = Control.MousePosition;
						pnt = Grid.PointToClient(pnt);
						MouseButtons Buttons = Control.MouseButtons;

						e.DrawCellBackground();
						e.DrawCellBorder();

						buttonValue.ButtonEditor.Paint(e.Graphics, e.GraphicsCache, e.BoundingRect, 
						                               e.Style, Grid.Font, pnt, Buttons, param.IsEnabled);

						e.Handled = true;
					}
				}
			}
			// Parameter column: draw hot key for parameter if being tracked
			else if (e.Column.DataIndex == GridData.ParamName)
			{
				var param = e.Row[GridData.ConfigParameter] as ConfigParameter;

				// For a tracked hot key the name is drawn normally and a square badge as tall as
				// the row is laid over its right end. Example: a 20-pixel row gives a 20 by 19
				// badge at Right - 20, one pixel below the top, filled with the back color
				// darkened by 20 at alpha 200.
				if (param != null && param.HotKeyText != string.Empty)
				{
					e.DrawCellBackground();
					e.DrawCellBorder();
					
					e.DrawCellContents(e.FormattedCellValue);

					var style = e.Style.Clone() as Style;
					style.TextAlignment = TextAlignment.CenterMiddle;
					
					var font = e.GraphicsCache.GetFont(style, this.Grid.Font);
					var foreBrush = e.GraphicsCache.GetForegroundBrush(style);
					var stringFormat = e.GraphicsCache.GetStringFormat(style, param.HotKeyText);
					Brush backBrush = e.GraphicsCache.GetAlphaBrush(style.BackColor.Darken(20), 200);
					
					var bounds = new Rectangle(e.BoundingRect.Right - e.BoundingRect.Height,
					                           e.BoundingRect.Top + 1,
					                           e.BoundingRect.Height,
					                           e.BoundingRect.Height - 1);
					e.Graphics.FillRectangle(backBrush, bounds);
					e.Graphics.DrawString(param.HotKeyText, font, foreBrush, bounds, stringFormat);
					e.Handled = true;
				}
			}
		}
		private void Grid_CustomFormatCellDisplayText(object sender, CustomFormatTextEventArgs e)
		{
			// Value text goes through the host's formatter by editor name, then by type for
			// non-null values, then the built-in rules; an exception is logged and the grid's own
			// text stays.
			try
			{
				if (e.Column.DataIndex == GridData.ParamValue)
				{
					bool handled = false;
					var param = e.Row[GridData.ConfigParameter] as ConfigParameter;

					if (param != null && param.Host != null)
					{
                        handled = param.Host.ConfigContext.CustomFormatEditorContents(param.GetEditorName(), e);
						if (!handled && e.Value != null)
						{
							handled = param.Host.ConfigContext.CustomFormatEditorContents(param.ParamType, e);
						}
					}

					if (!handled)
					{
						// Fractional numbers are reformatted only when their editor is a
						// registered NumericSpinEditor. With 2 display decimals the format is
						// {0:N2}, so 1234.5 shows as 1,234.50 under an en-US culture.
						if (e.Value is Decimal || e.Value is double || e.Value is float)
						{
							ConfigParameter item = e.Row[GridData.ConfigParameter] as ConfigParameter;
							string EditorName = item.GetEditorName();
							if (EditorName != String.Empty)
							{
								DALLEDEX.T4Grid.UserEdit.IGridEditor ed = ((T4Grid)sender).GetEditor(EditorName);
								if (ed != null && ed is DALLEDEX.T4Grid.UserEdit.Editors.NumericSpinEditor)
								{
									int decimals = item.GetDisplayDecimals() ?? 1;
									string format = "{0:N" + decimals.ToString() + "}";
									e.FormattedValue = String.Format(format, e.Value);
								}
							}
						}
						else if (e.Value is Enum)
						{
                            // Enum values show the description that the host's config context
                            // gives them.
                            e.FormattedValue = ConfigUtil.GetEnumValueDescription(e.Value, param.Host.ConfigContext);
						}
						else if (e.Value != null)
						{
                            // Other types use the host's formatter for their runtime type, if it
                            // has one.
                            var formatter = param.Host.ConfigContext.GetTypeFormatter(e.Value.GetType());
							if (formatter != null)
							{
								e.FormattedValue = formatter(e.Value);
							}
						}
					}
				}
				else if (e.Column.DataIndex == GridData.ParamName)
				{
					// Parameter names are localized through the first host.
					e.FormattedValue = this.Localize(e.FormattedValue);
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("ConfigurationGridController.Grid_CustomFormatCellDisplayText(), Error: {0}", ex);
			}
		}
		private void Grid_CustomFormatGroupRowText(object sender, CustomFormatGroupRowTextEventArgs e)
		{
			// The header text is the GroupName of the group row's parameter, localized by that
			// parameter's own host rather than the first host.
			ConfigParameter paramValue = e.GroupRow[GridData.ConfigParameter] as ConfigParameter;
			if (paramValue != null)
			{
                e.FormattedValue = paramValue.Host.ConfigContext.Localize(paramValue.GroupName);
			}
		}

		private void Grid_CustomFilterRow(object sender, CustomFilterEventArgs e)
		{
			// Every row passes when no component filter, category or search text is set. Otherwise
			// the checks go in order: a component mismatch hides the row; else non-blank search
			// text decides alone; else the category filter applies, and only when no component
			// filter is set.
			if (this.mFilter == string.Empty &&
				this.mCategoryID == string.Empty &&
				string.IsNullOrWhiteSpace(mstrSearchText))
			{
				return;
			}
			try
			{
				string study = (string)e.Row[GridData.ComponentID];

				if (mFilter != string.Empty &&
					study != this.mFilter)
				{
					e.Filtered = true;
				}
				else if (!string.IsNullOrWhiteSpace(mstrSearchText))
				{
					string group = ((IConfigCategory)e.Row[GridData.Category]).Description.ToLower();
					string param = ((string)e.Row[GridData.ParamName]);
					param = param.ToLower();

					string keyColumn = "";
					string firstString = "";

					// Example: "ma.len" keeps rows whose category description starts with "ma" and
					// whose parameter name contains "len"; "len", "len." or ".len" check only the
					// name. Parts after a second dot are ignored, and both sides are lowercased
					// before matching.
					var split = mstrSearchText.Split('.');
					if (split.Length >= 2 && !string.IsNullOrWhiteSpace(split[1]))
					{
						keyColumn = split[1].ToLower();
						firstString = split[0].ToLower();
					}
					else if (split.Length >= 1)
					{
						keyColumn = split[0].ToLower();
					}

					if (!string.IsNullOrWhiteSpace(keyColumn) && !string.IsNullOrWhiteSpace(firstString))
					{
						if (!group.StartsWith(firstString) || !param.Contains(keyColumn))
						{
							e.Filtered = true;
						}
					}
					else if (!string.IsNullOrWhiteSpace(keyColumn) && !param.Contains(keyColumn))
					{
						e.Filtered = true;
					}
				}
				else
				{
					if (this.mFilter == string.Empty &&
						this.mCategoryID != string.Empty &&
						((IConfigCategory)e.Row[GridData.Category]).CategoryID != this.mCategoryID)
					{
						e.Filtered = true;
					}
				}
			}
			catch (Exception ex)
			{
				// A row whose values cannot be read is logged and stays visible.
				Tracing.ErrorTrace("ConfigurationGridController::Grid_CustomFilterRow(), Error: Error occured reading row value. {0}", ex.ToString());
			}
		}
		private void Grid_CustomCellStyle(object sender, CustomCellStyleEventArgs e)
		{
			// Matched by column name rather than DataIndex, so renaming the "Value" column turns
			// this styling off.
			if (e.Column.Name != "Value") return;
			var param = e.Row[GridData.ConfigParameter] as ConfigParameter;
			if (param != null && !param.IsEnabled)
			{
				//
				// Set input parameters to an appropriate back color for disabling inputs
				//

				e.Style.BackColor = DisabledBackColor;
				e.Style.ForeColor = DisabledForeColor;
			}
		}
		private void Grid_GroupHeaderRowClick(object sender, GroupHeaderRowClickEventArgs e)
		{
			// Always handled, setting to true just makes this more clear
			e.Handled = true;

			// Check if Save as Default pin was clicked
			if (this.mShowSetDefaults)
			{
				// Same zone as the star drawn in Grid_CustomDrawGroupRow.
				Range<int> pinRect = new Range<int>(Grid.ClientRectangle.Right - 4 - 16, Grid.ClientRectangle.Right - 4);
				if (pinRect.Contains(e.Point.X))
				{
					ConfigParameter param = e.GroupRow[GridData.ConfigParameter] as ConfigParameter;
					ConfigurableAttribute config = param.OwnerConfig;
					if (config != null && config.UserDefaults == true)
					{
						var popup = new SaveAsDefaultDialog();
						// The popup starts at the zone's right end on the clicked Y, converted to
						// screen coordinates and then adjusted by Forms.OptimizedStartupPosition.
						Point clickedPos = Grid.PointToScreen(new Point(pinRect.End, e.Point.Y));
						clickedPos = Forms.OptimizedStartupPosition(popup, clickedPos);

						//config.Description represents the host's name for the parameters
						string category = param.OwnerConfig != null ? param.OwnerConfig.Description : param.GroupName;
                        popup.PromptLabel.Text = this.Localize("Save as defaults for") + " " + category + "?";
						// Tag carries the parameter's owner to the close callback, which saves
						// that owner's defaults through the host's DefaultsManager when the dialog
						// returns Yes or OK; any other result does nothing.
						popup.Tag = param.Owner;

						//A dialog will be shown that will ask if the parameter should be saved as default
						PopupHelper.ShowPopup(Grid.FindForm(), popup, clickedPos,
							(s, ea) =>
							{
								if (ea.Popup is SaveAsDefaultDialog)
								{
									//the dialog result was yes
									switch (ea.Popup.DialogResult)
									{
										case DialogResult.Yes:
										case System.Windows.Forms.DialogResult.OK:
                                            param.Host.ConfigContext.DefaultsManager.SaveAsDefault(ea.Popup.Tag);
											break;
									}
								}
							});
					}
				}
			}
		}

		private void Grid_MouseMove(object sender, MouseEventArgs e)
		{
			// Repaints on every mouse move so that the hover star and ButtonValue cells follow the
			// cursor; skipped while a cell is being edited.
			if (!Grid.IsEditing)
				Grid.Refresh();
		}

		private void Grid_MouseDown(object sender, MouseEventArgs e)
		{
			// A press reaches a ButtonValue only on a left click in the value cell of an enabled
			// parameter; any other mouse down on such a row clears the button's pressed state.
			// param is not null-checked, so every non-header row must carry a ConfigParameter.
			HitInfo hitRow = this.Grid.ComputeHitInfo(e.X, e.Y);

			if (hitRow.Column != null && hitRow.Row != null && !hitRow.InGroupHeader)
			{
				var param = hitRow.Row[GridData.ConfigParameter] as ConfigParameter;
				if (param.ParamValue is ButtonValue)
				{
					var button = param.ParamValue as ButtonValue;
					if (e.Button == MouseButtons.Left &&
						hitRow.Column.DataIndex == GridData.ParamValue &&
						param.IsEnabled)
					{
						button.ButtonEditor.SetMouseDown(hitRow.Row, hitRow.Column, new Point(e.X, e.Y));
					}
					else
					{
						button.ButtonEditor.ClearMouseState();
					}
				}
			}
		}

		private void Grid_MouseUp(object sender, MouseEventArgs e)
		{
			// Mirrors Grid_MouseDown for the release, with the same conditions.
			HitInfo hitRow = this.Grid.ComputeHitInfo(e.X, e.Y);

			if (hitRow.Column != null && hitRow.Row != null && !hitRow.InGroupHeader)
			{
				var param = hitRow.Row[GridData.ConfigParameter] as ConfigParameter;
				if (param.ParamValue is ButtonValue)
				{
					var button = param.ParamValue as ButtonValue;
					if (e.Button == MouseButtons.Left &&
						hitRow.Column.DataIndex == GridData.ParamValue &&
						param.IsEnabled)
					{
						button.ButtonEditor.SetMouseUp(hitRow.Row, hitRow.Column, new Point(e.X, e.Y));
					}
					else
					{
						button.ButtonEditor.ClearMouseState();
					}
				}
			}
		}


		#endregion

		#region Context Menu methods

		private void ContextMenuStrip_Opening(object sender, System.ComponentModel.CancelEventArgs e)
		{
			Point ptMouse = this.Grid.PointToClient(Cursor.Position);
			HitInfo info = this.Grid.ComputeHitInfo(ptMouse.X, ptMouse.Y);
			// Items are cleared on every opening, so only a value cell with a ConfigParameter gets
			// an entry, the single "Set to Default Value" item.
			this.Grid.ContextMenuStrip.Items.Clear();

			if (info.Column != null && info.Row != null && !info.InGroupHeader)
			{
				// Based on mouse position, show set to default menu option
				if (info.Column.DataIndex == GridData.ParamValue)
				{
					ConfigParameter item = info.Row[GridData.ConfigParameter] as ConfigParameter;
					if (item != null)
					{
						ToolStripMenuItem menuItem = new System.Windows.Forms.ToolStripMenuItem("Set to Default Value",
							null, new EventHandler(ContextMenu_SetValueToDefault), "ResetDefault");
						this.Grid.ContextMenuStrip.Items.Add(menuItem);

						// The item is enabled, with the parameter in its Tag, when a non-null
						// default differs from the current value, or for a nullable decimal whose
						// default is null; otherwise it is disabled and has no Tag.
						object def = item.GetDefaultValue();
						//The default value isn't equal to the current value
						if (def != null && !def.Equals(item.ParamValue))
						{
							menuItem.Tag = item;

						}
						else if (item.ParamType == typeof(Nullable<Decimal>) && def == null)
						{
							menuItem.Tag = item;
						}
						else
						{
							menuItem.Enabled = false;
						}
					}
				}
			}
		}

		private void ContextMenu_SetValueToDefault(object sender, EventArgs args)
		{
			ToolStripMenuItem smi = sender as ToolStripMenuItem;
			if (smi != null)
			{
				var param = smi.Tag as ConfigParameter;
				if (param != null)
				{
					// The default is fetched again and applied with updates suspended; any cell
					// edit in progress is ended first, and Resume in finally reloads the grid even
					// if UpdateValue throws.
					object def = param.GetDefaultValue();
					if (def != null || param.ParamType == typeof(Nullable<Decimal>))
					{
						SuspendConfigurationUpdates();
						try
						{
							this.Grid.EndGridEdit(true);
							param.UpdateValue(def);
						}
						catch (Exception exception)
						{
							Tracing.ErrorTrace("ConfigurationGridController.ContextMenu_SetValueToDefault(), Error: {0}", exception);
						}
						finally
						{
							ResumeConfigurationUpdates();
						}
					}
				}
			}
		}

		#endregion

		private void DialogEditorRequestHandler(object info)
		{
		}

		/// <summary>
		/// Search text read by Grid_CustomFilterRow; empty or whitespace means no search.
		/// </summary>
		private string mstrSearchText = string.Empty;
		public string SearchText
		{
			get { return mstrSearchText; }
			set
			{
				// Only an actual change of the text re-applies the row filter.
				if(mstrSearchText != value)
				{
					mstrSearchText = value;
					Grid.SetRowFilter(null);
				}
			}
		}
		#endregion
	}
}
