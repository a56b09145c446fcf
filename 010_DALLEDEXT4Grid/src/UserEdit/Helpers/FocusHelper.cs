using System;
using System.Drawing;
using System.Windows.Forms;
using System.Collections;
using System.Runtime.InteropServices;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.UserEdit.Helpers {
	/// <summary>
	/// Raises CloseEditor when the grid's form sees the application deactivate or a mouse press
	/// lands outside the editor. Only one editor is tracked at a time.
	/// </summary>
	internal class FocusHelper : NativeWindow {

		public event EventHandler? CloseEditor;

		[DllImport("user32", EntryPoint="keybd_event")]
		private static extern void keybd_event(byte bVk, byte bScan, int dwFlags, int dwExtraInfo);
		
		private const int WM_ACTIVATE = 6;
		private const int WM_ACTIVATEAPP = 28;
		private const int WM_NCACTIVATE = 134;
		private const int KEYEVENTF_KEYUP = 0x2;

		private ControlMessageFilter filter;

		public FocusHelper() {
			filter = new ControlMessageFilter();
			filter.CloseEditor += filter_CloseEditor;
		}

		/// <summary>
		/// Re-registering replaces the previous editor, and the old form handle is released first.
		/// If the form has no handle yet, only the click filter works and deactivation goes unseen.
		/// </summary>
		public void RegisterEditor(Control grid, Control editor) {
			ReleaseHandle();
			Form? parent = grid.FindForm();
			if (parent != null && parent.IsHandleCreated) {
				AssignHandle(parent.Handle);
			}
			filter.RegisterControl(editor);
			Application.RemoveMessageFilter(filter);
			Application.AddMessageFilter(filter);
		}

		public void DeregisterEditor() {
			ReleaseHandle();
			filter.DeregisterControl();
			Application.RemoveMessageFilter(filter);
		}

		/// <summary>
		/// A WM_ACTIVATEAPP with wParam 0 means another application is being activated, so the
		/// editor is closed.
		/// </summary>
		protected override void WndProc(ref Message m) {
			base.WndProc(ref m);
			if (m.Msg == WM_ACTIVATEAPP && (int)m.WParam == 0) {
				OnCloseEditor();
			}
		}

		protected virtual void OnCloseEditor() {
			if (CloseEditor != null) {
				CloseEditor.Invoke(this, new EventArgs());
			}
		}

		private void filter_CloseEditor(object? sender, EventArgs e) {
			OnCloseEditor();
		}

		internal class ControlMessageFilter : IMessageFilter {
			public ControlMessageFilter() { }

			public event EventHandler? CloseEditor;

			private const int WM_LBUTTONDOWN = 0x0201;
			private const int WM_NCLBUTTONDOWN = 0xA1;
			private const int WM_RBUTTONDOWN = 0x0204;
			private const int WM_NCRBUTTONDOWN = 0xA4;
			private const int WM_MBUTTONDOWN = 0x0207;
			private const int WM_NCMBUTTONDOWN = 0xA7;
			private Control? mEditor;

			public void RegisterControl(Control c) {
				mEditor = c;
			}
			
			public void DeregisterControl() {
				mEditor = null;
			}

			#region IMessageFilter Members

			/// <summary>
			/// Returning false only observes the message. It is still dispatched, so the click that
			/// closes the editor also takes effect where it landed.
			/// </summary>
			public bool PreFilterMessage(ref Message m) {
				if (mEditor != null) {
					switch (m.Msg) {
						case WM_NCLBUTTONDOWN: // mouse down outside control client area
						case WM_NCMBUTTONDOWN: // mouse down outside control client area
						case WM_NCRBUTTONDOWN: // mouse down outside control client area
						case WM_LBUTTONDOWN: // mouse down in control client area
						case WM_RBUTTONDOWN: // mouse down in control client area
						case WM_MBUTTONDOWN: // mouse down in control client area
							OnMouseDown();
							break;
						default: break;
					}
				}
				return false;
			}
			#endregion

			/// <summary>
			/// Cursor.Position is used rather than the message's lParam because client-area
			/// messages carry client coordinates and non-client ones carry screen coordinates. The
			/// cursor gives screen coordinates for both, matching RectangleToScreen.
			/// </summary>
			private void OnMouseDown() {
				Point posn = Cursor.Position;
				if (mEditor == null || mEditor.IsDisposed) return;
				Rectangle bounds = mEditor.RectangleToScreen(mEditor.ClientRectangle);
				// A combo drop-down can extend past the editor's bounds, so a click inside an open
				// list must not close the editor. ComboBoxEditor's rectangle counts only while it
				// is dropped down; IComboStyleEditor's is always checked.
				if (mEditor is ComboBoxEditor) {
					ComboBoxEditor cb = mEditor as ComboBoxEditor;
					if (cb.DroppedDown) {
						if (cb.DropDownRect.Contains(posn)) return;
					}
				}
				if (mEditor is IComboStyleEditor) {
					if ((mEditor as IComboStyleEditor).DropDownRect.Contains(posn)) return;
				}
				if (!bounds.Contains(posn) && CloseEditor != null) {
					CloseEditor.Invoke(this, new EventArgs());
				}
			}

			protected virtual void OnCloseEditor() {
				if (CloseEditor!=null) {
					CloseEditor.Invoke(this, new EventArgs());
				}
			}
		}
	}

}

