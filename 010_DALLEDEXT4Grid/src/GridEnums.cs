/*
 * Declares the value sets behind the grid's settings and states: asynchronous processing, best
 * fit, cell state, editing, focus, formatting, grid lines, group selection, printing, pruning,
 * scrolling, selection, sorting, style bits, text alignment and auto-scroll. Most of these enums
 * hold only a few distinct numbers, with many alias names bound to them, so comparing two values
 * treats an alias and its target as the same member. BestFitType, CellFlags, ColumnHeaderOptions
 * and StyleFlags are the ones marked [Flags] and meant to be combined with |. An enum field that
 * is never set holds 0, and in several of these enums 0 is not the member named Default.
 */
using System;

namespace DALLEDEX.T4Grid
{
    // Enumerations of the grid. Second names (same value) are the spellings other parts use.

    public enum AsyncMode
    {
        /// <summary>
        /// Syncronous is 0, so an unset AsyncMode is synchronous. Default, Enabled, Async, Queue
        /// and None all resolve to Asynchronous (1), while ProcessSingleRow, ReadOnly, NoInvoke,
        /// NoCalcCells and Local are separate values from 2 to 6.
        /// </summary>
        Syncronous = 0,
        Asynchronous = 1,
        /// <summary>
        /// None is Asynchronous (1), not 0, so a test such as mode == AsyncMode.None is also true
        /// for Default and Async.
        /// </summary>
        None = Asynchronous,
        Off = Syncronous,
        Disabled = Syncronous,
        /// <summary>
        /// Enum.Parse accepts either spelling. Enum.ToString on a value with several names may
        /// return any one of them, so text written from these enums need not keep the alias the
        /// value was set with.
        /// </summary>
        Synchronous = Syncronous,
        ProcessSingleRow = 2,
        Sync = Syncronous,
        NoAsync = Syncronous,
        ReadOnly = 3,
        Queue = Asynchronous,
        NoInvoke = 4,
        SingleThread = Syncronous,
        NoCalcCells = 5,
        Enabled = Asynchronous,
        Local = 6,
        Async = Asynchronous,
        Default = Asynchronous,
    }

    /// <summary>
    /// Bits 1, 2 and 4 select columns, rows and group rows. Each higher bit, from 8 up to 1024, is
    /// a single option added on top of those.
    /// </summary>
    [Flags]
    public enum BestFitType
    {
        None = 0,
        Columns = 1,
        Rows = 2,
        GroupRow = 4,
        /// <summary>
        /// All is 1|2|4 = 7, so HasFlag(All) is true only when all three bits are set. AllCells,
        /// ColumnsAndRows, AutoSize and ColumnRowExcludeHeaders are each 1|2 = 3 and lack the
        /// group-row bit.
        /// </summary>
        All = Columns | Rows | GroupRow,
        ConsiderColumnHeaders = 8,
        AllCells = Columns | Rows,
        RowHeader = 16,
        PreserveVisibleOrder = 32,
        SameCellsAllRows = 64,
        AllColumns = Columns,
        Column = Columns,
        Row = Rows,
        ColumnsAndRows = Columns | Rows,
        Proportional = 128,
        Current = 256,
        Public = 512,
        /// <summary>
        /// Default is Columns (1), whereas an unset BestFitType is 0, which is None.
        /// </summary>
        Default = Columns,
        Off = None,
        Header = 1024,
        ColumnRowExcludeHeaders = Columns | Rows,
        AutoSizeRow = Rows,
        AutoSize = Columns | Rows,
    }

    /// <summary>
    /// These states combine. For example, a focused cell being edited is Focused|Editing = 6.
    /// </summary>
    [Flags]
    public enum CellFlags
    {
        None = 0,
        Selected = 1,
        Focused = 2,
        Editing = 4,
    }

    public enum ColumnFixedLocation
    {
        None = 0,
        Left = 1,
        Right = 2,
    }

    [Flags]
    public enum ColumnHeaderOptions
    {
        None = 0,
        AllColumnsSameWidth = 1,
    }

