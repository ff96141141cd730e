// Stand-in for Telerik Reporting's table item (Telerik.Reporting: Table, TableBody, TableGroup and the body rows and columns).
using System.Collections.Generic;
using Telerik.Reporting.Drawing;

namespace Telerik.Reporting
{
    /// <summary>
    /// A grid bound to its own DataSource. Row groups map, leaf by leaf, onto the body rows; a group with a
    /// grouping repeats its rows for every data row. Column groups with a ReportItem give the header row.
    /// </summary>
    public class Table : ReportItem
    {
        public object DataSource { get; set; }
        public TableBody Body { get; } = new TableBody();
        public List<TableGroup> ColumnGroups { get; } = new List<TableGroup>();
        public List<TableGroup> RowGroups { get; } = new List<TableGroup>();
        public List<Filter> Filters { get; } = new List<Filter>();
    }

    public class TableGroup
    {
        public string Name { get; set; }
        public ReportItem ReportItem { get; set; }
        public List<TableGroup> ChildGroups { get; } = new List<TableGroup>();
        public List<Grouping> Groupings { get; } = new List<Grouping>();
    }

    public class TableBodyColumn
    {
        public TableBodyColumn(Unit width) { Width = width; }

        public Unit Width { get; set; }
    }

    public class TableBodyRow
    {
        public TableBodyRow(Unit height) { Height = height; }

        public Unit Height { get; set; }
    }

    public class TableBody
    {
        internal sealed class Cell
        {
            internal int Row, Column, RowSpan, ColumnSpan;
            internal ReportItem Item;
        }

        internal readonly List<Cell> Cells = new List<Cell>();

        public List<TableBodyColumn> Columns { get; } = new List<TableBodyColumn>();
        public List<TableBodyRow> Rows { get; } = new List<TableBodyRow>();

        public void SetCellContent(int rowIndex, int columnIndex, ReportItem item) => SetCellContent(rowIndex, columnIndex, item, 1, 1);

        public void SetCellContent(int rowIndex, int columnIndex, ReportItem item, int rowSpan, int columnSpan)
        {
            Cells.RemoveAll(c => c.Row == rowIndex && c.Column == columnIndex);
            Cells.Add(new Cell { Row = rowIndex, Column = columnIndex, Item = item, RowSpan = rowSpan, ColumnSpan = columnSpan });
        }
    }
}
