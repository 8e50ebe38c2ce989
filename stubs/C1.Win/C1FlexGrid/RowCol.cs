// Stand-in for ComponentOne C1FlexGrid for WinForms (C1.Win.C1FlexGrid): rows, columns and their
// collections (Rows/Cols with Count, Fixed, DefaultSize, indexers).
using System;
using System.Collections;
using System.Collections.Generic;

namespace C1.Win.C1FlexGrid
{
    public abstract class RowCol
    {
        internal readonly C1FlexGrid Grid;
        private bool _visible = true;
        private int _size = -1;
        private TextAlignEnum? _alignFixed;

        internal RowCol(C1FlexGrid grid) { Grid = grid; }

        public int Index { get; internal set; }
        public object UserData { get; set; }

        public bool Visible
        {
            get { return _visible; }
            set { if (_visible != value) { _visible = value; Grid.LayoutChanged(); } }
        }

        /// <summary>Alignment of the cells of this row/column that lie in the fixed area.</summary>
        public TextAlignEnum TextAlignFixed
        {
            get { return _alignFixed ?? Grid.Styles.Fixed.TextAlign; }
            set { _alignFixed = value; Grid.Invalidate(); }
        }

        internal bool HasTextAlignFixed => _alignFixed.HasValue;

        /// <summary>Size set on the row/column; -1 means the collection's DefaultSize.</summary>
        internal int Size
        {
            get { return _size; }
            set { _size = value; Grid.LayoutChanged(); }
        }

        internal abstract int DefaultSize { get; }
        internal int SizeDisplay => _size < 0 ? DefaultSize : _size;
    }

    public class Row : RowCol
    {
        internal Row(C1FlexGrid grid) : base(grid) { }
        public int Height { get { return Size; } set { Size = value; } }
        public int HeightDisplay { get { return Visible ? SizeDisplay : 0; } set { Size = value; } }
        internal override int DefaultSize => Grid.Rows.DefaultSize;
        /// <summary>Top edge in grid coordinates, not moved by scrolling.</summary>
        public int Top => Grid.Rows.Offset(Index);
        public int Bottom => Top + HeightDisplay;
        public object this[int col] { get { return Grid[Index, col]; } set { Grid[Index, col] = value; } }
        public object this[string col] { get { return Grid[Index, col]; } set { Grid[Index, col] = value; } }
        /// <summary>The bound record shown in this row, or null.</summary>
        public object DataSource => Grid.RecordAt(Index);
    }

    public class Column : RowCol
    {
        private string _name = string.Empty;
        private TextAlignEnum? _align;

        internal Column(C1FlexGrid grid) : base(grid) { }

        public string Name { get { return _name; } set { _name = value ?? string.Empty; } }
        public string Caption { get; set; }
        public Type DataType { get; set; }
        public string Format { get; set; } = string.Empty;
        public bool AllowSorting { get; set; } = true;
        public int Width { get { return Size; } set { Size = value; } }
        public int WidthDisplay { get { return Visible ? SizeDisplay : 0; } set { Size = value; } }
        internal override int DefaultSize => Grid.Cols.DefaultSize;
        /// <summary>Left edge in grid coordinates, not moved by scrolling.</summary>
        public int Left => Grid.Cols.Offset(Index);
        public int Right => Left + WidthDisplay;

        /// <summary>Alignment of the scrollable cells of this column; unset, the Normal style's.</summary>
        public TextAlignEnum TextAlign
        {
            get { return _align ?? Grid.Styles.Normal.TextAlign; }
            set { _align = value; Grid.Invalidate(); }
        }
    }

    public abstract class RowColCollection<T> : IEnumerable<T> where T : RowCol
    {
        internal readonly List<T> Items = new List<T>();
        internal readonly C1FlexGrid Grid;
        private int _fixed;
        private int _defaultSize;

        internal RowColCollection(C1FlexGrid grid, int defaultSize) { Grid = grid; _defaultSize = defaultSize; }

        protected abstract T Create();

        public T this[int index] => Items[index];

        public int Count
        {
            get { return Items.Count; }
            set
            {
                if (value < 0) throw new ArgumentOutOfRangeException(nameof(value));
                SetCount(value);
                if (_fixed > value) _fixed = value;
                Grid.LayoutChanged();
            }
        }

        public int Fixed
        {
            get { return _fixed; }
            set
            {
                if (value < 0) throw new ArgumentOutOfRangeException(nameof(value));
                if (value > Items.Count) SetCount(value);
                _fixed = value;
                Grid.LayoutChanged();
            }
        }

        public int DefaultSize
        {
            get { return _defaultSize; }
            set { _defaultSize = value; Grid.LayoutChanged(); }
        }

        internal void SetCount(int count)
        {
            while (Items.Count > count) Items.RemoveAt(Items.Count - 1);
            while (Items.Count < count) { var item = Create(); item.Index = Items.Count; Items.Add(item); }
        }

        /// <summary>Sum of the displayed sizes of the items before index.</summary>
        internal int Offset(int index)
        {
            int pos = 0;
            for (int i = 0; i < index && i < Items.Count; i++) pos += Items[i].Visible ? Items[i].SizeDisplay : 0;
            return pos;
        }

        internal int FixedExtent => Offset(_fixed);
        internal int Extent => Offset(Items.Count);

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RowCollection : RowColCollection<Row>
    {
        internal RowCollection(C1FlexGrid grid) : base(grid, 20) { }
        protected override Row Create() => new Row(Grid);
    }

    public class ColumnCollection : RowColCollection<Column>
    {
        internal ColumnCollection(C1FlexGrid grid) : base(grid, 100) { }
        protected override Column Create() => new Column(Grid);

        public Column this[string name]
        {
            get
            {
                int i = IndexOf(name);
                if (i < 0) throw new ArgumentException("No column named '" + name + "'.", nameof(name));
                return Items[i];
            }
        }

        public int IndexOf(string name)
        {
            for (int i = 0; i < Items.Count; i++)
                if (string.Equals(Items[i].Name, name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }

        public bool Contains(string name) => IndexOf(name) >= 0;
    }
}
