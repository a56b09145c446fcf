/*
 * Immutable event data that carries an object's name, ID, category and a screen point. The
 * constructor sets all four once, and read-only properties expose them.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart
{
	public class ConfigurationRequestEventArgs : System.EventArgs
	{
		private string mObjectName;
		private string mObjectID;
		private string mCategory;
		private System.Drawing.Point mLocation;

		/// <summary>
		/// Values are stored as given; no argument is checked for null.
		/// </summary>
		public ConfigurationRequestEventArgs(string objname, string objid, string category, System.Drawing.Point location)
		{
			mObjectName = objname;
			mObjectID = objid;
			mCategory = category;
			mLocation = location;
		}		

		public string ObjectName
		{
			get { return mObjectName; }
		}

		public string ObjectID
		{
			get { return mObjectID; }
		}

		public string Category
		{
			get { return mCategory; }
		}

		public System.Drawing.Point Location
		{
			get { return mLocation; }
		}
	}
}