    public enum DisplayBufferMode
    {
        None = 0,
        DoubleBuffered = 1,
    }

    /// <summary>
    /// Only EditOff (0), EditOnFocus (1) and EditOnInput (2) are distinct values, and every other
    /// name aliases one of them. A switch can therefore list only those three values as cases,
    /// because a second label with the same constant does not compile.
    /// </summary>
    public enum EditMode
    {
        EditOff = 0,
        EditOnFocus = 1,
        EditOnInput = 2,
        None = EditOff,
        NoEdit = EditOff,
        DoubleClick = EditOnInput,
        /// <summary>
        /// Default is EditOnInput (2), but an unset EditMode is EditOff (0).
        /// </summary>
        Default = EditOnInput,
        Disabled = EditOff,
        OneClick = EditOnFocus,
        ReadOnly = EditOff,
        OnEnterKeyDown = EditOnInput,
        SingleLeftClick = EditOnFocus,
        NoEditing = EditOff,
        Click = EditOnFocus,
        Standard = EditOnInput,
        ExcelLike = EditOnInput,
        F2Mode = EditOnInput,
        CustomRectangleTab = EditOnInput,
        AlwaysOn = EditOnFocus,
        OnEditMode = EditOnInput,
        ConfirmOnLostFocus = EditOnInput,
        FirstClick = EditOnFocus,
        Normal = EditOnInput,
        EditAlways = EditOnFocus,
        Immedediately = EditOnFocus,
        Deferred = EditOnInput,
        On = EditOnFocus,
        SingleClickEdit = EditOnFocus,
        AlwaysEdit = EditOnFocus,
        Advanced = EditOnFocus,
    }

    /// <summary>
    /// There are three distinct values: FocusNone 0, CellFocus 1 and ScrollOnly 2. The row-style
    /// names, such as Row, RowFocus, EntireRow and Grid, map to ScrollOnly, and Default maps to
    /// CellFocus.
    /// </summary>
    public enum FocusMode
    {
        FocusNone = 0,
        CellFocus = 1,
        ScrollOnly = 2,
        None = FocusNone,
        Cell = CellFocus,
        Row = ScrollOnly,
        RowFocus = ScrollOnly,
        Disabled = FocusNone,
        ColumnAndRowFocus = CellFocus,
        AutoRevert = CellFocus,
        CellGrid = CellFocus,
        FocusRow = ScrollOnly,
        FocusToFindRow = ScrollOnly,
        SelectAndFocusCell = CellFocus,
        SelectAndFocusRow = ScrollOnly,
        CellHighlight = CellFocus,
        BlockEditing = CellFocus,
        Block = CellFocus,
        Grid = ScrollOnly,
        Columns = CellFocus,
        BestFitColumns = CellFocus,
        Edit = CellFocus,
        HighlightInactive = CellFocus,
        SingleCell = CellFocus,
        FocusNavigation = CellFocus,
        CellSelect = CellFocus,
        CellText = CellFocus,
        EntireRow = ScrollOnly,
        FocusCurrentRow = ScrollOnly,
        RowHighlight = ScrollOnly,
        Auto = CellFocus,
        ActiveCell = CellFocus,
        Both = CellFocus,
        RowAndColumns = CellFocus,
        Default = CellFocus,
    }

    /// <summary>
    /// There are four values: None 0 (also String, Text, Default), Numeric 1 (also Decimal,
    /// Integer, Price and others), DateTime 2 (also Date, Time, ShortDate) and Other 3 (also
    /// Custom, StringFormatted).
    /// </summary>
    public enum FormatType
    {
        None = 0,
        Numeric = 1,
        DateTime = 2,
        Other = 3,
        MoneyDecimals2 = Numeric,
        String = None,
        Text = None,
        Standard = None,
        Decimal = Numeric,
        Price = Numeric,
        Rounding = Numeric,
        Custom = Other,
        NoCommas = Numeric,
        Number = Numeric,
        Integer = Numeric,
        Int32 = Numeric,
        ShortDate = DateTime,
        Float = Numeric,
        Default = None,
        DateShort = DateTime,
        StringFormatted = Other,
        Date = DateTime,
        ftNoFormat = None,
        ToString = Other,
        Time = DateTime,
    }

