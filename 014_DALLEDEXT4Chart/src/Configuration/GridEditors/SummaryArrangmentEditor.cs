/*
 * Supplies two grid editors: one that opens a summary-arrangement pop-up form, and a fixed-list
 * Yes/No drop-down that converts between a boolean cell value and its selected item.
 */
using System.Windows.Forms;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Chart.Configuration.GridEditors
{
	/// <summary>
	/// Grid editor that opens a pop-up form for arranging summaries.
	/// </summary>
	public class SummaryArrangmentEditor : PopupEditor, IGridEditor
	{
		public SummaryArrangmentEditor()
		{
		}
		override protected Form OnCreatePopupForm()
		{
			SummaryArrangmentPopupForm frm = new SummaryArrangmentPopupForm();
			return frm;
		}
		
	}
	
	internal class YesNoCombo : ComboBoxEditor, IGridEditor
	{
		public YesNoCombo()
		{
			this.DropDownStyle = ComboBoxStyle.DropDownList;
			this.Items.Add("Yes");
			this.Items.Add("No");
		}
	
		#region IGridEditor Members

		Control IGridEditor.Control
		{
			get { return this; }
		}

		void IGridEditor.SetEditorValue(object val)
		{
			// Only a boxed true selects Yes; false, null or any non-bool value selects No.
			if(val is bool && (bool)val)
			{
				this.SelectedIndex = 0;
			}
			else
			{
				this.SelectedIndex = 1;
			}
		}

		object IGridEditor.GetEditorValue()
		{
			// Returns true only when Yes is selected; No or no selection gives false.
			return this.SelectedIndex == 0;
		}

		#endregion
		
	}
}
