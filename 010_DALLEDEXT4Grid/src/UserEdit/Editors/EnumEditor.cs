/*
 * A combo-box editor that lists the members of enum type T as the EnumValue entries from
 * ConfigUtil.GetEnumValues. Each entry shows its Text, and its Value is the edited value.
 */
using System;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	public class EnumEditor<T> : ComboBoxEditor, IGridEditor
	{
		public EnumEditor() : base()
		{
			this.DisplayMember = "Text";
			this.ValueMember = "Value";
			this.MaxDropDownItems = 20;

			DALLEDEX.T4Grid.Configuration.EnumValue[] content = ConfigUtil.GetEnumValues(typeof(T), ConfigContext.Default);

			// load up!
			Items.Clear();
			Items.AddRange(content);
		}

		#region IGridEditor Members

		Control IGridEditor.Control
		{
			get
			{
				return this;
			}
		}

		public override void SetEditorValue(object val)
		{
			foreach( DALLEDEX.T4Grid.Configuration.EnumValue item in this.Items)
			{
				// Selects the first item whose Value equals val; if none matches, the selection
				// stays as it was.
				if (val.Equals(item.Value) == true)
				{
					this.SelectedIndex = this.Items.IndexOf(item);
					return;
				}
			}
		}

		object IGridEditor.GetEditorValue()
		{
			DALLEDEX.T4Grid.Configuration.EnumValue ei = this.SelectedItem as DALLEDEX.T4Grid.Configuration.EnumValue;
			// With nothing selected, the edited value is null.
			if (ei != null)
			{
				return ei.Value;
			}
			return null;
		}

		#endregion
	}
}
