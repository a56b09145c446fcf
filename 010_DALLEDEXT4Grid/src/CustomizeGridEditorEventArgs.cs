using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Event arguments for CustomizeGridEditor events.
	/// </summary>
	public class CustomizeGridEditorEventArgs : System.EventArgs
	{
		/// <summary>
		/// Contains the current editor being used by the grid.
		/// </summary>
		public readonly IGridEditor Editor;
		
		/// <summary>
		/// The editor is exposed read-only, so handlers adjust the existing editor rather than
		/// swapping it out.
		/// </summary>
		internal CustomizeGridEditorEventArgs(IGridEditor editor)
		{
			Editor = editor;
		}
	}
}
