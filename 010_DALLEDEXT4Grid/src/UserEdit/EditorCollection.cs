using System;
using System.Collections;
using DALLEDEX.T4Grid.StackedGrid;

namespace DALLEDEX.T4Grid.UserEdit
{
	/// <summary>
	/// Stores a set of <see cref="IGridEditor"/> object added as a named 
	/// IGridEditor or a column mapped <see cref="IGridEditor"/> of a T4Grid.
	/// </summary>
	/// <remarks>
	/// This is an internal facility that allows a T4Grid to keep track of all 
	/// the editors that it manages regardless of whether they are named editors
	/// or column mapped editors.
	/// </remarks>
	internal class EditorCollection
	{
		/// <summary>
		/// Stores the <see cref="IGridEditor"/> added via <see cref="AddEditor(string,IGridEditor)"/>,
		/// which is mapped by the name passed to the Add.
		/// </summary>
		private Hashtable	mNamedEditors = new Hashtable();

		/// <summary>
		/// Stores the <see cref="IGridEditor"/> that are added via 
		/// <see cref="AddEditor(GridColumn,IGridEditor)"/> and 
		/// <see cref="AddEditor(StackedGridColumn, IGridEditor)"/> which store the 
		/// editors in a hashtable mapped by the <b>ColumnID</b> of the 
		/// <see cref="GridColumn"/> and <b>Name</b> of the 
		/// <see cref="StackedGridColumn"/> respectively.
		/// </summary>
		private Hashtable	mColumnEditors = new Hashtable();
	
		/// <summary>
		/// parameterless Constructor that creates a new default editor 
		/// collection.
		/// </summary>
		public EditorCollection()
		{
		}
		
		/// <summary>
		/// Indicates whether a specified <see cref="IGridEditor"/> is contained 
		/// by this <see cref="EditorCollection"/>.
		/// </summary>
		/// <param name="editor">The <see cref="IGridEditor"/> to look for.</param>
		/// <returns>
		/// True if the <see cref="IGridEditor"/> is found in this <see cref="EditorCollection"/>,
		/// otherwise false.
		/// </returns>
		public bool Contains(IGridEditor editor)
		{
			// Searching values is linear in the number of editors stored.
			return mNamedEditors.ContainsValue(editor) || mColumnEditors.ContainsValue(editor);
		}

		/// <summary>
		/// Removes all <see cref="IGridEditor"/> contained by this 
		/// <see cref="EditorCollection"/>.
		/// </summary>
		public void Clear()
		{
			mNamedEditors.Clear();
			mColumnEditors.Clear();
		}
		
		#region AddEditor Method
		
		/// <summary>
		/// Adds the specified <see cref="GridColumn"/> used with a 
		/// <see cref="IGridEditor"/> and stores it mapped by the 
		/// <see cref="GridColumn.ColumnID"/>. Previously added editors for the
		/// same <paramref name="col"/> are replaced by the new.
		/// </summary>
		/// <param name="col">The <see cref="GridColumn"/> used with the 
		/// <b>editor</b>.</param>
		/// <param name="editor">The <see cref="IGridEditor"/>.</param>
		public void AddEditor(GridColumn col, IGridEditor editor)
		{
			// Column editors are keyed by ColumnID; stacked columns share this table keyed by
			// Name, so equal keys from both kinds overwrite each other.
			if (mColumnEditors.ContainsKey(col.ColumnID)) {
				mColumnEditors.Remove(col.ColumnID);
			}
			// Passing a null editor removes any existing mapping and adds nothing.
			if (editor != null) {
				mColumnEditors.Add(col.ColumnID, editor);
			}
		}

		/// <summary>
		/// Adds the specified <see cref="StackedGridColumn"/> used with a 
		/// <see cref="IGridEditor"/> and stores it mapped by the 
		/// <see cref="StackedGridColumn.Name"/>. Previously added editors for the
		/// same <paramref name="col"/> are replaced by the new.
		/// </summary>
		/// <param name="col">The <see cref="StackedGridColumn"/> used with the 
		/// <b>editor</b>.</param>
		/// <param name="editor">The <see cref="IGridEditor"/>.</param>
		public void AddEditor(StackedGridColumn col, IGridEditor editor)
		{
			if (mColumnEditors.ContainsKey(col.Name)) {
				mColumnEditors.Remove(col.Name);
			}
			if (editor != null) {
				mColumnEditors.Add(col.Name, editor);
			}
		}
		
		/// <summary>
		/// Adds the specified editor name that may used with a 
		/// <see cref="IGridEditor"/> and stores it mapped by the specified 
		/// name. Previously added editors for the same <paramref name="name"/> are 
		/// replaced by the new. This method would be used for example with 
		/// <see cref="CheckEditor"/> and <see cref="RadioSetEditor"/>, which are
		/// used by multiple cells independent of the <see cref="GridColumn"/>.
		/// </summary>
		/// <param name="name">The name used to identify the <b>editor</b>.</param>
		/// <param name="editor">The <see cref="IGridEditor"/>.</param>
		public void AddEditor(string name, IGridEditor editor)
		{
			// Named editors have their own table, so a name may match a column key without
			// conflict.
			if (mNamedEditors.ContainsKey(name)) {
				mNamedEditors.Remove(name);
			}
			if (editor != null) {
				mNamedEditors.Add(name, editor);
			}
		}
		#endregion

