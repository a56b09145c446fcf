using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX.T4Grid;
using Xunit;

public class GridTests
{
    private sealed class PriceAbove : IRowFilter
    {
        private readonly decimal mLimit;
        public PriceAbove(decimal limit) { mLimit = limit; }
        public bool IsFiltered(GridRow row) { return (decimal)row[1] <= mLimit; }
    }

    private static void Pump(Func<bool> done)
    {
        DateTime until = DateTime.UtcNow.AddSeconds(5);
        while (!done() && DateTime.UtcNow < until)
        {
            Application.DoEvents();
            System.Threading.Thread.Sleep(10);
        }
    }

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
            Pump(() => grid.DisplayRowCount == 4);
            Assert.Equal(4, grid.DisplayRowCount);

            grid.SortColumn(grid.Columns["Price"], SortDirection.Descending, false);
            Assert.Equal(new[] { "GCG7", "NQZ6", "ESZ6", "CLF7" }, Shown(grid));
            Assert.Equal("20100.30", grid.Rows.VisibleRows[0].GetCellDisplayValue("Price"));

            grid.GroupMode = GroupMode.RowGrouping;
            grid.Columns["Exchange"].IsGrouped = true;
            Assert.Equal(new[] { "NQZ6", "ESZ6", "GCG7", "CLF7" }, Shown(grid));
            var cme = grid.GetGroupRows(grid.Rows.VisibleRows[0], 0);
            Assert.Equal(2, cme.Length);

            grid.SetRowFilter(new PriceAbove(3000m));
            Assert.Equal(new[] { "NQZ6", "ESZ6", "GCG7" }, Shown(grid));
            Assert.Equal(4, grid.RowCount);
        }
        finally
        {
            form.Close();
        }
    }
}
