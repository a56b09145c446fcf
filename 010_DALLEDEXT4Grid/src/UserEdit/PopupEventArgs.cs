using System;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit
{
	/// <summary>
	/// Event arguments passed for events that indicate a popup window (which is to be shown)
	/// is about to be shown.
	/// </summary>
	public class PopupEventArgs : EventArgs
	{
		/// <summary>
		/// The <see cref="Form"/> that will be displayed.
		/// </summary>
		private Form mPopupForm;

		/// <summary>
		/// Constructor to use.
		/// </summary>
		/// <param name="popupform"></param>
		public PopupEventArgs(Form popupform)
		{
			// The form is stored as given, possibly null.
			mPopupForm = popupform;
		}
		
		/// <summary>
		/// The <see cref="Form"/> to be displayed as a popup.
		/// </summary>
		public Form PopupForm
		{
			get {
				return mPopupForm;
			}
		}
		
	} // End of PopupEventArgs class
} // End of name space...
