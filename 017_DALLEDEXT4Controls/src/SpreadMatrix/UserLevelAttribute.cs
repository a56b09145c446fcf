using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	/// <summary>
	/// Define the User Level of a configuration property or component
	/// </summary>
	public class UserLevelAttribute : System.Attribute
	{
		public ConfigUserLevel UserLevel
		{
			get;
			private set;
		}

		public UserLevelAttribute(ConfigUserLevel lvl)
		{
			this.UserLevel = lvl;
		}
	}
}
