/*
 * A popup editor for enum values that opens a FlagsEnumEditorPopupForm and, for an enum value,
 * shows ConfigUtil.GetEnumValueDescription's text instead of the default display text.
 */
using System;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;


namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    /// <summary>
    /// Summary description for FlagsEnumEditor.
    /// </summary>
    [GridEditor(typeof(Enum))]

    public class FlagsEnumEditor : PopupEditor
    {
     

        protected override Form OnCreatePopupForm()
        {
            return new FlagsEnumEditorPopupForm();
        }

        protected override string OnCustomDisplayText(object editorValue, string displayText)
        {
            // Null or non-enum values keep the default display text.
            if (editorValue != null && editorValue.GetType().IsEnum)
            {
                return ConfigUtil.GetEnumValueDescription(editorValue, null);
            }

            return displayText;
        }

		public FlagsEnumEditor()
		{
		}
	}//eoc
}