namespace DALLEDEX.T4Grid.Util {
	/// <summary>
	/// Shows forms as non-modal popups that close on a click outside them or when the application
	/// loses activation. Open popups from all helpers form one static stack.
	/// </summary>
	public partial class PopupHelper : NativeWindow {
		public class PopupClosedEventArgs : EventArgs {
			private Form popup;
			public Form? Popup { 
				get { return popup; }
			}
			public PopupClosedEventArgs(Form popup) {
				this.popup = popup;
			}
		}

		public class PopupCancelEventArgs : EventArgs {
			private bool cancel;
			private Point location;
			private Form popup;

			public PopupCancelEventArgs(Form popup, Point location) {
				this.popup = popup;
				this.location = location;
				this.cancel = false;
			}
			public Form Popup { get { return popup; } }
			public Point CursorLocation { get { return location; } }
			public bool Cancel {
				get { return cancel; }
				set { cancel = value; }
			}
		}

		public delegate void PopupCancelEventHandler(object sender, PopupCancelEventArgs e);
		public delegate void PopupClosedEventHandler(object sender, PopupClosedEventArgs e);
		public event PopupClosedEventHandler? PopupClosed;
		public event PopupCancelEventHandler? PopupCancel;
		
		[DllImport("user32", EntryPoint="SendMessage", CharSet = CharSet.Auto)]
		private static extern int SendMessage(IntPtr handle, int msg, int wParam, IntPtr lParam);
		[DllImport("user32", EntryPoint="PostMessage", CharSet = CharSet.Auto)]
		private static extern int PostMessage(IntPtr handle, int msg, int wParam, IntPtr lParam);
		[DllImport("user32", EntryPoint="keybd_event")]
		private static extern void keybd_event(byte bVk, byte bScan, int dwFlags, int dwExtraInfo);

		private const int WM_ACTIVATE = 6;
		private const int WM_ACTIVATEAPP = 28;
		private const int WM_NCACTIVATE = 134;
		private const int KEYEVENTF_KEYUP = 0x2;

		private PopupWindowHelperMessageFilter filter;
		private Form? popup;
		private Form owner;
		private bool popupShowing;
		private bool skipClose;
		/// <summary>
		/// Shared by every helper in the process; only the top entry's filter is installed.
		/// </summary>
		private static Stack PopupStack = new Stack();
		private bool mTopmost;
		private bool mDisposeOnClose;

		private delegate void CAPHandler(Point pt);

		/// <summary>
		/// Test if Popup Helper is showing 
		/// </summary>
		/// <param name="popup">PopupHelper</param>
		/// <returns></returns>
		private static bool IsPopupShowing(PopupHelper popup) {
			foreach (var m in PopupStack) {
				if ((PopupHelper)m == popup) return true;
			}
			return false;
		}

		/// <summary>
		/// Set the current popup to be topmost
		/// </summary>
		/// <param name="hlpr">PopupHelper</param>
		private static void MakeTopmost(PopupHelper hlpr) {
			// The previous top loses its filter before the new helper is pushed and gains one, so
			// at most one filter from this stack is active.
			if (PopupStack.Count > 0) {
				(PopupStack.Peek() as PopupHelper)!.IsTopmost = false;
			}
			PopupStack.Push(hlpr);
			hlpr.IsTopmost = true;
		}