    /// <summary>
    /// GridLines is not [Flags], but Both (3) equals Horizontal|Vertical. So (lines &amp;
    /// GridLines.Horizontal) != 0 holds for both Horizontal and Both.
    /// </summary>
    public enum GridLines
    {
        None = 0,
        Horizontal = 1,
        Vertical = 2,
        Both = 3,
        All = Both,
        Rows = Horizontal,
        GroupOnly = Horizontal,
        vertical_only = Vertical,
        Horizontal_Vertical = Both,
        /// <summary>
        /// Default is Horizontal (1), not the unset value None (0).
        /// </summary>
        Default = Horizontal,
    }

    /// <summary>
    /// Distinct values run from 0 to 14. Default, Standard, One and SelectFirstRow are all
    /// SelectFirstGroupItem (1). None, Disabled and False are all NoSelection (0).
    /// </summary>
    public enum GroupSelectionMode
    {
        NoSelection = 0,
        SelectFirstGroupItem = 1,
        SelectAllGroupItems = 2,
        None = NoSelection,
        GroupSelection = SelectAllGroupItems,
        All = SelectAllGroupItems,
        Default = SelectFirstGroupItem,
        MultiKeys = 3,
        Standard = SelectFirstGroupItem,
        ClickGroupExpanderOrDblClick = 4,
        GroupingColumnsOnly = 5,
        Disabled = NoSelection,
        SelectRecordsIndent = 6,
        Grid = 7,
        CtrlShift = 8,
        One = SelectFirstGroupItem,
        SelectFirstRow = SelectFirstGroupItem,
        Custom = 9,
        ClickGroupHeader = 10,
        PressGroupHeader = 11,
        DataSource = 12,
        Rows = SelectAllGroupItems,
        Expand = 13,
        Mixed = 14,
        False = NoSelection,
    }

    public enum MouseState
    {
        None = 0,
        SelectingRows = 1,
        SizingColumn = 2,
        MovingColumn = 3,
    }

    /// <summary>
    /// Every fitting alias resolves to Shrink (1). NewPages (2) is the only other choice besides
    /// Truncate.
    /// </summary>
    public enum PrintDocFitting
    {
        Truncate = 0,
        Shrink = 1,
        NewPages = 2,
        ShrinkToFit = Shrink,
        FitPageWidth = Shrink,
        FitColumnWidths = Shrink,
        FitToWidth = Shrink,
    }

    /// <summary>
    /// AllRows, Auto and Expanded share 0 with AllVisibleRows, a different value from VisibleRows
    /// (1).
    /// </summary>
    public enum PrintDocRows
    {
        AllVisibleRows = 0,
        VisibleRows = 1,
        SelectedRows = 2,
        Auto = AllVisibleRows,
        AllRows = AllVisibleRows,
        Expanded = AllVisibleRows,
    }

    public enum PrintDocStyles
    {
        None = 0,
        UseGridStyles = 1,
        PrintDocument = None,
        FullAppearance = UseGridStyles,
    }

    /// <summary>
    /// Distinct values run from 0 to 21, and None here is 4, not 0. Ten names alias FirstAdded (0),
    /// which is also the unset value. RowLimitAndResort aliases LastSorted (3).
    /// </summary>
    public enum PruneMethod
    {
        FirstAdded = 0,
        LastAdded = 1,
        FirstSorted = 2,
        LastSorted = 3,
        None = 4,
        Both = 5,
        Hide = 6,
        All = 7,
        ByEnds = 8,
        RemoveSelected = 9,
        Auto = FirstAdded,
        ReadAllThenDisplayAllAltTab = 10,
        AutoDetect = 11,
        ByDefinedView = 12,
        Number = 13,
        PruneEntireGrid = 14,
        Collection = 15,
        NoPrune = 16,
        PruneByInsert = FirstAdded,
        Remove = FirstAdded,
        Immediate = FirstAdded,
        OnExceedRowLimit = FirstAdded,
        Safe = 17,
        Age = FirstAdded,
        Automatic = FirstAdded,
        WorksheetFiltered_and_Group = 18,
        Wrap = FirstAdded,
        HitCount = 19,
        Rows = FirstAdded,
        RemoveIfEmpty = 20,
        RowCount = FirstAdded,
        Uncommitted = 21,
        RowLimitAndResort = LastSorted,
    }

