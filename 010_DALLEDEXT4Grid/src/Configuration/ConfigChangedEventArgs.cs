using System;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// EventArgs for a notification of a change to configuration data.
	/// </summary>
	#if CALROVAN
	internal
	#else
	public
	#endif
	class ConfigChangedEventArgs : EventArgs
	{
		/// <summary>
		/// Should any edit or drop-down editors be closed as a result of the currently ongoing configuration change?
		/// </summary>
		public bool CloseEditors { get; private set; }

		/// <summary>
		/// Construct the event arg.
		/// </summary>
		public ConfigChangedEventArgs()
		{
			this.CloseEditors = false;
		}

		/// <summary>
		/// Construct the event arg.
		/// </summary>
		/// <param name="closeEditors">True = close and editors.</param>
		public ConfigChangedEventArgs(bool closeEditors)
		{
			this.CloseEditors = closeEditors;
		}

		/// <summary>
		/// An empty ConfigChangedEventArgs.
		/// </summary>
		public static readonly ConfigChangedEventArgs Empty = new ConfigChangedEventArgs();
	}
}