		/// <summary>
		/// Close all open popups - optionally exclusive of supplied helper.
		/// </summary>
		/// <param name="hlpr">PopupHelper - leave popups open above this helper, or nul to close all</param>
		private static void ClosePopups(PopupHelper? hlpr) {
			// Pops and closes from the top down to and including hlpr. With null, or an hlpr not
			// on the stack, everything is closed. After each pop the new top gets its filter back.
			while (PopupStack.Count > 0) {
				PopupHelper ph = PopupStack.Pop() as PopupHelper;
				ph.IsTopmost = false;
				ph.DoClosePopup();
				if (PopupStack.Count > 0) {
					(PopupStack.Peek() as PopupHelper).IsTopmost = true;
				}
				if (hlpr == ph) break;
			}
		}

		/// <summary>
		/// Close all popups above the specified point
		/// </summary>
		/// <param name="pt">Point at which to close popups</param>
		private static void CloseAtPostion(Point pt) {
			// Only the top popup is tested here. If the point lies outside it and outside any
			// combo drop-down it owns, closing is deferred through BeginInvoke, so it runs after
			// the mouse message has left the filter rather than from inside it.
			if (PopupStack.Count > 0) {
				PopupHelper ph = PopupStack.Peek() as PopupHelper;
				bool nocancel = !ph.popup!.Bounds.Contains(pt);
				if (nocancel && ph.popup is IComboStyleEditor) {
					if ((ph.popup as IComboStyleEditor)!.DropDownRect.Contains(pt)) {
						nocancel = false;
					}
				}
				if (nocancel) ph.popup.BeginInvoke(new CAPHandler(cap), pt);
			}
		}

		/// <summary>
		/// Closes popups one at a time from the top until one contains the point. Example: with
		/// stack A, B, C (C on top), a click inside A closes C, then B, and leaves A open. A click
		/// in none of them closes all three.
		/// </summary>
		private static void cap(Point pt) {
			while (PopupStack.Count > 0) {
				PopupHelper ph = PopupStack.Peek() as PopupHelper;
				if (ph.popup!.Bounds.Contains(pt)) break;
				ph.skipClose = true;
				ClosePopups(ph);
			}
		}

		public static event EventHandler<PopupClosedEventArgs>? PopupFormClosed;
		/// <summary>
		/// Shows the popup as owned, so it is disposed when closed.
		/// </summary>
		public static void ShowPopup(Form owner, Form popupform, Point location) {
			PopupHelper h = new PopupHelper(owner);
			h.PopupClosed += new PopupHelper.PopupClosedEventHandler((s, e) => {
				if (PopupFormClosed != null) PopupFormClosed.Invoke(s, e);
			});
			h.ShowPopup(popupform, location, true);
		}

		public static void ShowPopup(Form owner, Form popupform, Point location, EventHandler<PopupClosedEventArgs> closehandler) {
			PopupHelper h = new PopupHelper(owner);
			h.PopupClosed += new PopupClosedEventHandler((s, e) => closehandler.Invoke(s, e));
			h.ShowPopup(popupform, location, true);
		}

		private string mLabel = string.Empty;

		/// <summary>
		/// If the owner has no handle yet, attachment waits for HandleCreated. HandleDestroyed
		/// releases the handle so it is never kept past the owner's.
		/// </summary>
		public PopupHelper(Form ownerform) {
			if (ownerform.IsHandleCreated) {
				AssignHandle(ownerform.Handle);
			} else {
				ownerform.HandleCreated += new EventHandler(ownerform_HandleCreated);
			}
			ownerform.HandleDestroyed += new EventHandler(ownerform_HandleDestroyed);
			owner = ownerform;
			filter = new PopupWindowHelperMessageFilter(this);
			filter.PopupCancel += new PopupCancelEventHandler(popup_Cancel);
		}

		public string Label {
			get { return mLabel; }
			set { mLabel = value; }
		}
		/// <summary>
		/// Popup Form
		/// </summary>
		public Form? PopupForm {
			get {
				if (!popupShowing) return null;
				return popup;
			}
		}
		/// <summary>
		/// Popup is currently showing
		/// </summary>
		public bool PopupShowing { get { return popupShowing; } }

		/// <summary>
		/// Indicates that the popup is the topmost window used in the active Application message pump
		/// </summary>
		private bool IsTopmost {
			get { return mTopmost; }
			set {
				// activates or deactivates the message filter
				if (value && !mTopmost) {
					Application.AddMessageFilter(filter);
					mTopmost = value;
					return;
				}
				if (!value && mTopmost) {
					Application.RemoveMessageFilter(filter);
					mTopmost = value;
				}
			}
		}