    /// <summary>
    /// Distinct values run from 0 to 17. Normal, Smooth, None, Standard, Classic and the other
    /// plain-scroll names alias Default (0). Locked and BottomLockToRow alias Stable (1).
    /// </summary>
    public enum ScrollBehavior
    {
        Default = 0,
        Stable = 1,
        StableSelected = 2,
        Normal = Default,
        Smooth = Default,
        None = Default,
        Grouped = 3,
        Grids = 4,
        ScrollBar = 5,
        VirtualScrollbarsWithoutPhantomRows = 6,
        SmoothStandard = Default,
        NormalScroll = Default,
        PageScroll = 7,
        PageBased = 8,
        Locked = Stable,
        BottomLockToRow = Stable,
        Fast = 9,
        Bestfit = 10,
        Standard = Default,
        Screen = 11,
        PixelBased = 12,
        Direct = 13,
        OnKeyDown = 14,
        Classic = Default,
        Pixel = 15,
        ItemScroll = 16,
        Both = 17,
    }

    public enum ScrollToColumnMethod
    {
        Left = 0,
        Center = 1,
        Right = 2,
    }

    /// <summary>
    /// TopOrBottom and Default alias Smart (0). AllwaysAtTop and SetTopRow alias Top (1).
    /// </summary>
    public enum ScrollToRowMethod
    {
        Smart = 0,
        Top = 1,
        Middle = 2,
        Bottom = 3,
        AllwaysAtTop = Top,
        SetTopRow = Top,
        TopOrBottom = Smart,
        Default = Smart,
    }

    /// <summary>
    /// There are three distinct values: None 0, SingleRow 1 and MultiRow 2. Cell- and column-named
    /// aliases such as Cell, Column and SingleCell still resolve to SingleRow, and so does Default.
    /// </summary>
    public enum SelectionMode
    {
        None = 0,
        SingleRow = 1,
        MultiRow = 2,
        Single = SingleRow,
        One = SingleRow,
        Row = SingleRow,
        Rows = MultiRow,
        Disabled = None,
        SingleSelect = SingleRow,
        MultiSelectExtended = MultiRow,
        Simple = SingleRow,
        MultiSimple = MultiRow,
        Block = MultiRow,
        RestrictSort = MultiRow,
        FocusRow = SingleRow,
        SingleFullRowSelect = SingleRow,
        ExtendedSelection = MultiRow,
        MultiContiguousExtended = MultiRow,
        RowSelection = MultiRow,
        ExtendedRows = MultiRow,
        DataRowsOnly = MultiRow,
        Column = SingleRow,
        SingleCellFocused = SingleRow,
        NoSelection = None,
        SelectSingleCell = SingleRow,
        RowRange = MultiRow,
        Cell = SingleRow,
        FullRow = SingleRow,
        Extended = MultiRow,
        SingleCell = SingleRow,
        SelectAllAlways = MultiRow,
        Enhanced = MultiRow,
        Default = SingleRow,
    }

    /// <summary>
    /// None, Null and Unsorted are all 0, so a direction that is never set reads as unsorted.
    /// </summary>
    public enum SortDirection
    {
        None = 0,
        Ascending = 1,
        Descending = 2,
        Null = None,
        Unsorted = None,
        Asc = Ascending,
        Desc = Descending,
        Forward = Ascending,
    }

