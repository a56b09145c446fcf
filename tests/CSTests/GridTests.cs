/*
 * Exercises the grid library end to end from xUnit. Most facts build a WinForms form, dock a grid
 * or stacked view in it, feed it rows or an adapter, and assert on what becomes visible, drawn,
 * sorted, grouped, edited or printed. Nested classes supply the hooks those facts need: a row
 * filter, subclasses that reach protected keyboard and mouse handlers, configurable settings
 * objects, a config host, stacked-grid adapters and a time-keyed comparer. Pump is the shared wait
 * that facts use to poll a condition before asserting. Each form-based fact closes its form in a
 * finally block, so a failed assertion still tears the window down.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Printing;
using System.Xml;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Configuration.GridEditors;
using DALLEDEX.T4Grid.StackedGrid;
using DALLEDEX.T4Grid.UserEdit.Editors;
using Xunit;

public class GridTests
{
    /// <summary>
    /// Filters on column 1, the price. IsFiltered answers true for a price at or below the limit,
    /// and such rows leave the visible list. With a limit of 3000, the 70.10 row is hidden and
    /// 4500.25 stays. The unboxing cast needs a boxed decimal; any other type throws
    /// InvalidCastException.
    /// </summary>
    private sealed class PriceAbove : IRowFilter
    {
        private readonly decimal mLimit;
        public PriceAbove(decimal limit) { mLimit = limit; }
        public bool IsFiltered(GridRow row) { return (decimal)row[1] <= mLimit; }
    }

    /// <summary>
    /// Runs the message loop until done returns true or five seconds pass, sleeping 10 ms between
    /// rounds, so it makes at most about 500 rounds. It never fails on timeout: callers assert
    /// afterwards, so an unmet condition shows up as a failed assertion rather than a hang.
    /// </summary>
    private static void Pump(Func<bool> done)
    {
        DateTime until = DateTime.UtcNow.AddSeconds(5);
        while (!done() && DateTime.UtcNow < until)
        {
            // The test thread is also the UI thread, so queued window messages are processed only
            // here; without this the condition could not change while the thread sleeps.
            Application.DoEvents();
            System.Threading.Thread.Sleep(10);
        }
    }

    /// <summary>
    /// Builds the shared fixture: a 500 by 300 form whose client area is filled by a grid with
    /// Contract (width 100), Price (width 80, two decimals) and Exchange (width 80). The third
    /// GridColumn argument is the index into each row's object array, so rows are given as
    /// contract, price, exchange. The form comes back through the out parameter so the caller can
    /// close it.
    /// </summary>
    private static T4Grid NewGridOnForm(out Form form)
    {
        form = new Form { Width = 500, Height = 300 };
        var grid = new T4Grid { Dock = DockStyle.Fill };
        form.Controls.Add(grid);
        grid.AddColumn(new GridColumn("Contract", "Contract", 0, FormatType.None, "", true, 100));
        grid.AddColumn(new GridColumn("Price", "Price", 1, FormatType.Numeric, "{0:0.00}", true, 80));
        grid.AddColumn(new GridColumn("Exchange", "Exchange", 2, FormatType.None, "", true, 80));
        form.Show();
        return grid;
    }

    /// <summary>
    /// Returns column 0 of each visible row in display order; the cast needs strings there.
    /// </summary>
    private static string[] Shown(T4Grid grid)
    {
        return grid.Rows.VisibleRows.Select(r => (string)r[0]).ToArray();
    }

    [Fact]
    public void RowsAddedToGridOnFormSortGroupAndFilter()
    {
        var grid = NewGridOnForm(out Form form);
        try
        {
            grid.AddRow(new object[] { "ESZ6", 4500.25m, "CME" });
            grid.AddRow(new object[] { "CLF7", 70.10m, "NYMEX" });
            grid.AddRow(new object[] { "NQZ6", 15800.5m, "CME" });
            grid.AddRow(new object[] { "GCG7", 20100.3m, "COMEX" });
            // AsyncMode keeps its default in this fact, so Pump gives the message loop time until
            // all four rows are displayed.
            Pump(() => grid.DisplayRowCount == 4);
            Assert.Equal(4, grid.DisplayRowCount);

            // Descending price runs 20100.3, 15800.5, 4500.25, 70.10, which gives GCG7, NQZ6,
            // ESZ6, CLF7.
            grid.SortColumn(grid.Columns["Price"], SortDirection.Descending, false);
            Assert.Equal(new[] { "GCG7", "NQZ6", "ESZ6", "CLF7" }, Shown(grid));
            // The {0:0.00} format pads 20100.3m to two decimals.
            Assert.Equal("20100.30", grid.Rows.VisibleRows[0].GetCellDisplayValue("Price"));

            // With Exchange grouped, the descending price order holds inside each group. The two
            // rows that share an exchange (15800.5, then 4500.25) come first, followed by GCG7 and
            // CLF7, each alone in its group.
            grid.GroupMode = GroupMode.RowGrouping;
            grid.Columns["Exchange"].IsGrouped = true;
            Assert.Equal(new[] { "NQZ6", "ESZ6", "GCG7", "CLF7" }, Shown(grid));
            // Level 0 asks for the top-level group of the first visible row, which is the pair
            // that shares an exchange.
            var cme = grid.GetGroupRows(grid.Rows.VisibleRows[0], 0);
            Assert.Equal(2, cme.Length);

            // Only CLF7 (70.10) falls at or below 3000. RowCount stays 4 because a filter hides
            // rows without removing them.
            grid.SetRowFilter(new PriceAbove(3000m));
            Assert.Equal(new[] { "NQZ6", "ESZ6", "GCG7" }, Shown(grid));
            Assert.Equal(4, grid.RowCount);

            // two updates of one row's different columns, taken in the same flush, both land
            GridRow es = grid.Rows.VisibleRows.First(r => (string)r[0] == "ESZ6");
            // Each call names the column indexes it changes next to the new values, so the two
            // calls touch different columns of one row.
            grid.UpdateRow(es, new[] { 1 }, new object[] { 4510.5m });
            grid.UpdateRow(es, new[] { 2 }, new object[] { "CBOT" });
            // Only the second update is waited on; the asserts below prove the first one, to the
            // price, was not lost.
            Pump(() => (string)es[2] == "CBOT");
            Assert.Equal("CBOT", es[2]);
            Assert.Equal(4510.5m, es[1]);
        }
        finally
        {
            form.Close();
        }
    }

    private sealed class EnterTextEditor : TextEditor
    {
        /// <summary>
        /// OnKeyDown is protected, so this raises the editor's own key handling with Return without
        /// real keyboard input.
        /// </summary>
        public void PressEnter() { OnKeyDown(new KeyEventArgs(Keys.Return)); }
    }

    [Fact]
    public void CellEditCommitsThroughItsEditor()
    {
        var grid = NewGridOnForm(out Form form);
        try
        {
            // The facts that set synchronous mode assert right after each call rather than pumping
            // for the added rows.
            grid.AsyncMode = AsyncMode.Syncronous;
            // Under EditOnFocus, focusing a cell opens its editor, as the Visible check shows. The
            // column is made editable and given its editor before the cell is focused.
            grid.EditMode = EditMode.EditOnFocus;
            var price = grid.Columns["Price"];
            price.Editable = true;
            var editor = new EnterTextEditor();
            grid.AddEditor(price, editor);
            GridRow row = grid.AddRow(new object[] { "ESZ6", 4500.25m, "CME" });
            GridEditorEventArgs committed = null;
            grid.EditValueCommitted += (s, e) => committed = e;

            grid.FocusCell(row, price);
            Assert.True(editor.Visible);
            Assert.Equal("4500.25", editor.Text);

            // Enter commits the edit: 4501.75 is parsed back into column 1 as a decimal, the
            // editor hides, and EditValueCommitted carries 4500.25 as OldValue.
            editor.Text = "4501.75";
            editor.PressEnter();
            Pump(() => committed != null);

            Assert.Equal(4501.75m, row[1]);
            Assert.False(editor.Visible);
            Assert.NotNull(committed);
            Assert.Equal(4500.25m, committed.OldValue);
        }
        finally
        {
            form.Close();
        }
    }

    /// <summary>
    /// Six PropertyConfig properties are saved, restored and listed by the config facts. The first
    /// attribute argument is the parameter name, which is how the editor fact finds Rows and Flash.
    /// The initializers are a fresh object's values: 20 rows, white, ascending, title Quotes, and
    /// Flash false.
    /// </summary>
    [Configurable("Quote Board", "Settings of a quote board.")]
    public sealed class BoardSettings : IConfigurable
    {
        [PropertyConfig("Rows", "Rows shown.")]
        public int RowLimit { get; set; } = 20;

        [PropertyConfig("Back Color", "Background colour.")]
        public Color BackColor { get; set; } = Color.White;

        [PropertyConfig("Sort", "Sort direction.")]
        public SortDirection Sort { get; set; } = SortDirection.Ascending;

        [PropertyConfig("Title", "Title text.")]
        public string Title { get; set; } = "Quotes";

        [PropertyConfig("Refresh", "Refresh interval.")]
        public TimeSpanValue Refresh { get; set; } = new TimeSpanValue(0, 0, 5);

        [PropertyConfig("Flash", "Flash on a trade.")]
        public bool Flash { get; set; }

        /// <summary>
        /// FilterProperty answers false and IsEnabled true for every property name.
        /// </summary>
        public string ObjectName => "Quote Board";
        public string ObjectId => "QB";
        public string Category => "Board";
        public bool FilterProperty(string propertyname) => false;
        public bool IsEnabled(string propertyname) => true;
    }

    [Fact]
    public void SettingsWrittenToXmlLoadBack()
    {
        // TimeSpanValue gets an encoder pair: Encode writes the string and the string constructor
        // reads it back. The same context goes to both save and restore.
        var context = new ConfigContext();
        context.RegisterXMLEncoder<TimeSpanValue>(v => v.Encode(), s => new TimeSpanValue(s));
        // Every saved value differs from its fresh value, so a property that fails to load would
        // show. Flash keeps its default and is not asserted. The title holds <, & and >, which
        // must be escaped in the XML text and come back unchanged.
        var saved = new BoardSettings
        {
            RowLimit = 75,
            BackColor = Color.FromArgb(255, 10, 20, 30),
            Sort = SortDirection.Descending,
            Title = "Energy <&> Metals",
            Refresh = new TimeSpanValue(1, 2, 3),
        };
        var doc = new XmlDocument();
        XmlElement root = doc.CreateElement("Window");
        doc.AppendChild(root);
        ConfigUtil.SaveConfigSettings(saved, root, false, true, context);

        // Serialising and reparsing means restore reads only what reached the XML text.
        var reread = new XmlDocument();
        reread.LoadXml(doc.OuterXml);
        var loaded = new BoardSettings();
        ConfigUtil.RestoreConfigSettings(loaded, reread.DocumentElement, true, context);

        Assert.Equal(75, loaded.RowLimit);
        // Colors are compared through ToArgb because Color equality also weighs whether a colour
        // is named. A loaded colour with the same channels could still differ under Equals.
        Assert.Equal(saved.BackColor.ToArgb(), loaded.BackColor.ToArgb());
        Assert.Equal(SortDirection.Descending, loaded.Sort);
        Assert.Equal("Energy <&> Metals", loaded.Title);
        Assert.Equal(saved.Refresh, loaded.Refresh);
    }

    [Fact]
    public void GridPrintsToPrintDocument()
    {
        var grid = NewGridOnForm(out Form form);
        try
        {
            grid.AsyncMode = AsyncMode.Syncronous;
            // 120 rows run over several pages. Prices go from 100 to 219, and the exchange
            // alternates with the parity of i.
            for (int i = 0; i < 120; i++)
            {
                grid.AddRow(new object[] { "C" + i, 100m + i, i % 2 == 0 ? "CME" : "ICE" });
            }
            PrintDocument doc = grid.GetPrintDocument(PrintDocRows.VisibleRows, PrintDocStyles.UseGridStyles, PrintDocFitting.Truncate, "Quotes");
            // No printer is installed here, so the pages are drawn the way a print controller
            // drives the document: BeginPrint, then PrintPage until HasMorePages is false.
            int pages = 0;
            // OnBeginPrint, OnPrintPage and OnEndPrint are protected, so they are reached by
            // reflection on PrintDocument. Invoke dispatches virtually, so any override in the
            // grid's document runs as well as event handlers.
            var flags = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic;
            var type = typeof(PrintDocument);
            type.GetMethod("OnBeginPrint", flags).Invoke(doc, new object[] { new PrintEventArgs() });
            // One bitmap is reused and cleared to white for every page, so after the loop it holds
            // only the last page drawn.
            var pixels = new Bitmap(850, 1100);
            PrintPageEventArgs page;
            do
            {
                using (Graphics g = Graphics.FromImage(pixels))
                {
                    g.Clear(Color.White);
                    // The margin bounds are a 750 by 1000 area inset 50 pixels inside the 850 by
                    // 1100 page.
                    page = new PrintPageEventArgs(g, new Rectangle(50, 50, 750, 1000), new Rectangle(0, 0, 850, 1100), doc.DefaultPageSettings);
                    type.GetMethod("OnPrintPage", flags).Invoke(doc, new object[] { page });
                }
                pages++;
            } while (page.HasMorePages && pages < 50);
            type.GetMethod("OnEndPrint", flags).Invoke(doc, new object[] { new PrintEventArgs() });

            // The 50-page cap ends the loop even if HasMorePages never turns false, and reaching
            // it fails this assert. The point (60, 60) lies 10 pixels inside the margin's corner,
            // so it is not white only if the last page drew there.
            Assert.True(pages > 1 && pages < 50, "120 rows take a few pages");
            Assert.NotEqual(Color.White.ToArgb(), pixels.GetPixel(60, 60).ToArgb());
        }
        finally
        {
            form.Close();
        }
    }

    /// <summary>
    /// Holds fixed two-level data: two accounts, the first with three positions and the second with
    /// one. A RowAddress lists indexes from the top: empty for the root, one index for an account,
    /// two for a position. So GetRowCount gives 2 at the root, 3 or 1 under an account, and 0 below
    /// a position.
    /// </summary>
    private sealed class AccountAdapter : StackedGridDataAdapter
    {
        private readonly string[] mAccounts = { "ACC1", "ACC2" };
        private readonly string[][] mPositions = { new[] { "ESZ6", "NQZ6", "CLF7" }, new[] { "GCG7" } };

        public override int GetLevelCount() => 2;
        /// <summary>
        /// Level 0 has 2 records and level 1 has 4, matching the two accounts and the four
        /// positions across both.
        /// </summary>
        public override int GetRecordCount(int level) => level == 0 ? 2 : 4;
        public override int GetRowUpdateCounterIndex(int level) => -1;
        public override int GetRowUpdateCounter(RowAddress rowAddress) => 0;
        public override int GetRowCount(RowAddress parentAddress)
        {
            if (parentAddress.IsEmpty) return mAccounts.Length;
            if (parentAddress.Length == 1) return mPositions[parentAddress[0]].Length;
            return 0;
        }
        public override object GetRowID(RowAddress rowAddress)
        {
            return rowAddress.Length == 1 ? mAccounts[rowAddress[0]] : mPositions[rowAddress[0]][rowAddress[1]];
        }
        public override void UpdateRowData(RowAddress rowAddress, object[] data)
        {
            // Column 0 gets the row ID. Column 1 gets an account's position count, or 1 for a
            // position, which is why ACC1 shows 3.
            data[0] = GetRowID(rowAddress);
            data[1] = rowAddress.Length == 1 ? mPositions[rowAddress[0]].Length : 1;
        }
    }

    [Fact]
    public void StackedGridViewShowsItsAdaptersLevels()
    {
        var form = new Form { Width = 500, Height = 300 };
        var view = new StackedGridView { Dock = DockStyle.Fill };
        form.Controls.Add(view);
        form.Show();
        try
        {
            // The third StackedGridColumn argument picks the data index, so each level's second
            // column shows the data[1] that UpdateRowData fills.
            view.SetColumns(0, new[] { new StackedGridColumn("Account", "Account", 0), new StackedGridColumn("Positions", "Positions", 1) }, ColumnHeaderOptions.None);
            view.SetColumns(1, new[] { new StackedGridColumn("Contract", "Contract", 0), new StackedGridColumn("Net", "Net", 1) }, ColumnHeaderOptions.None);
            view.SetDataAdapter(new AccountAdapter());
            // Displayed rows can include rows flagged IsEmpty, so only the others are counted; the
            // wait ends once both accounts show.
            Pump(() => view.GetDisplayedRows().Count(r => !r.IsEmpty) == 2);
            Assert.Equal(new object[] { "ACC1", "ACC2" }, view.GetDisplayedRows().Where(r => !r.IsEmpty).Select(r => r.RowID).ToArray());

            view.ExpandAll();
            // After ExpandAll, the wait runs until every non-empty displayed row reports
            // IsExpanded.
            Pump(() => view.GetDisplayedRows().All(r => r.IsEmpty || r.IsExpanded));
            var accounts = view.GetDisplayedRows().Where(r => !r.IsEmpty).ToList();
            Assert.Equal(new object[] { "ESZ6", "NQZ6", "CLF7" }, accounts[0].ChildRows.Where(r => !r.IsEmpty).Select(r => r.RowID).ToArray());
            Assert.Equal(new object[] { "GCG7" }, accounts[1].ChildRows.Where(r => !r.IsEmpty).Select(r => r.RowID).ToArray());
            Assert.Equal(1, accounts[0].ChildRows[0].RowAddress.Level);
            // ACC1's Positions cell formats the 3 that UpdateRowData wrote to column 1.
            Assert.Equal("3", accounts[0].GetFormattedCellText(view.GetColumns(0).First(c => c.Name == "Positions")));
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void GridPaintsHeaderRowsAndGroupRows()
    {
        var grid = NewGridOnForm(out Form form);
        try
        {
            grid.AsyncMode = AsyncMode.Syncronous;
            // Distinct solid header and group colours let single pixels tell which part of the
            // grid was painted where.
            grid.GetStyle("ColumnHeader").BackColor = Color.FromArgb(255, 0, 0, 200);
            grid.GetStyle("GroupRow").BackColor = Color.FromArgb(255, 0, 200, 0);
            grid.AddRow(new object[] { "ESZ6", 4500.25m, "CME" });
            grid.AddRow(new object[] { "CLF7", 70.10m, "NYMEX" });
            grid.GroupMode = GroupMode.RowGrouping;
            grid.Columns["Exchange"].IsGrouped = true;

            var bmp = new Bitmap(grid.Width, grid.Height);
            grid.DrawToBitmap(bmp, new Rectangle(0, 0, grid.Width, grid.Height));

            // Only the Contract column's x span is used from this cell rectangle. At y = 3, 30
            // pixels into the column, the header colour is expected. The cell's own bottom-right
            // corner, 3 pixels in, must show the white data background.
            Rectangle header = grid.GetCellRect(grid.Rows.VisibleRows[0], grid.Columns["Contract"]);
            Assert.Equal(Color.FromArgb(255, 0, 0, 200).ToArgb(), bmp.GetPixel(header.Left + 30, 3).ToArgb());
            // The first visible row's group header is probed 5 pixels in from its right edge and 3
            // below its top.
            Rectangle group = grid.GetGroupHeaderBounds(grid.Rows.VisibleRows[0]);
            Assert.Equal(Color.FromArgb(255, 0, 200, 0).ToArgb(), bmp.GetPixel(group.Right - 5, group.Top + 3).ToArgb());
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(header.Right - 3, header.Bottom - 3).ToArgb());
        }
        finally
        {
            form.Close();
        }
    }

    private sealed class ClickGrid : T4Grid
    {
        /// <summary>
        /// Calls the protected handlers directly with a left press and release at p, so no message
        /// loop or real cursor is involved.
        /// </summary>
        public void Click(Point p)
        {
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
        }

        /// <summary>
        /// Presses at the start point, sends the same move to the target twice with the button
        /// held, then releases there. No intermediate points are sent.
        /// </summary>
        public void Drag(Point from, Point to)
        {
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, from.X, from.Y, 0));
            OnMouseMove(new MouseEventArgs(MouseButtons.Left, 0, to.X, to.Y, 0));
            OnMouseMove(new MouseEventArgs(MouseButtons.Left, 0, to.X, to.Y, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, to.X, to.Y, 0));
        }
    }

    [Fact]
    public void MouseSortsSizesAndMovesColumnsSelectsRowsTogglesGroups()
    {
        var form = new Form { Width = 500, Height = 300 };
        var grid = new ClickGrid { Dock = DockStyle.Fill, AsyncMode = AsyncMode.Syncronous };
        form.Controls.Add(grid);
        grid.AddColumn(new GridColumn("Contract", "Contract", 0, FormatType.None, "", true, 100));
        grid.AddColumn(new GridColumn("Price", "Price", 1, FormatType.Numeric, "{0:0.00}", true, 80));
        grid.AddColumn(new GridColumn("Exchange", "Exchange", 2, FormatType.None, "", true, 80));
        form.Show();
        try
        {
            grid.AddRow(new object[] { "ESZ6", 4500.25m, "CME" });
            grid.AddRow(new object[] { "NQZ6", 15800.5m, "CME" });
            grid.AddRow(new object[] { "CLF7", 70.10m, "NYMEX" });

            Rectangle price = grid.GetCellRect(grid.Rows.VisibleRows[0], grid.Columns["Price"]);
            var header = new Point(price.Left + price.Width / 2, 5);
            // The first header click sorts Price ascending (70.10, 4500.25, 15800.5); the second
            // reverses it.
            grid.Click(header);
            Assert.Equal(new[] { "CLF7", "ESZ6", "NQZ6" }, Shown(grid));
            grid.Click(header);
            Assert.Equal(new[] { "NQZ6", "ESZ6", "CLF7" }, Shown(grid));

            // After the descending sort, index 1 is ESZ6, so a click 5 pixels into its Contract
            // cell selects that row alone.
            GridRow second = grid.Rows.VisibleRows[1];
            Rectangle cell = grid.GetCellRect(second, grid.Columns["Contract"]);
            grid.Click(new Point(cell.Left + 5, cell.Top + 5));
            Assert.Equal(new[] { "ESZ6" }, grid.SelectedRows().Select(r => (string)r[0]).ToArray());
            // A click on the row past the last column focuses no column: no edit begins.
            grid.EditMode = EditMode.EditOnInput;
            // The columns span 100 + 80 + 80 = 260 pixels from the Contract cell's left edge, so
            // 400 pixels in lies past Exchange.
            grid.Click(new Point(cell.Left + 400, cell.Top + 5));
            Assert.False(grid.IsEditing);
            grid.EditMode = EditMode.EditOff;

            Rectangle contract = grid.GetCellRect(second, grid.Columns["Contract"]);
            // The press lands 1 pixel inside Contract's right edge and the release 39 pixels past
            // it. That moves the edge 40 pixels, so the width goes from 100 to 140.
            grid.Drag(new Point(contract.Right - 1, 5), new Point(contract.Right + 39, 5));
            Assert.Equal(140, grid.Columns["Contract"].Width);
            Rectangle exchange = grid.GetCellRect(second, grid.Columns["Exchange"]);
            // Exchange's rectangle is read after the resize, so it reflects the wider Contract.
            // Contract's left edge did not move, and the drop there puts Exchange at index 0.
            grid.Drag(new Point(exchange.Left + 20, 5), new Point(contract.Left + 10, 5));
            Assert.Equal("Exchange", grid.Columns[0].Name);

            grid.GroupMode = GroupMode.RowGrouping;
            grid.Columns["Exchange"].IsGrouped = true;
            GridRow first = grid.Rows.VisibleRows[0];
            // Clicking 3 pixels inside the group header's corner toggles the group. The handler
            // records GroupCollapsed each time, so two clicks give collapsed, then expanded.
            Rectangle group = grid.GetGroupHeaderBounds(first);
            var toggles = new List<bool>();
            grid.GroupRowCollapseToggle += (s, e) => toggles.Add(e.GroupCollapsed);
            grid.Click(new Point(group.Left + 3, group.Top + 3));
            grid.Click(new Point(group.Left + 3, group.Top + 3));
            Assert.Equal(new[] { true, false }, toggles.ToArray());
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void DragSortMovesARowByItsHeader()
    {
        var form = new Form { Width = 500, Height = 300 };
        // The row header is turned on, and header(i) clicks inside it at x = 5.
        var grid = new ClickGrid { Dock = DockStyle.Fill, AsyncMode = AsyncMode.Syncronous, RowHeaderVisisble = true };
        form.Controls.Add(grid);
        grid.AddColumn(new GridColumn("Contract", "Contract", 0, FormatType.None, "", true, 100));
        form.Show();
        try
        {
            foreach (var contract in new[] { "ESZ6", "NQZ6", "CLF7", "GCG7", "ZBH7" })
                grid.AddRow(new object[] { contract });
            var drag = new DALLEDEX.T4Grid.Controllers.DragSort.DragSortController(grid);
            // The handler forbids any swap whose SwapRow is NQZ6 or CLF7 by setting CanSwap false.
            drag.CanSwapRows += (s, e) => { if ((string)e.SwapRow[0] == "NQZ6" || (string)e.SwapRow[0] == "CLF7") e.CanSwap = false; };
            grid.RegisterController(drag);
            // The lambda reads the row at display index i when it is called, so it sees the order
            // left by earlier drags.
            Func<int, Point> header = i => new Point(5, grid.GetCellRect(grid.Rows.VisibleRows[i], grid.Columns["Contract"]).Top + 5);

            // the last row dragged by its header onto the row above takes that row's place and
            // keeps it
            grid.Drag(header(4), header(3));
            Assert.Equal(new[] { "ESZ6", "NQZ6", "CLF7", "ZBH7", "GCG7" }, Shown(grid));
            Assert.True(grid.ManualSort);

            // manual sort turned off gives the rows back in the order they were added
            grid.ManualSort = false;
            Assert.False(grid.ManualSort);
            Assert.Equal(new[] { "ESZ6", "NQZ6", "CLF7", "GCG7", "ZBH7" }, Shown(grid));

            // dragged to the top, the last row stops below CLF7, the nearer of the two rows it may
            // not pass
            grid.Drag(header(4), header(0));
            Assert.Equal(new[] { "ESZ6", "NQZ6", "CLF7", "ZBH7", "GCG7" }, Shown(grid));
        }
        finally
        {
            form.Close();
        }
    }

    private sealed class BoardHost : IConfigHost
    {
        /// <summary>
        /// RowLimit starts at 75, unlike the default of 20, so the editor fact can tell the host's
        /// object apart.
        /// </summary>
        public readonly BoardSettings Settings = new BoardSettings { RowLimit = 75 };
        /// <summary>
        /// Every PostConfig call is kept, so the fact can check that one update posts exactly once.
        /// </summary>
        public readonly List<PostConfigArgs> Posted = new List<PostConfigArgs>();
        public ConfigContext ConfigContext { get; } = new ConfigContext();
        public event EventHandler<ConfigChangedEventArgs> ConfigurationChanged;
        /// <summary>
        /// Each call builds a new ConfigBuilder over the same Settings object, so parameters from
        /// separate calls all read and write that one object. The builder itself is returned as the
        /// parameter sequence.
        /// </summary>
        public IEnumerable<ConfigParameter> GetConfigurationParameters()
        {
            var builder = new ConfigBuilder(this, ConfigContext);
            builder.AddComponent(Settings);
            return builder;
        }
        public void PostConfig(PostConfigArgs e) { Posted.Add(e); }
        public void RaiseConfigChanged() { ConfigurationChanged?.Invoke(this, ConfigChangedEventArgs.Empty); }
    }

    [Fact]
    public void ConfigEditorShowsAndSetsAnObjectsProperties()
    {
        var form = new Form { Width = 500, Height = 400 };
        var editor = new ConfigEditor2 { Dock = DockStyle.Fill };
        form.Controls.Add(editor);
        var host = new BoardHost();
        // The encoder is registered on the host's context before InitEditor receives the host.
        host.ConfigContext.RegisterXMLEncoder<TimeSpanValue>(v => v.Encode(), t => new TimeSpanValue(t));
        editor.InitEditor("", "", host);
        form.Show();
        try
        {
            T4Grid grid = editor.GridControl;
            // The wait ends once at least five of the six property rows are displayed.
            Pump(() => grid.DisplayRowCount >= 5);
            // Each row is read as its Parameter and Value text, for example Rows=75.
            var shown = grid.Rows.VisibleRows.Select(r => r.GetCellDisplayValue("Parameter") + "=" + r.GetCellDisplayValue("Value")).ToList();
            Assert.Contains(shown, t => t.StartsWith("Rows=75"));
            Assert.Contains(shown, t => t.StartsWith("Title=Quotes"));

            // The parameter comes from a fresh GetConfigurationParameters call, not from the
            // editor. Updating it writes RowLimit and posts one PostConfigArgs whose OldValue is
            // 75.
            ConfigParameter rows = host.GetConfigurationParameters().First(p => p.ParamName == "Rows");
            rows.UpdateValue(40);
            Assert.Equal(40, host.Settings.RowLimit);
            Assert.Equal(75, host.Posted.Single().OldValue);

            // One mouse click on a Boolean's box toggles it.
            GridRow flash = grid.Rows.VisibleRows.First(r => (string)r.GetCellDisplayValue("Parameter") == "Flash");
            Rectangle box = grid.GetCellRect(flash, grid.Columns["Value"]);
            // The editor's grid is a plain T4Grid, so its protected mouse handlers are reached by
            // reflection on Control, with the click at the centre of the Value cell.
            var flags = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic;
            var click = new MouseEventArgs(MouseButtons.Left, 1, box.Left + box.Width / 2, box.Top + box.Height / 2, 0);
            typeof(Control).GetMethod("OnMouseDown", flags).Invoke(grid, new object[] { click });
            typeof(Control).GetMethod("OnMouseUp", flags).Invoke(grid, new object[] { click });
            // Flash starts false, so the wait ends once the click has set it on the host's
            // settings object.
            Pump(() => host.Settings.Flash);
            Assert.True(host.Settings.Flash);

            // A colour value's popup reads its layout from its .resx: it shows with every control inside it.
            var popup = (Form)Activator.CreateInstance(typeof(T4Grid).Assembly.GetType("DALLEDEX.T4Grid.UserEdit.Editors.ColorEditPopupForm"), true);
            // The popup type is found by name in the grid's assembly and created with nonPublic
            // true, so a non-public constructor can be used.
            popup.Show();
            try
            {
                Control[] bars = { popup.Controls["trackBarRed"], popup.Controls["trackBarGreen"], popup.Controls["trackBarBlue"] };
                Assert.True(popup.Controls["buttonOk"].Visible);
                // Contains is tested on whole rectangles, so a control cut off at any edge fails.
                Assert.True(popup.Controls.Cast<Control>().All(c => popup.ClientRectangle.Contains(c.Bounds)));
                Assert.False(bars[0].Bounds.IntersectsWith(bars[1].Bounds) || bars[1].Bounds.IntersectsWith(bars[2].Bounds));
            }
            finally
            {
                popup.Close();
            }
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void MarkupPainterWrapsTextAndFindsAnchors()
    {
        // The markup holds a body background colour, bold text, a line break and one anchor whose
        // href is fills. The other arguments are a font and four colours.
        var painter = new DALLEDEX.T4Grid.TextRendering.MarkupPainter(
            "<body bgcolor=\"#FFFFE0\"><b>Order filled</b> at 4500.25.<br/>See <a href=\"fills\">the fill book</a> for details.</body>",
            new Font("Arial", 10f), Color.White, Color.Black, Color.Blue, Color.Yellow);
        using (var bmp = new Bitmap(400, 200))
        using (Graphics g = Graphics.FromImage(bmp))
        {
            // The second call overwrites minwidth, so the range check applies to the 90-pixel
            // measurement. Wrapping at 90 must give a greater height than at 400.
            Size wide = painter.Meaure(g, new Rectangle(0, 0, 400, 200), out int minwidth);
            Size narrow = painter.Meaure(g, new Rectangle(0, 0, 90, 200), out minwidth);
            Assert.True(narrow.Height > wide.Height, "wrapping to a narrow width adds lines");
            Assert.True(minwidth > 0 && minwidth <= 90);

            // AnchorAt is queried after Paint, scanning the wide layout in steps of 4 pixels
            // across and 2 down. Each distinct href is recorded once, and only the single anchor's
            // href may appear.
            painter.Paint(g, new Rectangle(0, 0, 400, 200), Point.Empty);
            var hrefs = new List<string>();
            for (int y = 0; y < wide.Height; y += 2)
                for (int x = 0; x < wide.Width; x += 4)
                {
                    var anchor = painter.AnchorAt(new Point(x, y));
                    if (!anchor.IsEmpty && !hrefs.Contains(anchor.HRef)) hrefs.Add(anchor.HRef);
                }
            Assert.Equal(new[] { "fills" }, hrefs.ToArray());
            // #FFFFE0 gives red 255, green 255 and blue 224, with full alpha.
            Assert.Equal(Color.FromArgb(255, 255, 255, 224), painter.BodyBgColor);
            Assert.True(painter.AnchorAt(new Point(2, 2)).IsEmpty);
        }
    }

    /// <summary>
    /// Each tick's time falls on one fixed day and hour, so the minute alone orders ticks.
    /// </summary>
    private sealed class Tick
    {
        public readonly DateTime Time;
        public Tick(int minute) { Time = new DateTime(2026, 12, 14, 9, minute, 0); }
    }

    private sealed class TickComparer : IComparer<Tick>, System.Collections.IComparer
    {
        public int Compare(Tick x, Tick y) => x.Time.CompareTo(y.Time);
        public int Compare(object x, object y) => TimeOf(x).CompareTo(TimeOf(y));
        /// <summary>
        /// Accepting a bare DateTime lets searches pass a time key against stored ticks. Any other
        /// type throws InvalidCastException, and a null throws NullReferenceException.
        /// </summary>
        private static DateTime TimeOf(object o) => o is DateTime d ? d : ((Tick)o).Time;
    }

    [Fact]
    public void TreeSetSnapshotKeysRangesAndNeighbours()
    {
        var tree = new DALLEDEX.T4Grid.Types.TreeSetSNP<Tick>(new TickComparer());
        // Ticks are added as 30, 10, 50, 20, 40, yet enumeration is sorted and the indexer reads
        // by sorted position, so tree[2] is 30.
        foreach (int m in new[] { 30, 10, 50, 20, 40 }) tree.Add(new Tick(m));
        DateTime at(int minute) => new DateTime(2026, 12, 14, 9, minute, 0);

        Assert.Equal(new[] { 10, 20, 30, 40, 50 }, tree.Select(t => t.Time.Minute).ToArray());
        Assert.Equal(30, tree[2].Time.Minute);
        // The bounds are DateTime keys, compared through the non-generic Compare. IncludeStartEnd
        // keeps both ends (20, 30, 40); ExcludeStart drops 20.
        Assert.Equal(new[] { 20, 30, 40 }, tree.FindRange(at(20), at(40), DALLEDEX.T4Grid.Types.RangeType.IncludeStartEnd).Select(t => t.Time.Minute).ToArray());
        Assert.Equal(new[] { 30, 40 }, tree.FindRange(at(20), at(40), DALLEDEX.T4Grid.Types.RangeType.ExcludeStart).Select(t => t.Time.Minute).ToArray());
        // These neighbours lie strictly after and before the key, so the tick at 30 itself is
        // skipped.
        Assert.Equal(40, tree.FindNextItem(at(30)).Time.Minute);
        Assert.Equal(20, tree.FindPreviousItem(at(30)).Time.Minute);

        // Minute 35 is not held, so the call returns 2 (the index of 30) and near holds just index
        // 3 (the 40 above). For the held key 40, it returns index 3 and near stays empty.
        int found = DALLEDEX.T4Grid.Types.TreeSetSNP.IndexOfOrNearest<Tick, DateTime>(tree, at(35), out var near);
        Assert.Equal(2, found);
        Assert.Equal(3, near.Start);
        Assert.Equal(3, near.End);
        Assert.Equal(3, DALLEDEX.T4Grid.Types.TreeSetSNP.IndexOfOrNearest<Tick, DateTime>(tree, at(40), out near));
        Assert.True(near.IsEmpty);

        // The snapshot is taken before the changes: removing the first tick and adding minute 5
        // alter only the tree. Both must still pass ValidateTree.
        var snapshot = tree.GetSnapshot();
        tree.Remove(tree[0]);
        tree.Add(new Tick(5));
        Assert.Equal(new[] { 10, 20, 30, 40, 50 }, snapshot.Select(t => t.Time.Minute).ToArray());
        Assert.Equal(new[] { 5, 20, 30, 40, 50 }, tree.Select(t => t.Time.Minute).ToArray());
        Assert.True(snapshot.ValidateTree() && tree.ValidateTree());
    }

    [Fact]
    public void GridScrollsToARowOutOfView()
    {
        var grid = NewGridOnForm(out Form form);
        try
        {
            grid.AsyncMode = AsyncMode.Syncronous;
            var rows = new List<GridRow>();
            for (int i = 0; i < 200; i++)
            {
                rows.Add(grid.AddRow(new object[] { "C" + i, 100m + i, "CME" }));
            }
            var bmp = new Bitmap(grid.Width, grid.Height);
            grid.DrawToBitmap(bmp, new Rectangle(0, 0, grid.Width, grid.Height));
            Assert.Equal("C0", (string)grid.GetTopViewportRow()[0]);

            // C150 at the top of the viewport, with C151 also displayed, shows that the scroll
            // moved a far row into view.
            grid.ScrollToRow(rows[150], ScrollToRowMethod.Top);
            Assert.Equal("C150", (string)grid.GetTopViewportRow()[0]);
            Assert.Contains(grid.GetDisplayedRows(), r => (string)r[0] == "C151");
            grid.DrawToBitmap(bmp, new Rectangle(0, 0, grid.Width, grid.Height));
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void MatrixBuilderFillsAGridWithBorderedCells()
    {
        var grid = NewGridOnForm(out Form form);
        try
        {
            grid.AsyncMode = AsyncMode.Syncronous;
            // The column IDs become the grid's column names. Each CellTextItem gives text, row and
            // column, so the cells span rows 0 to 1 and columns 0 to 2.
            var matrix = new DALLEDEX.T4Grid.Matrix.MatrixBuilder();
            matrix.SetColumnIDs(new[] { "Strike", "Call", "Put" });
            matrix.SetCellValue(new DALLEDEX.T4Grid.Matrix.CellTextItem("4500", 0, 0));
            matrix.SetCellValue(new DALLEDEX.T4Grid.Matrix.CellTextItem("12.25", 0, 1));
            matrix.SetCellValue(new DALLEDEX.T4Grid.Matrix.CellTextItem("9.50", 1, 2));
            // The thick box runs from cell (0, 0) to cell (1, 2). The top-left cell gets thick top
            // and left borders, and the bottom-right cell thick bottom and right ones.
            matrix.SetBoxBorders(DALLEDEX.T4Grid.Matrix.BorderStyle.Thick, 0, 0, 1, 2);
            matrix.UpdateGrid(grid);

            // UpdateGrid replaces the fixture's three columns with the matrix columns and fills
            // two rows. Assert.Same checks that the cells hold the very Thick instance, by
            // reference.
            Assert.Equal(2, grid.RowCount);
            Assert.Equal(new[] { "Strike", "Call", "Put" }, grid.Columns.Cast<GridColumn>().Select(c => c.Name).ToArray());
            var top = (DALLEDEX.T4Grid.Matrix.CellItem)grid.Rows[0][0];
            var bottomright = (DALLEDEX.T4Grid.Matrix.CellItem)grid.Rows[1][2];
            Assert.Equal("4500", top.Text);
            Assert.Same(DALLEDEX.T4Grid.Matrix.BorderStyle.Thick, top.Borders.Top);
            Assert.Same(DALLEDEX.T4Grid.Matrix.BorderStyle.Thick, top.Borders.Left);
            Assert.Same(DALLEDEX.T4Grid.Matrix.BorderStyle.Thick, bottomright.Borders.Bottom);
            Assert.Same(DALLEDEX.T4Grid.Matrix.BorderStyle.Thick, bottomright.Borders.Right);
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void TransparentColourSettingLoadsBackTransparent()
    {
        Color clear = Color.Transparent;
        // Transparent has alpha 0, and comparing ToArgb checks that alpha survives as well as the
        // colour channels.
        Assert.Equal(clear.ToArgb(), ((Color)XmlUtil.DecodeXmlValue(typeof(Color), XmlUtil.EncodeXmlValue(clear))).ToArgb());
    }

    [Fact]
    public void EmptyNullableSettingIsWrittenEmptyAndLoadsBackEmpty()
    {
        double? none = null;
        // A null double? encodes to an empty string, and decoding that string as double? gives
        // null again.
        Assert.Equal("", XmlUtil.EncodeXmlValue(none));
        Assert.Null(XmlUtil.DecodeXmlValue(typeof(double?), XmlUtil.EncodeXmlValue(none)));
    }

    /// <summary>
    /// The attribute sets UserDefaults, and the next fact saves and applies defaults for this type;
    /// LineColor starts Blue.
    /// </summary>
    [Configurable("Line", "A drawn line.", UserDefaults = true)]
    public sealed class LineSettings : IConfigurable
    {
        [PropertyConfig("Line Color", "Colour of the line.")]
        public Color LineColor { get; set; } = Color.Blue;

        public string ObjectName => "Line";
        public string ObjectId => "L";
        public string Category => "Line";
        public bool FilterProperty(string propertyname) => false;
        public bool IsEnabled(string propertyname) => true;
    }

    [Fact]
    public void SavedUserDefaultAppliesToANewObject()
    {
        var defaults = new UserDefaultsManager();
        // Red is saved as the default. The new object starts Blue from its initializer, then
        // SetObjectDefaults overwrites it with Red.
        defaults.SaveAsDefault(new LineSettings { LineColor = Color.Red });
        var fresh = new LineSettings();
        defaults.SetObjectDefaults(fresh);
        Assert.Equal(Color.Red, fresh.LineColor);
    }

    [Fact]
    public void TreeSetFindsAroundAKeyItDoesNotHold()
    {
        var tree = new DALLEDEX.T4Grid.Types.TreeSetSNP<Tick>(new TickComparer());
        foreach (int m in new[] { 30, 10, 50, 20, 40 }) tree.Add(new Tick(m));
        DateTime at(int minute) => new DateTime(2026, 12, 14, 9, minute, 0);

        // With 35 not held, the neighbours are the nearest held ticks, 40 after and 30 before.
        // Between 25 and 45 lie only 30 and 40; Extended also takes the nearest tick outside each
        // bound, 20 and 50.
        Assert.Equal(40, tree.FindNextItem(at(35)).Time.Minute);
        Assert.Equal(30, tree.FindPreviousItem(at(35)).Time.Minute);
        Assert.Equal(new[] { 30, 40 }, tree.FindRange(at(25), at(45), DALLEDEX.T4Grid.Types.RangeType.IncludeStartEnd).Select(t => t.Time.Minute).ToArray());
        Assert.Equal(new[] { 20, 30, 40, 50 }, tree.FindRange(at(25), at(45), DALLEDEX.T4Grid.Types.RangeType.Extended).Select(t => t.Time.Minute).ToArray());
    }

    [Fact]
    public void RowGroupingKeepsTheGroupsOfAnUnsortedFirstColumnTogether()
    {
        var form = new Form { Width = 500, Height = 300 };
        // GroupMode is set before any column exists, and the grouped columns arrive already
        // flagged through AddColumns.
        var grid = new T4Grid { Dock = DockStyle.Fill, AsyncMode = AsyncMode.Syncronous, GroupMode = GroupMode.RowGrouping };
        form.Controls.Add(grid);
        form.Show();
        try
        {
            // Exchange is grouped first, then Price descending. The array order is Contract,
            // Exchange, Price, while the data indexes are 0, 2 and 1.
            grid.AddColumns(new[] {
                new GridColumn("Contract", "Contract", 0, FormatType.None, "", true, 100),
                new GridColumn("Exchange", "Exchange", 2, FormatType.None, "", true, 80) { IsGrouped = true },
                new GridColumn("Price", "Price", 1, FormatType.Numeric, "{0:0.00}", true, 80) { IsGrouped = true, SortDirection = SortDirection.Descending } });
            grid.AddRow(new object[] { "ESZ6", 4500.25m, "CME" });
            grid.AddRow(new object[] { "CLF7", 5000.10m, "NYMEX" });
            grid.AddRow(new object[] { "NQZ6", 15800.5m, "CME" });
            grid.AddRow(new object[] { "GCG7", 20100.3m, "COMEX" });

            // CLF7's 5000.10 now tops ESZ6's price, yet CLF7 stays last: rows stay together by
            // exchange, with the shared exchange first.
            Assert.Equal(new[] { "NQZ6", "ESZ6", "GCG7", "CLF7" }, Shown(grid));
            Group cme = grid.Groups.First();
            // The first group has one subgroup per price. Their prices are sorted here, so the
            // check does not depend on subgroup order.
            Assert.Equal(new[] { 15800.5m, 4500.25m }, cme.Groups.Select(g => (decimal)g.GroupRow[1]).OrderByDescending(p => p).ToArray());
            Assert.False(grid.ComputeHitInfo(new Point(-5, -5)).InGroupHeader);
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void FrozenColumnDroppedOnAScrollableColumnStaysFrozen()
    {
        var form = new Form { Width = 500, Height = 300 };
        var grid = new ClickGrid { Dock = DockStyle.Fill, AsyncMode = AsyncMode.Syncronous };
        form.Controls.Add(grid);
        // Contract is fixed at the left and Exchange at the right, so Price is the only scrollable
        // column.
        grid.AddColumn(new GridColumn("Contract", "Contract", 0, FormatType.None, "", true, 100) { FixedLocation = ColumnFixedLocation.Left });
        grid.AddColumn(new GridColumn("Price", "Price", 1, FormatType.Numeric, "{0:0.00}", true, 80));
        grid.AddColumn(new GridColumn("Exchange", "Exchange", 2, FormatType.None, "", true, 80) { FixedLocation = ColumnFixedLocation.Right });
        form.Show();
        try
        {
            GridRow row = grid.AddRow(new object[] { "ESZ6", 4500.25m, "CME" });
            Rectangle price = grid.GetCellRect(row, grid.Columns["Price"]);
            // Each fixed column's header is dropped 40 pixels into Price. Its cell rectangle must
            // stay the same, so the column did not move.
            foreach (string name in new[] { "Contract", "Exchange" })
            {
                Rectangle cell = grid.GetCellRect(row, grid.Columns[name]);
                grid.Drag(new Point(cell.Left + 20, 5), new Point(price.Left + 40, 5));
                Assert.Equal(cell, grid.GetCellRect(row, grid.Columns[name]));
            }
        }
        finally
        {
            form.Close();
        }
    }

    private sealed class PositionsAdapter : StackedGridDataAdapter
    {
        // the accounts' position lists, indexed by the parent's address as the front-end's adapters do
        public readonly List<List<string>> Accounts = new List<List<string>> { new List<string>() };
        public List<string> Positions => Accounts[0];
        public override int GetLevelCount() => 2;
        public override int GetRecordCount(int level) => 2;
        public override int GetRowUpdateCounterIndex(int level) => -1;
        public override int GetRowUpdateCounter(RowAddress rowAddress) => 0;
        public override int GetRowCount(RowAddress parentAddress) => parentAddress.IsEmpty ? Accounts.Count : Accounts[parentAddress[0]].Count;
        /// <summary>
        /// An account's ID comes from its index, so index 0 is ACC1. A position's ID is its string
        /// in the list.
        /// </summary>
        public override object GetRowID(RowAddress rowAddress) => rowAddress.Length == 1 ? "ACC" + (rowAddress[0] + 1) : Accounts[rowAddress[0]][rowAddress[1]];
        /// <summary>
        /// Column 1 gets the address length: 1 for an account, 2 for a position.
        /// </summary>
        public override void UpdateRowData(RowAddress rowAddress, object[] data) { data[0] = GetRowID(rowAddress); data[1] = rowAddress.Length; }
        public override string NoRowText(int level) => "No Positions";
        /// <summary>
        /// Appends to the first account's list, then calls MarkUpdated. After Accounts.Clear there
        /// is no list at index 0, so Positions throws ArgumentOutOfRangeException.
        /// </summary>
        public void Add(string position) { Positions.Add(position); MarkUpdated(); }
    }

    [Fact]
    public void StackedGridViewShowsNoRowsTextUntilRowsArrive()
    {
        var form = new Form { Width = 500, Height = 300 };
        var view = new StackedGridView { Dock = DockStyle.Fill };
        form.Controls.Add(view);
        form.Show();
        try
        {
            view.SetColumns(0, new[] { new StackedGridColumn("Account", "Account", 0) }, ColumnHeaderOptions.None);
            var net = new StackedGridColumn("Net", "Net", 1);
            view.SetColumns(1, new[] { new StackedGridColumn("Contract", "Contract", 0), net }, ColumnHeaderOptions.None);
            // Level 1 is sorted by Net ascending before any data arrives.
            view.SortColumn(net, 1, SortDirection.Ascending, false);
            var adapter = new PositionsAdapter();
            view.SetDataAdapter(adapter);
            Pump(() => view.GetDisplayedRows().Count == 1);
            view.ExpandAll();
            // Joins the first account's child rows. An empty child row contributes the formatted
            // text of the first level-1 column, any other row its RowID, and a null ChildRows
            // gives an empty string.
            Func<string> positions = () => string.Join(",", (view.GetDisplayedRows()[0].ChildRows ?? new List<StackedGridViewRow>()).Select(r => r.IsEmpty ? r.GetFormattedCellText(view.GetColumns(1).First()) : (string)r.RowID));
            // The wait ends once any child text appears, and that text must be the no-rows text.
            Pump(() => positions() != "");
            Assert.Equal("No Positions", positions());

            // Adding a position must replace the no-rows row with the position itself.
            adapter.Add("ESZ6");
            Pump(() => positions() == "ESZ6");
            Assert.Equal("ESZ6", positions());
        }
        finally
        {
            form.Close();
        }
    }

    [Fact]
    public void StackedGridViewSnapshotOfAnEmptyGridAsksNoChildrenOfItsNoRowsText()
    {
        // the snapshot (exports) expands every row: a no-rows row has no address in the adapter's lists
        var view = new StackedGridView();
        view.SetColumns(0, new[] { new StackedGridColumn("Account", "Account", 0) }, ColumnHeaderOptions.None);
        view.SetColumns(1, new[] { new StackedGridColumn("Contract", "Contract", 0) }, ColumnHeaderOptions.None);
        var adapter = new PositionsAdapter();
        // Clearing removes even the first account's list, so the root reports zero rows and the
        // view is never shown on a form.
        adapter.Accounts.Clear();
        view.SetDataAdapter(adapter);
        Assert.Empty(view.GetRowSnapshot(false));
    }
}
