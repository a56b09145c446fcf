using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using DALLEDEX.Automation.TaskDef.Actions;
using DALLEDEX.T4Grid.Configuration;
using Newtonsoft.Json;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// Alert configurable settings.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	[Configurable("Alert Detail Config", "General alert execution detail configurable settings.")]
	public class AlertDetailConfig : IConfigurable, IConfigurableListHost
	{
		#region data members
		/// <summary>
		/// Fixed for the life of the instance and not saved.
		/// </summary>
		readonly string mConfigId = Guid.NewGuid().ToString();
		ButtonValue moAddActionButtonValue;
		#endregion data members
		#region events
		/// <summary>
		/// Raised only by AddItem and RemoveItem; changing the Actions list directly raises
		/// nothing.
		/// </summary>
		public event EventHandler SettingChanged;
		#endregion events
		public AlertDetailConfig()
		{
			// Adding through AddItem gives the new action its Delete wiring and raises
			// SettingChanged. New actions start as email actions.
			moAddActionButtonValue = new ButtonValue("Add Action", OnAddAction);
		}
		#region serializable data properties
		/// <summary>
		/// Whether to run this alert until cancelled, or just for the trading session.
		/// </summary>
		[PropertyConfig("Run Till Cancelled",
			"Whether to run this alert until cancelled, or just until the trading sessions ends.",
			CustomGroup = "Run"
			)]
		[JsonProperty()]
		public bool RunTillCancelled { get; set; } = true;

		/// <summary>
		/// The alert custom color to use
		/// </summary>
		[DefaultValue(typeof(Color), "Empty")]
		[PropertyConfig("Alert Color",
			"The custom color to use for this alert.",
			CustomGroup = "Alert"
			)]
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public Color AlertColor { get; set; } = Color.Empty;

		/// <summary>
		/// List of actions to take when the alert triggers.
		/// </summary>
		[PropertyConfig("Action",
			"<h4>Default Action</h4>" +
			"<hr>" +
			"<p>Action to take when an alert triggers.</p>" +
			"<p>These actions will be set bby default on new alert submissions, but can be customized per-alert.</p>",
			CustomGroup = "Actions"
			)]
		[JsonProperty()]
		public List<AlertActionConfig> Actions { get; set; } = new List<AlertActionConfig>();
		#endregion serializable data properties
		#region public serialize methods
		// special serialization of the properties
		public bool ShouldSerializeAlertColor() => AlertColor != Color.Empty;
		/// <summary>
		/// An empty list is left out of the JSON, as is AlertColor when it is Color.Empty. Actions
		/// must not be null when this runs.
		/// </summary>
		public bool ShouldSerializeActions() => Actions.Count > 0;
		#endregion public serialize methods
		#region private methods
		/// <summary>
		/// Handle adding a new action
		/// </summary>
		private void OnAddAction()
		{
			AddItem(nameof(Actions), new AlertActionConfig());
		}

		private void DeleteAlertaction(AlertActionConfig poAlertaction)
		{
			RemoveItem(nameof(Actions), poAlertaction);
		}
		#endregion private methods
		#region buttons
		[PropertyConfig("Add Action",
			"<h4>Add Action</h4>" +
			"<hr>" +
			"Adds a new action to the alert default actions." +
			"</p>",
			Restorable = false,
			CustomGroup = "Actions")
		]
		public ButtonValue AddAction { get => moAddActionButtonValue; }
		#endregion buttons
		#region IConfigurable Members
		/// <summary>
		/// Property grid object name.
		/// </summary>
		public string ObjectName
		{
			get { return "General Alert Details"; }
		}

		/// <summary>
		/// Unique object id
		/// </summary>
		public string ObjectId
		{
			get { return mConfigId; }
		}

		/// <summary>
		/// The configurables category.
		/// </summary>
		public string Category
		{
			get { return "Alert Details"; }
		}

		/// <summary>
		/// Property grid call to see what property to filter out.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			return false;
		}

		/// <summary>
		/// Call to see if a property is enabled.
		/// </summary>
		/// <param name="propertyname">Property name.</param>
		/// <returns>Enalbed boolean.</returns>
		public bool IsEnabled(string propertyname)
		{
			return true;
		}
		#endregion IConfigurable Members
		#region IConfigurableListHost
		/// <summary>
		/// An item of the wrong type is ignored without a trace; only an unknown property name is
		/// traced.
		/// </summary>
		public void AddItem(string propertyName, object item)
		{
			switch (propertyName)
			{
				case nameof(Actions):
					if (item is AlertActionConfig actionItem)
					{
						Actions.Add(actionItem);
						// Hooks the action's Delete button to this list so the action can remove
						// itself.
						actionItem.DeleteItem += o => RemoveItem(nameof(Actions), actionItem);
						this.SettingChanged?.Invoke(this, EventArgs.Empty);
					}
					break;
				default:
					Tracing.ErrorTrace($"AlertDetailConfig.{MethodBase.GetCurrentMethod().Name}(), Error: No property named '{propertyName}' to add item to.");
					break;
			}
		}

		public void RemoveItem(string propertyName, object item)
		{
			switch (propertyName)
			{
				case nameof(Actions):
					if (item is AlertActionConfig actionItem)
					{
						// SettingChanged is raised even when the item was not in the list and
						// Remove returned false.
						Actions.Remove(actionItem);
						actionItem.DeleteItem -= o => RemoveItem(nameof(Actions), actionItem);
						this.SettingChanged?.Invoke(this, EventArgs.Empty);
					}
					break;
				default:
					Tracing.ErrorTrace($"AlertDetailConfig.{MethodBase.GetCurrentMethod().Name}(), Error: No property named '{propertyName}' to remove item from.");
					break;
			}
		}
		#endregion IConfigurableListHost
	}
}
