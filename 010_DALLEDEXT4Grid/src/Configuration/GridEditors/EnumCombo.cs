/*
 * A combo box editor registered for System.Enum whose items are EnumValue objects, shown by Text
 * and identified by Value. Setting a value selects the matching item, and reading returns the
 * selected item's Value, or null when nothing is selected.
 */
using System;
using System.Windows.Forms;
using System.Reflection;

using DALLEDEX.T4Grid.UserEdit;


namespace DALLEDEX.T4Grid.Configuration.GridEditors
{	
	/// <summary>
	/// Summary description for EnumCombo.
	/// </summary>
    [GridEditor(typeof(System.Enum))]
	public class EnumCombo : DALLEDEX.T4Grid.UserEdit.Editors.ComboBoxEditor, IGridEditor, IInitializable
	{
        Type mEnumType = null;		

		/// <summary>
		/// Up to 20 entries show in the open list before it scrolls.
		/// </summary>
		public EnumCombo()
		{
            this.DisplayMember = "Text"; 
            this.ValueMember = "Value";

            this.MaxDropDownItems = 20;
		}


        public Type EnumType
        {
            get { return this.mEnumType; }
            set {this.mEnumType = value; }
        }

        #region IEditor Members
        Control IGridEditor.Control
        {
            get { return this; }
        }

        /// <summary>
        /// Items are compared with val.Equals, so val must not be null while the list has items,
        /// and each item must be an EnumValue or the loop's cast throws. With no match, the current
        /// selection is left as it was.
        /// </summary>
        public override void SetEditorValue(object val)
        {            
            foreach(EnumValue ev in this.Items)
            {                
                if (val.Equals(ev.Value))
                {
                    this.SelectedIndex = this.Items.IndexOf(ev);
                    return;
                }
            }
            
        }

        object IGridEditor.GetEditorValue()
        {
            EnumValue ev = this.SelectedItem as EnumValue;

            if (ev != null)
            {
                return ev.Value;
            }

            return null;           
        }
        #endregion	
        #region IInitializable Members

        public Action<ConfigParameter, MemberInfo> InitializeEditor { get; set; }

        #endregion
    }//eoc    
}
