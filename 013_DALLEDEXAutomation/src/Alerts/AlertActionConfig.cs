/*
 * Holds the settings of one alert action for a property grid and for JSON. The chosen Action
 * decides which of the email, country code and phone number fields are shown (FilterProperty) and
 * written (the ShouldSerialize methods), and the two sets of rules match. Two grid buttons are
 * built in the constructor. Delete raises DeleteItem so that whoever owns the list can remove this
 * item. The copy constructor can also hide the Test button.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using DALLEDEX.Automation.TaskDef.Actions;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// With opt-in serialization only members marked JsonProperty are written, so the buttons, the
	/// event and the object id never reach the JSON.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	[Configurable("Alert Settings")]
	public class AlertActionConfig : IConfigurable
	{
		#region event
		/// <summary>
		/// Raised with this instance when the Delete button is pressed. If no handler is attached,
		/// pressing Delete does nothing.
		/// </summary>
		public delegate void DeleteItemEventHandler(AlertActionConfig item);
		public event DeleteItemEventHandler DeleteItem;
		#endregion event

		#region private data
		readonly ButtonValue mTestActionButtonValue;
		readonly ButtonValue mDeleteActionButtonValue;
		/// <summary>
		/// When true, FilterProperty hides TestAction. Only the copy constructor sets it.
		/// </summary>
		bool mbNoTest = false;
		#endregion private data
		public AlertActionConfig()
		{
			mTestActionButtonValue = new ButtonValue("Test", OnTestAction);
			// The lambda reads DeleteItem when the button is pressed, so it also sees handlers
			// attached after construction.
			mDeleteActionButtonValue = new ButtonValue("Delete", () => DeleteItem?.Invoke(this));
		}

		/// <summary>
		/// Chains to this() so the copy gets its own buttons and not the source's. It copies the
		/// four data values only: DeleteItem handlers are not carried over, and the copy gets a new
		/// ObjectId.
		/// </summary>
		public AlertActionConfig(AlertActionConfig poCopyFrom, bool pbNoTest) : this()
		{
			Action = poCopyFrom.Action;
			EmailAddress = poCopyFrom.EmailAddress;
			CountryCode = poCopyFrom.CountryCode;
			PhoneNumber = poCopyFrom.PhoneNumber;
			mbNoTest = pbNoTest;
		}

		#region public data properties
		/// <summary>
		/// Type of action to execute.
		/// </summary>
		[PropertyConfig("Action",
			"<h4>Action</h4>" +
			"<hr>" +
			"Action to take when the alert triggers." +
			"</p>",
			CustomGroup = "Trigger Action"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public ActionType Action { get; set; } = ActionType.EmailAlert;

		/// <summary>
		/// Email address to send an email to.
		/// </summary>
		[DefaultValue("")]
		[PropertyConfig("Email Address",
			"<h4>Email Address</h4>" +
			"<hr>" +
			"Email address to send alert to." +
			"</p>",
			CustomGroup = "Trigger Action"
		)]
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public string EmailAddress { get; set; } =  "";

		/// <summary>
		/// Code of the country where the phone number is from.
		/// </summary>
		[PropertyConfig("Country Code",
			"<h4>Country Code</h4>" +
			"<hr>" +
			"Country of origin for the SMS phone number." +
			"</p>",
			CustomGroup = "Trigger Action"
		)]
		[JsonConverter(typeof(StringEnumConverter))]
		[JsonProperty()]
		public ISOCountryCode CountryCode { get; set; } = ISOCountryCode.NotSet;

		/// <summary>
		/// Phone number to send a text message to.
		/// </summary>
		[DefaultValue("")]
		[PropertyConfig("Phone Number",
			"<h4>Phone Number</h4>" +
			"<hr>" +
			"Phone number to send the text message to." +
			"</p>",
			CustomGroup = "Trigger Action"
		)]
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public string PhoneNumber { get; set; } = "";

		#region buttons
		[PropertyConfig("Test Action",
			"<h4>Test Action</h4>" +
			"<hr>" +
			"Execute the action to ensure it works.</p>",
			Restorable = false,
			CustomGroup = "Trigger Action"
			)
		]
		public ButtonValue TestAction => mTestActionButtonValue;

		[PropertyConfig("Delete Action",
			"<h4>Delete Action</h4>" +
			"<hr>" +
			"Delete this action.</p>",
			Restorable = false,
			CustomGroup = "Delete"
		)
		]
		public ButtonValue DeleteAction => mDeleteActionButtonValue;

		#endregion buttons
		#endregion public data properties
		#region public serialize methods
		// special serialization of the properties
		public bool ShouldSerializeEmailAddress() => Action == ActionType.EmailAlert;
		/// <summary>
		/// CountryCode and PhoneNumber are written only for SMSAlert, and EmailAddress only for
		/// EmailAlert, so a Sound action writes none of the three.
		/// </summary>
		public bool ShouldSerializeCountryCode() => Action == ActionType.SMSAlert;
		public bool ShouldSerializePhoneNumber() => Action == ActionType.SMSAlert;
		#endregion public serialize methods
		#region private methods
		/// <summary>
		/// Test the action
		/// </summary>
		private void OnTestAction()
		{
			try
			{
				Tracing.ErrorTrace($"AlertActionConfig.{MethodBase.GetCurrentMethod().Name}(), NOT IMPLEMENTED");
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace($"AlertActionConfig.{MethodBase.GetCurrentMethod().Name}(), Error: {ex}");
			}
		}

		#endregion private methods
		#region ToString() override
		/// <summary>
		/// Gives the text shown for the action in a list. For example, EmailAlert with an empty
		/// address gives "Email: not configured", and a value outside the three known kinds gives
		/// "".
		/// </summary>
		public override string ToString()
		{
			switch (Action)
			{
				case ActionType.EmailAlert:
					return $"Email: { (string.IsNullOrEmpty(EmailAddress) ? "not configured" : EmailAddress) }";
				case ActionType.SMSAlert:
					return $"SMS: { (string.IsNullOrEmpty(PhoneNumber) ? "not configured" : PhoneNumber) }";
				case ActionType.Sound:
					return "Sound";
				default:
					return "";
			}
		}
		#endregion ToString() override
		#region IConfigurable Members
		/// <summary>
		/// A new GUID is made for each instance and is not serialized, so a deserialized or copied
		/// action gets a fresh id.
		/// </summary>
		string mConfigID = Guid.NewGuid().ToString();

		/// <summary>
		/// Property grid object name.
		/// </summary>
		public string ObjectName
		{
			get { return "Alert Action"; }
		}

		/// <summary>
		/// Unique object id
		/// </summary>
		public string ObjectId
		{
			get { return mConfigID; }
		}

		/// <summary>
		/// The configurables category.
		/// </summary>
		public string Category
		{
			get { return "Alerts"; }
		}

		/// <summary>
		/// Property grid call to see what property to filter out.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			// Returns true to hide a property, using the same rules as the ShouldSerialize
			// methods. For example, Action = SMSAlert hides EmailAddress and shows CountryCode and
			// PhoneNumber. Any name not checked here is never hidden.
			if (propertyname == nameof(EmailAddress))
			{
				if (Action != ActionType.EmailAlert)
					return true;
			}
			if (propertyname == nameof(CountryCode))
			{
				if (Action != ActionType.SMSAlert)
					return true;
			}
			if (propertyname == nameof(PhoneNumber))
			{
				if (Action != ActionType.SMSAlert)
					return true;
			}
			if (propertyname == nameof(TestAction))
			{
				if (mbNoTest)
					return true;
			}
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
	}
}