		/// <summary>
		/// Display a popup form. 
		/// </summary>
		/// <param name="popup">Form to show, should not be a child of another control - it will become a popup</param>
		/// <param name="location">Location to show popup, will be positioned within the desktop</param>
		/// <param name="owned">Popup is owned by this process and will be diposed on close</param>
		public void ShowPopup(Form popup, Point location, bool owned) {
			mDisposeOnClose = owned;
			ShowPopup(popup, location);
		}


		/// <summary>
		/// Display a popup form. 
		/// </summary>
		/// <param name="popup">Form to show, must not be a child of another control and must not be displayed elswhere, doing so can have catastrophic effect on the windows message pump - in practise will result in odd behaviour, serious locks or worse</param>
		/// <param name="location">Location to show popup, will be positioned within the desktop</param>
		/// <remarks>
		/// <para>
		/// This function should be equivelent to calling Form.ShowDialog(<paramref name="owner"/>) yet does so without entering a modal state.
		/// </para>
		/// <para>
		/// It is possible to have multiple popups open at one time. All popus will be closed when the user clicks outside the popups or otherwise uses the Application shortcut keys (alt-f4 etc)
		/// </para>
		/// <para>
		/// Opening two popups simultaneously for the same <see cref="T:PopupHelper"/> will have no effect, also the helper which opens a popup will not close until all popups have been closed 
		/// </para>
		/// </remarks>
		public void ShowPopup(Form? popup, Point location) {
			if (popup == null || popup.IsDisposed) {
				Tracing.ErrorTrace("PopupHelper.ShowPopup(), Popup is null or disposed.");
				return;
			}
			// A helper is on the stack at most once, so a second call while its popup is open does
			// nothing.
			if (IsPopupShowing(this)) {
				Tracing.Trace("PopupHelper.ShowPopup(), Popup is already open.");
				return;
			}
			this.popup = popup;
			try {
				// The filter is installed before Show, so clicks are watched from the moment the
				// popup appears.
				MakeTopmost(this);
				popup.StartPosition = FormStartPosition.Manual;
				popup.Location = location;
				owner.AddOwnedForm(popup);
				// Closing the form any other way still unwinds the stack through ClosePopup.
				popup.Closed += new EventHandler(popup_Closed);
				popupShowing = true;
				popup.Show();
				popup.Activate();
				// Synthesized key presses after activation: one key is tapped, then a second key
				// is held while the first is tapped again, then the second is released. Each
				// key-down has a matching key-up, so no key is left held.
				try {
					keybd_event(0x9, 0, 0, 0);
					keybd_event(0x9, 0, KEYEVENTF_KEYUP, 0);
					keybd_event(0x10, 0, 0, 0);
					keybd_event(0x9, 0, 0, 0);
					keybd_event(0x9, 0, KEYEVENTF_KEYUP, 0);
					keybd_event(0x10, 0, KEYEVENTF_KEYUP, 0);
				} catch (EntryPointNotFoundException) {
					// No user32 keyboard input where Windows Forms runs without Windows (Mono): no keys.
				}
				// Set last; until then the filter ignores mouse presses.
				filter.Popup = popup;
			} catch (Exception e) {
				Tracing.ErrorTrace("PopupHelper.ShowPopup(), Error in method: {0}", e.ToString());
			}
		}

		private void popup_Closed(object? sender, EventArgs e) {
			ClosePopup();
		}

		protected override void WndProc(ref Message m) {
			base.WndProc(ref m);
			// Exceptions are traced rather than let out of the window procedure.
			try {
				if (mTopmost && popupShowing) {
					// While this helper's popup is on top, a request to draw the owner's caption
					// inactive is answered with wParam 1, so the owner keeps looking active while
					// focus is in the popup.
					if (m.Msg == WM_NCACTIVATE) {
						if ((int)m.WParam == 0) SendMessage(Handle, WM_NCACTIVATE, 1, IntPtr.Zero);
						return;
					}
					if (m.Msg == WM_ACTIVATEAPP) {
						// When another application is activated, every popup is closed and the
						// caption is then posted back to inactive. The stack is empty by then, so
						// the check above no longer intercepts it.
						if ((int)m.WParam == 0) {
							ClosePopups(null);
							PostMessage(Handle, WM_NCACTIVATE, 0, IntPtr.Zero);
						}
					}
				}
			} catch (Exception e) {
				Tracing.ErrorTrace("PopupHelper.WndProc(), Exception in WndProc: {0}", e.ToString());
			}
		}

		public void ClosePopup() {
			ClosePopups(this);
		}

