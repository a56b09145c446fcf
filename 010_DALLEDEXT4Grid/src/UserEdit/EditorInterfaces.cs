using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Grid.UserEdit
{
    /// <summary>
    /// An in-cell editor: the control the grid places over the cell, and its value.
    /// </summary>
    public interface IGridEditor
    {
        Control Control { get; }
        object GetEditorValue();
        void SetEditorValue(object val);
    }

    /// <summary>
    /// Events an editor raises: its value changed, the edit is to be committed or cancelled.
    /// </summary>
    public interface IGridEditorEvents
    {
        event EventHandler EditorValueChanged;
        event EventHandler CommitEditor;
        event EventHandler CancelEditor;
    }

    public delegate void PopupEventHandler(object sender, PopupEventArgs e);

    /// <summary>
    /// An editor that shows a popup form; the grid (or the editor) shows it when ShowPopup is raised.
    /// </summary>
    public interface IPopupEditor
    {
        event PopupEventHandler ShowPopup;
        event EventHandler PopupClosed;
        void OpenPopup();
        void ClosePopup();
    }

    /// <summary>
    /// An editor or form whose drop-down area the host must leave free.
    /// </summary>
    public interface IComboStyleEditor
    {
        Rectangle DropDownRect { get; }
    }

    /// <summary>
    /// An editor that the configuration grid initialises for the parameter it edits.
    /// </summary>
    public interface IInitializable
    {
        Action<ConfigParameter, MemberInfo> InitializeEditor { get; set; }
    }

    /// <summary>
    /// An editor that draws its value into a grid cell itself.
    /// </summary>
    public interface IContentRenderer
    {
        void DrawCellContents(CustomDrawGridCellEventArgs e);
    }

    public delegate void ColorMapEventHandler(object sender, Editors.ColorMapEventArgs e);

    /// <summary>
    /// A colour map control shown by the legacy colour editor's popup.
    /// </summary>
    public interface IColorMap
    {
        Control Control { get; }
        Color OriginalColor { get; set; }
        Color SelectedColor { get; }
        Size MapSize { get; }
        event ColorMapEventHandler ColorMapClick;
        event ColorMapEventHandler ColorMapHover;
    }
}

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    /// <summary>
    /// How a popup editor form was closed.
    /// </summary>
    public enum PopupResult
    {
        Cancel = 0,
        Accepted = 1,
        /// <summary>Closed without changing the value (nothing to apply).</summary>
        NoChanges = 2,
    }

    /// <summary>
    /// A popup form of a popup editor: takes the value, gives back the edited value and how it closed.
    /// </summary>
    public interface IPopupEditorForm
    {
        object GetValue();
        void SetValue(object val);
        PopupResult PopupResult { get; }
        event EventHandler ValueUpdated;
        bool ContainsExPoint(Point pt);
    }
}

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    /// <summary>
    /// A numeric editor whose range, step and decimals the configuration grid sets.
    /// </summary>
    public interface INumericEditor
    {
        Types.Range<decimal> ValueRange { get; set; }
        decimal Increment { get; set; }
        int DisplayDecimals { get; set; }
    }
}