		#region RemoveEditor Method

		/// <summary>
		/// Removes a <see cref="IGridEditor"/> added using a <see cref="GridColumn"/>
		/// that maps to an editor via <see cref="GridColumn.ColumnID"/>.
		/// </summary>
		/// <param name="col">The <see cref="GridColumn"/> for which a mapped 
		/// <see cref="IGridEditor"/> is to be removed.</param>
		public void RemoveEditor(GridColumn col)
		{
			if (mColumnEditors.ContainsKey(col.ColumnID)) {
				mColumnEditors.Remove(col.ColumnID);
			}
		}
		
		/// <summary>
		/// Removes a <see cref="IGridEditor"/> added using a <see cref="StackedGridColumn"/>
		/// that maps to an editor via <see cref="StackedGridColumn.Name"/>.
		/// </summary>
		/// <param name="col">The <see cref="StackedGridColumn"/> for which a mapped 
		/// <see cref="IGridEditor"/> is to be removed.</param>
		public void RemoveEditor(StackedGridColumn col)
		{
			if (mColumnEditors.ContainsKey(col.Name)) {
				mColumnEditors.Remove(col.Name);
			}
		}
		
		/// <summary>
		/// Removes a <see cref="IGridEditor"/> added by a specific name using 
		/// <see cref="AddEditor(string,IGridEditor)"/>.
		/// </summary>
		/// <param name="name">The <see cref="IGridEditor"/> name for which a 
		/// mapped <see cref="IGridEditor"/> is to be removed.</param>
		public void RemoveEditor(string name)
		{
			if (mNamedEditors.ContainsKey(name)) {
				mNamedEditors.Remove(name);
			}
		}
		#endregion
		
		#region GetEditor Method
		
		/// <summary>
		/// Returns the <see cref="IGridEditor"/> that was previously via 
		/// <see cref="AddEditor(GridColumn,IGridEditor)"/> and that is mapped 
		/// via the name of the <b>col</b>.
		/// </summary>
		/// <param name="col">The <see cref="GridColumn"/> for which to return
		/// the mapped <see cref="IGridEditor"/>.</param>
		public IGridEditor GetEditor(GridColumn col)
		{
			if (mColumnEditors.ContainsKey(col.ColumnID)) {
				return mColumnEditors[col.ColumnID] as IGridEditor;
			}
			return null;
		}

		/// <summary>
		/// Returns the <see cref="IGridEditor"/> that was previously via 
		/// <see cref="AddEditor(StackedGridColumn,IGridEditor)"/> and that is mapped 
		/// via the name of the <b>col</b>.
		/// </summary>
		/// <param name="col">The <see cref="StackedGridColumn"/> for which to return
		/// the mapped <see cref="IGridEditor"/>.</param>
		public IGridEditor GetEditor(StackedGridColumn col)
		{
			if (mColumnEditors.ContainsKey(col.Name)) {
				return mColumnEditors[col.Name] as IGridEditor;
			}
			return null;
		}
		
		/// <summary>
		/// Returns the <see cref="IGridEditor"/> that was previously via 
		/// <see cref="AddEditor(string,IGridEditor)"/> and that is mapped 
		/// via the same <b>name</b>.
		/// </summary>
		/// <param name="name">The name for which to return the mapped 
		/// <see cref="IGridEditor"/>.</param>
		/// <returns>The <see cref="IGridEditor"/> that is mapped via the same 
		/// name, otherwise null.</returns>
		public IGridEditor GetEditor(string name)
		{
			if (mNamedEditors.ContainsKey(name)) {
				return mNamedEditors[name] as IGridEditor;
			}
			return null;
		}
		#endregion

		/// <summary>
		/// Returns an array of <see cref="IGridEditor"/> of all the editors 
		/// stored as named editors and column editors. If an editor is mapped 
		/// under more than one name it is only includes once in the returned 
		/// array.
		/// </summary>
		/// <returns>An array of <see cref="IGridEditor"/>.</returns>
		public IGridEditor[] GetAllEditors()
		{
			// One editor mapped under several keys appears once; named editors come before column
			// editors in the result.
			ArrayList editors = new ArrayList();
			IGridEditor editor;
			foreach (object edRef in mNamedEditors.Values) {
				editor = edRef as IGridEditor;
				if (editor != null) {
					if (editors.Contains(editor) == false) {
						editors.Add(editor);
					}
				}
			}	
			foreach (object edRef in mColumnEditors.Values) {
				editor = edRef as IGridEditor;
				if (editor != null) {
					if (editors.Contains(editor) == false) {
						editors.Add(editor);
					}
				}
			}	
			return (IGridEditor[])editors.ToArray(typeof(IGridEditor));	
		}
		
	} // End of class EditorCollection
} // End of name space...