    /// <summary>
    /// Each single bit records that one style value is set. Font and Margins are masks covering
    /// several of those bits.
    /// </summary>
    [Flags]
    public enum StyleFlags
    {
        None = 0,
        BackColor = 1,
        ForeColor = 2,
        FontFamily = 4,
        FontSize = 8,
        FontStyle = 16,
        /// <summary>
        /// Font is 28 = FontFamily 4 | FontSize 8 | FontStyle 16. So (flags &amp; StyleFlags.Font)
        /// == StyleFlags.Font only when all three font parts are set.
        /// </summary>
        Font = 28,
        MarginTop = 32,
        MarginBottom = 64,
        MarginLeft = 128,
        MarginRight = 256,
        /// <summary>
        /// Margins is 480 = 32 + 64 + 128 + 256, which is the four margin bits together.
        /// </summary>
        Margins = 480,
        TextAlignment = 512,
        WordWrap = 1024,
        Indents = 2048,
        SizeAdjs = 4096,
        DefaultSelectedBack = 8192,
        Focusable = 16384,
        SmartSelectionColor = 32768,
        CurrentCell = 65536,
    }

    /// <summary>
    /// Each value joins one horizontal bit in the low nibble (1 center, 2 left, 4 right, 8 general)
    /// with one vertical bit in the high nibble (0x10 middle, 0x20 top, 0x40 bottom). For example,
    /// RightBottom 0x44 = 0x40 | 0x04. No member has the value 0, so an unset TextAlignment matches
    /// no name.
    /// </summary>
    public enum TextAlignment
    {
        CenterMiddle = 0x11,
        LeftMiddle = 0x12,
        RightMiddle = 0x14,
        GeneralMiddle = 0x18,
        CenterTop = 0x21,
        LeftTop = 0x22,
        RightTop = 0x24,
        GeneralTop = 0x28,
        CenterBottom = 0x41,
        LeftBottom = 0x42,
        RightBottom = 0x44,
        GeneralBottom = 0x48,
        MiddleRight = RightMiddle,
        MiddleCenter = CenterMiddle,
        MiddleLeft = LeftMiddle,
        /// <summary>
        /// The short names keep the middle row. For example, Center is 0x11 and Far is RightMiddle,
        /// 0x14.
        /// </summary>
        Center = CenterMiddle,
        Right = RightMiddle,
        CenterRight = RightMiddle,
        Left = LeftMiddle,
        Far = RightMiddle,
        GeneralRight = GeneralMiddle,
        BottomLeft = LeftBottom,
        CenterLeft = LeftMiddle,
        TopRight = RightTop,
        GeneralCenter = GeneralMiddle,
        AlignBottomCenter = CenterBottom,
        AlignBottomLeft = LeftBottom,
        AlignBottomRight = RightBottom,
        AlignBottomHorizontal = GeneralBottom,
        AlignMiddleCenter = CenterMiddle,
        AlignMiddleLeft = LeftMiddle,
        AlignMiddleRight = RightMiddle,
        AlignMiddleHorizontal = GeneralMiddle,
        AlignTopCenter = CenterTop,
        AlignTopLeft = LeftTop,
        AlignTopRight = RightTop,
        AlignTopHorizontal = GeneralTop,
        CenterCenter = CenterMiddle,
        TopLeft = LeftTop,
        BottomRight = RightBottom,
        AllMiddleLeft = LeftMiddle,
        CenteredBoth = CenterMiddle,
        BottomCenter = CenterBottom,
    }

    /// <summary>
    /// AutoScrollDirection, AutoScrollScrollbar and AutoScrollType each have plain values starting
    /// at 0, with no aliases.
    /// </summary>
    public enum AutoScrollDirection
    {
        Decreasing = 0,
        Increasing = 1,
    }

    public enum AutoScrollScrollbar
    {
        Vertical = 0,
        Horizontal = 1,
    }

    public enum AutoScrollType
    {
        Line = 0,
        Page = 1,
        Pixel = 2,
    }
}