		private void DoClosePopup() {
			try {
				if (popupShowing) {
					// Subscribers are notified while PopupForm still returns the form.
					OnPopupClosed(new PopupClosedEventArgs(popup));
					skipClose = false;
					try {
						owner.RemoveOwnedForm(popup);
					} catch (Exception e) {
						Tracing.ErrorTrace("PopupHelper.DoClosePopup(), Error removing popup from owner form: {0}", e.ToString());
					}
					// Cleared, and the Closed handler removed, before Close, so closing the form
					// does not re-enter ClosePopups. The removal matches because delegates compare
					// by target and method.
					popupShowing = false;
					popup.Closed -= new EventHandler(popup_Closed);
					// Each step is guarded on its own, so one failure does not skip the rest of
					// the teardown.
					try {
						popup.Close();
					} catch (Exception e) {
						Tracing.ErrorTrace("PopupHelper.DoClosePopup(), Error closing popup form: {0}", e.ToString());
					}
					try {
						owner.Activate();
					} catch (Exception e) {
						Tracing.ErrorTrace("PopupHelper.DoClosePopup(), Error activating owner: {0}", e.ToString());
					}
					filter.Popup = null;
					// Only popups shown as owned are disposed; others stay usable by the caller.
					if (mDisposeOnClose) popup.Dispose();
					popup = null;
				}
			} catch (Exception e) {
				Tracing.ErrorTrace("PopupHelper.DoClosePopup(), Unhandled error in method: {0}", e.ToString());
			}
		}

		protected virtual void OnPopupClosed(PopupClosedEventArgs e) {
			if (PopupClosed != null) {
				try {
					PopupClosed.Invoke(this, e);
				} catch (Exception ex) {
					Tracing.ErrorTrace("PopupHelper.OnPopupClosed(), Client event handler raised exception: {0}", ex.ToString());
				}
			}
		}

		private void popup_Cancel(object sender, PopupCancelEventArgs e) {
			OnPopupCancel(e);
		}

		protected virtual void OnPopupCancel(PopupCancelEventArgs e) {
			if (PopupCancel != null) {
				try {
					PopupCancel.Invoke(this, e);
				} catch (Exception ex) {
					Tracing.ErrorTrace("PopupHelper.OnPopupCancel(), Client event handler raised exception: {0}", ex.ToString());
				}
				if (!e.Cancel) skipClose = true;
			}
		}

		private void ownerform_HandleCreated(object? sender, EventArgs e) {
			AssignHandle(owner.Handle);
		}

		private void ownerform_HandleDestroyed(object? sender, EventArgs e) {
			if (Handle != IntPtr.Zero) ReleaseHandle();
		}

		internal class PopupWindowHelperMessageFilter : IMessageFilter {
			private const int WM_LBUTTONDOWN = 0x0201;
			private const int WM_NCLBUTTONDOWN = 0xA1;
			private const int WM_RBUTTONDOWN = 0x0204;
			private const int WM_NCRBUTTONDOWN = 0xA4;
			private const int WM_MBUTTONDOWN = 0x0207;
			private const int WM_NCMBUTTONDOWN = 0xA7;
			private Form? popup;
			private PopupHelper owner;

			public event PopupCancelEventHandler? PopupCancel;

			public PopupWindowHelperMessageFilter(PopupHelper owner) {
				this.owner = owner;
			}

			public Form? Popup {
				get { return popup; }
				set { popup = value; }
			}

			#region IMessageFilter Members

			public bool PreFilterMessage(ref Message m) {
				if (popup != null) {
					switch (m.Msg) {
						case WM_NCLBUTTONDOWN: // mouse down outside control client area
						case WM_NCMBUTTONDOWN: // mouse down outside control client area
						case WM_NCRBUTTONDOWN: // mouse down outside control client area
						case WM_LBUTTONDOWN: // mouse down in control client area
						case WM_RBUTTONDOWN: // mouse down in control client area
						case WM_MBUTTONDOWN: // mouse down in control client area
							OnMouseDown();
							break;
						default: break;
					}
				}
				return false;
			}
			#endregion

			private void OnMouseDown() {
				CloseAtPostion(Cursor.Position);
			}

			protected virtual bool OnCancelPopup(PopupCancelEventArgs e) {
				if (PopupCancel != null) PopupCancel.Invoke(this, e);
				if (!e.Cancel) {
					ClosePopups(owner);
					popup = null;
					return true;
				}
				return false;
			}
		}
	}
}
