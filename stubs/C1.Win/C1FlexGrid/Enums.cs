// Stand-in for ComponentOne C1FlexGrid for WinForms (C1.Win.C1FlexGrid): the enums, event arguments
// and delegates its callers in this repository name.
using System;

namespace C1.Win.C1FlexGrid
{
    public enum AllowDraggingEnum { None, Columns, Rows, Both }
    public enum AllowResizingEnum { None, Columns, Rows, Both }
    public enum AllowSortingEnum { None, SingleColumn, MultiColumn }
    public enum DrawModeEnum { Normal, OwnerDraw }
    public enum HighLightEnum { Never, Always, WithFocus }
    public enum SelectionModeEnum { Default, Cell, CellRange, Row, RowRange, Column, ColumnRange, ListBox }
    public enum TextAlignEnum
    {
        LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom,
        RightTop, RightCenter, RightBottom, GeneralTop, GeneralCenter, GeneralBottom
    }
    /// <summary>
    /// Only seven styles are named here; ComponentOne's CellStyleEnum has more, such as Subtotal0
    /// to Subtotal5, which code using this stub cannot name.
    /// </summary>
    public enum CellStyleEnum { Normal, Alternate, Fixed, Highlight, Focus, EmptyArea, GrandTotal }

    [Flags]
    public enum SortFlags { None = 0, Ascending = 1, Descending = 2 }

    public class SortColEventArgs : EventArgs
    {
        public SortColEventArgs(int col, SortFlags order) { Col = col; Order = order; }
        public int Col { get; }
        public SortFlags Order { get; }
        public bool Handled { get; set; }
    }

    public delegate void SortColEventHandler(object sender, SortColEventArgs e);
}

namespace C1.Win.C1FlexGrid.Util.BaseControls
{
    public enum BorderStyleEnum { None, FixedSingle, Fixed3D, Light3D }
}
