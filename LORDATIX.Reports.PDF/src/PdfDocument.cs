using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using C1.Win.C1FlexGrid;
using PdfSharp;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace LORDATIX.Reports.PDF
{
    /// <summary>
    /// A paged report (US Letter) written top to bottom with a cursor. Every Add... call places its
    /// element at the cursor without moving it; <see cref="CurrentArea"/> then holds the element's
    /// area and <see cref="MoveDown"/> moves the cursor below it. An element that does not fit in
    /// what is left of the page starts a new page (paragraphs and tables break line by line and row
    /// by row). Positions and sizes are in points (1/72 inch), relative to the page margins.
    /// Headers and footers are collected and written onto every page by <see cref="AddFooters"/>.
    /// </summary>
    public class PdfDocument : IDisposable
    {
        private const double PointsPerInch = 72.0;
        private const double CellPadding = 3.0;
        private const double KeepWithNextSpace = 72.0;
        private const string FontFamily = "Arial";

        private readonly PdfSharp.Pdf.PdfDocument _document = new PdfSharp.Pdf.PdfDocument();
        private readonly double _margin;
        private readonly List<IDisposable> _resources = new List<IDisposable>();
        private readonly List<Tuple<string, StringAlignment>> _headers = new List<Tuple<string, StringAlignment>>();
        private readonly List<Tuple<string, StringAlignment>> _footers = new List<Tuple<string, StringAlignment>>();
        private readonly List<Tuple<XImage, StringAlignment, double, bool>> _headerImages = new List<Tuple<XImage, StringAlignment, double, bool>>();
        private PdfPage _page;
        private XGraphics _gfx;
        private double _x, _y;
        private bool _disposed;

        static PdfDocument()
        {
            // PDFsharp finds no fonts by itself outside Windows; a resolver set by another part is kept.
            if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new PdfFontResolver();
        }

        /// <param name="marginInches">The margin on all four sides of every page.</param>
        public PdfDocument(float marginInches)
        {
            _margin = marginInches * PointsPerInch;
        }

        public string Title
        {
            get { return _document.Info.Title; }
            set { _document.Info.Title = value; }
        }

        /// <summary>The area of the element added last, relative to the margins of its page.</summary>
        public RectangleF CurrentArea { get; private set; }

        private double ContentWidth => _page.Width.Point - 2 * _margin;
        private double ContentHeight => _page.Height.Point - 2 * _margin;
        private double SpaceLeft => ContentHeight - _y;

        /// <summary>Starts a new page; the cursor goes to its top left corner.</summary>
        public void AddPage()
        {
            _gfx?.Dispose();
            _page = _document.AddPage();
            _page.Size = PageSize.Letter;
            _gfx = XGraphics.FromPdfPage(_page);
            _x = 0;
            _y = 0;
            CurrentArea = RectangleF.Empty;
        }

        private void EnsurePage()
        {
            if (_page == null) AddPage();
        }

        /// <summary>Continues on a new page at the cursor's horizontal position.</summary>
        private void BreakPage()
        {
            double x = _x;
            AddPage();
            _x = x;
        }

        /// <summary>Moves the cursor below the element added last.</summary>
        public void MoveDown()
        {
            _y += CurrentArea.Height;
        }

        /// <summary>Moves the cursor by dx, dy points.</summary>
        public void Move(float dx, float dy)
        {
            _x += dx;
            _y += dy;
        }

        public void AddParagraph(string text, eStyle style)
        {
            AddParagraph(text, style, false);
        }

        /// <summary>
        /// Writes the text at the cursor, wrapped to the width left of the margin. With keepWithNext
        /// the paragraph starts a new page when less than an inch would be left below it for what
        /// follows.
        /// </summary>
        public void AddParagraph(string text, eStyle style, bool keepWithNext)
        {
            EnsurePage();
            XFont font = CreateFont(style);
            double indent = style == eStyle.Bullet ? 12 : 0;
            double lineHeight = font.GetHeight();
            var lines = WrapText(text ?? string.Empty, font, ContentWidth - _x - indent);
            if (_y > 0 && (lines.Count * lineHeight > SpaceLeft || (keepWithNext && lines.Count * lineHeight + KeepWithNextSpace > SpaceLeft)))
                BreakPage();

            double top = _y, y = _y;
            for (int i = 0; i < lines.Count; i++)
            {
                if (y > 0 && y + lineHeight > ContentHeight)
                {
                    BreakPage();
                    top = y = 0;
                }
                if (i == 0 && style == eStyle.Bullet)
                    _gfx.DrawEllipse(XBrushes.Black, _margin + _x + 2, _margin + y + lineHeight / 2 - 2, 4, 4);
                _gfx.DrawString(lines[i], font, XBrushes.Black, _margin + _x + indent, _margin + y, XStringFormats.TopLeft);
                y += lineHeight;
            }
            _y = top;
            double width = lines.Count == 0 ? 0 : lines.Max(l => _gfx.MeasureString(l, font).Width) + indent;
            CurrentArea = new RectangleF((float)_x, (float)top, (float)width, (float)(y - top));
        }

        private static XFont CreateFont(eStyle style)
        {
            switch (style)
            {
                case eStyle.Heading: return new XFont(FontFamily, 16, XFontStyleEx.Bold);
                case eStyle.Title: return new XFont(FontFamily, 14, XFontStyleEx.Bold);
                case eStyle.SubTitle: return new XFont(FontFamily, 12, XFontStyleEx.Bold);
                case eStyle.Bullet: return new XFont(FontFamily, 11, XFontStyleEx.Bold);
                default: return new XFont(FontFamily, 10, XFontStyleEx.Regular);
            }
        }

        /// <summary>Splits text at its line breaks and wraps each line at word boundaries to width.</summary>
        private List<string> WrapText(string text, XFont font, double width)
        {
            var result = new List<string>();
            foreach (string line in text.Replace("\r\n", "\n").Split('\n'))
            {
                string current = string.Empty;
                foreach (string word in line.Split(' '))
                {
                    string candidate = current.Length == 0 ? word : current + " " + word;
                    if (current.Length > 0 && _gfx.MeasureString(candidate, font).Width > width)
                    {
                        result.Add(current);
                        current = word;
                    }
                    else current = candidate;
                }
                result.Add(current);
            }
            return result;
        }

        /// <summary>
        /// Draws the image at the cursor at its own resolution, scaled down to the width left of the
        /// margin (and to one page height); center places it in the middle of the page width.
        /// </summary>
        public void AddImage(Image image, bool center)
        {
            EnsurePage();
            XImage ximage = ToXImage(image);
            double width = image.Width * PointsPerInch / (image.HorizontalResolution > 0 ? image.HorizontalResolution : 96);
            double height = image.Height * PointsPerInch / (image.VerticalResolution > 0 ? image.VerticalResolution : 96);
            double x = center ? Math.Max(0, (ContentWidth - width) / 2) : _x;
            double scale = Math.Min(1.0, Math.Min((ContentWidth - x) / width, ContentHeight / height));
            width *= scale;
            height *= scale;
            if (_y > 0 && height > SpaceLeft) BreakPage();
            _gfx.DrawImage(ximage, _margin + x, _margin + _y, width, height);
            CurrentArea = new RectangleF((float)x, (float)_y, (float)width, (float)height);
        }

        private XImage ToXImage(Image image)
        {
            var stream = new MemoryStream();
            image.Save(stream, ImageFormat.Png);
            stream.Position = 0;
            XImage ximage = XImage.FromStream(stream);
            _resources.Add(ximage);
            _resources.Add(stream);
            return ximage;
        }

        /// <summary>
        /// Draws the grid's visible columns at the cursor: its fixed rows as header (repeated on every
        /// page the table runs onto), then its data rows as the grid displays them (column formats),
        /// with the grid's column widths (scaled down to the width left) and text alignments.
        /// </summary>
        public void AddTable(C1FlexGrid grid)
        {
            EnsurePage();
            var font = new XFont(FontFamily, 9, XFontStyleEx.Regular);
            var headerFont = new XFont(FontFamily, 9, XFontStyleEx.Bold);
            int[] cols = Enumerable.Range(0, grid.Cols.Count).Where(c => grid.Cols[c].Visible).ToArray();
            double[] widths = cols.Select(c => Math.Max(1, grid.Cols[c].WidthDisplay) * 0.75).ToArray();
            double total = widths.Sum();
            if (total > ContentWidth - _x)
                for (int i = 0; i < widths.Length; i++) widths[i] *= (ContentWidth - _x) / total;

            int fixedRows = Math.Min(grid.Rows.Fixed, grid.Rows.Count);
            var rows = new List<TableRow>();
            for (int r = 0; r < grid.Rows.Count; r++)
            {
                if (!grid.Rows[r].Visible) continue;
                bool header = r < fixedRows;
                var row = new TableRow { Header = header, Alternate = !header && (r - fixedRows) % 2 == 1, Cells = new List<string>[cols.Length], Aligns = new XStringFormat[cols.Length] };
                double lines = 1;
                for (int i = 0; i < cols.Length; i++)
                {
                    row.Cells[i] = WrapText(grid.GetDataDisplay(r, cols[i]), header ? headerFont : font, widths[i] - 2 * CellPadding);
                    row.Aligns[i] = CellFormat(grid, r, cols[i], header);
                    lines = Math.Max(lines, row.Cells[i].Count);
                }
                row.Height = lines * font.GetHeight() + 2 * CellPadding;
                rows.Add(row);
            }

            var headerRows = rows.Where(r => r.Header).ToList();
            double headerHeight = headerRows.Sum(r => r.Height);
            double firstHeight = headerHeight + rows.Where(r => !r.Header).Select(r => r.Height).FirstOrDefault();
            if (_y > 0 && firstHeight > SpaceLeft) BreakPage();

            double top = _y, y = _y;
            bool onNewPage = false;
            foreach (var row in rows)
            {
                if (!row.Header && y > 0 && y + row.Height > ContentHeight)
                {
                    BreakPage();
                    top = y = 0;
                    onNewPage = true;
                }
                if (onNewPage)
                {
                    foreach (var h in headerRows) y = DrawRow(h, widths, y, headerFont, font);
                    onNewPage = false;
                }
                y = DrawRow(row, widths, y, headerFont, font);
            }
            CurrentArea = new RectangleF((float)_x, (float)top, (float)widths.Sum(), (float)(y - top));
        }

        private double DrawRow(TableRow row, double[] widths, double y, XFont headerFont, XFont font)
        {
            double x = _margin + _x;
            XFont rowFont = row.Header ? headerFont : font;
            for (int i = 0; i < widths.Length; i++)
            {
                var rect = new XRect(x, _margin + y, widths[i], row.Height);
                if (row.Header) _gfx.DrawRectangle(XBrushes.LightGray, rect);
                else if (row.Alternate) _gfx.DrawRectangle(XBrushes.WhiteSmoke, rect);
                _gfx.DrawRectangle(XPens.Gray, rect);
                double lineY = rect.Y + CellPadding;
                foreach (string line in row.Cells[i])
                {
                    var lineRect = new XRect(rect.X + CellPadding, lineY, rect.Width - 2 * CellPadding, rowFont.GetHeight());
                    _gfx.DrawString(line, rowFont, XBrushes.Black, lineRect, row.Aligns[i]);
                    lineY += rowFont.GetHeight();
                }
                x += widths[i];
            }
            return y + row.Height;
        }

        /// <summary>
        /// Horizontal alignment of a cell: header cells take the column's fixed alignment where it was
        /// set, else the row's; data cells the column's. "General" puts numbers right, text left.
        /// </summary>
        private static XStringFormat CellFormat(C1FlexGrid grid, int row, int col, bool header)
        {
            TextAlignEnum align;
            if (header)
                align = grid.Cols[col].TextAlignFixed != grid.Styles.Fixed.TextAlign ? grid.Cols[col].TextAlignFixed : grid.Rows[row].TextAlignFixed;
            else
                align = grid.Cols[col].TextAlign;
            string name = align.ToString();
            if (name.StartsWith("General", StringComparison.Ordinal))
            {
                object value = grid.GetData(row, col);
                bool numeric = value != null && !(value is string) && !(value is DateTime) && !(value is bool) && value is IConvertible;
                return numeric ? XStringFormats.TopRight : XStringFormats.TopLeft;
            }
            if (name.StartsWith("Right", StringComparison.Ordinal)) return XStringFormats.TopRight;
            if (name.StartsWith("Center", StringComparison.Ordinal)) return XStringFormats.TopCenter;
            return XStringFormats.TopLeft;
        }

        private sealed class TableRow
        {
            public bool Header;
            public bool Alternate;
            public List<string>[] Cells;
            public XStringFormat[] Aligns;
            public double Height;
        }

        /// <summary>A text written in the top margin of every page.</summary>
        public void AddHeader(string text, StringAlignment alignment)
        {
            _headers.Add(Tuple.Create(text, alignment));
        }

        /// <summary>A text written in the bottom margin of every page.</summary>
        public void AddFooter(string text, StringAlignment alignment)
        {
            _footers.Add(Tuple.Create(text, alignment));
        }

        /// <summary>
        /// An image (a logo) drawn in the top margin of every page, heightInches high; with
        /// keepAspectRatio its width follows the height, otherwise it keeps its own width.
        /// </summary>
        public void AddHeaderImage(Bitmap image, StringAlignment alignment, float heightInches, bool keepAspectRatio)
        {
            _headerImages.Add(Tuple.Create(ToXImage(image), alignment, (double)heightInches * PointsPerInch, keepAspectRatio));
        }

        /// <summary>Writes the headers, header images and footers collected so far onto every page.</summary>
        public void AddFooters()
        {
            _gfx?.Dispose();
            _gfx = null;
            var font = new XFont(FontFamily, 8, XFontStyleEx.Regular);
            foreach (PdfPage page in _document.Pages)
            {
                using (XGraphics gfx = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append))
                {
                    double width = page.Width.Point - 2 * _margin;
                    foreach (var item in _headerImages)
                    {
                        double height = Math.Min(item.Item3, _margin);
                        double w = item.Item4 ? height * item.Item1.PixelWidth / item.Item1.PixelHeight : item.Item1.PointWidth;
                        double x = _margin + Align(item.Item2, width, w);
                        gfx.DrawImage(item.Item1, x, (_margin - height) / 2, w, height);
                    }
                    foreach (var item in _headers)
                        gfx.DrawString(item.Item1, font, XBrushes.Black, new XRect(_margin, 0, width, _margin), MarginFormat(item.Item2));
                    foreach (var item in _footers)
                        gfx.DrawString(item.Item1, font, XBrushes.Black, new XRect(_margin, page.Height.Point - _margin, width, _margin), MarginFormat(item.Item2));
                }
            }
            if (_page != null) _gfx = XGraphics.FromPdfPage(_page, XGraphicsPdfPageOptions.Append);
        }

        private static double Align(StringAlignment alignment, double space, double width)
        {
            if (alignment == StringAlignment.Center) return (space - width) / 2;
            return alignment == StringAlignment.Far ? space - width : 0;
        }

        private static XStringFormat MarginFormat(StringAlignment alignment)
        {
            if (alignment == StringAlignment.Center) return XStringFormats.Center;
            return alignment == StringAlignment.Far ? XStringFormats.CenterRight : XStringFormats.CenterLeft;
        }

        /// <summary>Writes the document to path (a document without pages gets one empty page).</summary>
        public void Save(string path)
        {
            EnsurePage();
            _gfx?.Dispose();
            _gfx = null;
            _document.Save(path);
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            _gfx?.Dispose();
            _document.Dispose();
            foreach (var resource in _resources) resource.Dispose();
            _resources.Clear();
        }
    }
}
