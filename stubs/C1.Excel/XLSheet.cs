// Stand-in for ComponentOne C1.Excel sheets, cells, rows and columns: only the members the reports
// call. Cells live in memory until C1XLBook.Save hands them to NPOI.
using System.Collections.Generic;

namespace C1.Excel
{
    /// <summary>A worksheet; reading or writing a cell extends Rows and Columns to reach it.</summary>
    public class XLSheet
    {
        private readonly Dictionary<long, XLCell> cells = new Dictionary<long, XLCell>();

        internal XLSheet(C1XLBook book, string name)
        {
            Book = book;
            Name = name;
            Rows = new XLRowCollection();
            Columns = new XLColumnCollection();
        }

        public C1XLBook Book { get; }

        public string Name { get; set; }

        public XLRowCollection Rows { get; }

        public XLColumnCollection Columns { get; }

        public XLCell this[int row, int column]
        {
            get
            {
                Rows.Extend(row + 1);
                Columns.Extend(column + 1);
                long key = ((long)row << 20) | (uint)column;
                if (!cells.TryGetValue(key, out XLCell cell)) cells[key] = cell = new XLCell();
                return cell;
            }
        }

        internal XLCell Find(int row, int column)
        {
            cells.TryGetValue(((long)row << 20) | (uint)column, out XLCell cell);
            return cell;
        }
    }

    public class XLCell
    {
        /// <summary>String, number, Boolean or DateTime; Nothing leaves the cell empty.</summary>
        public object Value { get; set; }

        /// <summary>The cell's own style; Nothing uses the row's, then the column's.</summary>
        public XLStyle Style { get; set; }
    }

    public class XLRow
    {
        public XLStyle Style { get; set; }
    }

    public class XLColumn
    {
        public XLStyle Style { get; set; }

        /// <summary>Width in twips; below zero keeps the default width.</summary>
        public int Width { get; set; } = -1;
    }

    public class XLRowCollection
    {
        private readonly List<XLRow> rows = new List<XLRow>();

        public int Count { get { return rows.Count; } }

        public XLRow this[int index] { get { Extend(index + 1); return rows[index]; } }

        internal void Extend(int count) { while (rows.Count < count) rows.Add(new XLRow()); }
    }

    public class XLColumnCollection
    {
        private readonly List<XLColumn> columns = new List<XLColumn>();

        public int Count { get { return columns.Count; } }

        public XLColumn this[int index] { get { Extend(index + 1); return columns[index]; } }

        internal void Extend(int count) { while (columns.Count < count) columns.Add(new XLColumn()); }
    }
}
