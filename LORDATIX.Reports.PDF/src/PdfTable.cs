using System;
using LORDATIX.UI.Win;

namespace LORDATIX.Reports.PDF
{
    /// <summary>
    /// Holds the grid a report lays its tables out in before <see cref="PdfDocument.AddTable"/> draws
    /// them. Reset starts again from a new grid, so nothing of the previous table's columns, styles and
    /// sizes remains.
    /// </summary>
    public class PdfTable : IDisposable
    {
        public PdfTable()
        {
            GridEx = new GridEx();
        }

        public GridEx GridEx { get; private set; }

        public void Reset()
        {
            GridEx?.Dispose();
            GridEx = new GridEx();
        }

        public void Dispose()
        {
            GridEx?.Dispose();
            GridEx = null;
        }
    }
}
