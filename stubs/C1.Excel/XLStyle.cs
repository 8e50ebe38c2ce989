// Stand-in for ComponentOne C1.Excel styles and fonts (XLStyle, XLFont, XLAlignVert): only the members
// the reports call, plus the internal writer that hands a book's sheets to NPOI.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Text;
using NPOI.SS.UserModel;

namespace C1.Excel
{
    public enum XLAlignVert
    {
        Undefined,
        Top,
        Center,
        Bottom
    }

    /// <summary>Number format, font and alignment of cells, rows or columns.</summary>
    public class XLStyle
    {
        public XLStyle(C1XLBook book) { Book = book; }

        public C1XLBook Book { get; }

        /// <summary>Excel number format; empty for General.</summary>
        public string Format { get; set; } = string.Empty;

        /// <summary>Nothing uses the book's default font.</summary>
        public XLFont Font { get; set; }

        public XLAlignVert AlignVert { get; set; }

        public bool WordWrap { get; set; }

        /// <summary>Turns an Excel number or date format into a .NET format string.</summary>
        public static string FormatXLToDotNet(string xlFormat, CultureInfo culture)
        {
            if (string.IsNullOrEmpty(xlFormat) || xlFormat.Equals("General", StringComparison.OrdinalIgnoreCase)) return "G";
            string lower = xlFormat.ToLowerInvariant();
            bool twelveHour = lower.Contains("am/pm");
            bool isDate = false;
            for (int i = 0; i < lower.Length && !isDate; i++)
            {
                if (lower[i] == '"') { i = lower.IndexOf('"', i + 1); if (i < 0) break; continue; }
                if (lower[i] == '[') { i = lower.IndexOf(']', i + 1); if (i < 0) break; continue; }
                isDate = "ydhs".IndexOf(lower[i]) >= 0;
            }
            var result = new StringBuilder();
            char lastDatePart = ' ';
            for (int i = 0; i < xlFormat.Length; i++)
            {
                char c = xlFormat[i], l = char.ToLowerInvariant(c);
                if (c == '"' || c == '[')
                {
                    int end = xlFormat.IndexOf(c == '"' ? '"' : ']', i + 1);
                    if (end < 0) end = xlFormat.Length - 1;
                    if (c == '"') result.Append(xlFormat, i, end - i + 1);
                    i = end;
                }
                else if (c == '_' || c == '*') i++;                    // padding and fill characters
                else if (c == '\\' && i + 1 < xlFormat.Length) result.Append(xlFormat, i++, 2);
                else if (isDate && lower.Length >= i + 5 && lower.Substring(i, 5) == "am/pm") { result.Append("tt"); i += 4; }
                else if (isDate && "ydhms".IndexOf(l) >= 0)
                {
                    int run = 1;
                    while (i + run < xlFormat.Length && char.ToLowerInvariant(xlFormat[i + run]) == l) run++;
                    char code = l;
                    if (l == 'h') code = twelveHour ? 'h' : 'H';
                    else if (l == 'm')
                    {
                        // Minutes right after hours or before seconds, months otherwise.
                        int next = i + run;
                        while (next < lower.Length && "ydhms".IndexOf(lower[next]) < 0) next++;
                        code = lastDatePart == 'h' || (next < lower.Length && lower[next] == 's') ? 'm' : 'M';
                    }
                    result.Append(code, run);
                    lastDatePart = l;
                    i += run - 1;
                }
                else result.Append(c);
            }
            return result.ToString();
        }
    }

    public class XLFont
    {
        private static readonly object measureLock = new object();
        private static Graphics measureGraphics;

        public XLFont(string fontName, float fontSize) : this(fontName, fontSize, false, false) { }

        public XLFont(string fontName, float fontSize, bool bold, bool italic)
        {
            FontName = fontName;
            FontSize = fontSize;
            Bold = bold;
            Italic = italic;
        }

        public string FontName { get; }

        /// <summary>Size in points.</summary>
        public float FontSize { get; }

        public bool Bold { get; }

        public bool Italic { get; }

        /// <summary>Size of the text drawn in this font, in screen pixels (96 dpi).</summary>
        public SizeF GetMeasure(string text)
        {
            var style = (Bold ? FontStyle.Bold : FontStyle.Regular) | (Italic ? FontStyle.Italic : FontStyle.Regular);
            lock (measureLock)
            {
                if (measureGraphics == null) measureGraphics = Graphics.FromImage(new Bitmap(1, 1));
                using (var font = new System.Drawing.Font(FontName, FontSize, style, GraphicsUnit.Point))
                    return measureGraphics.MeasureString(text ?? string.Empty, font);
            }
        }
    }

    /// <summary>Copies the cells, styles and column widths of sheets into an NPOI workbook.</summary>
    internal class BookWriter
    {
        private readonly IWorkbook workbook;
        private readonly Dictionary<string, ICellStyle> styles = new Dictionary<string, ICellStyle>();

        public BookWriter(IWorkbook workbook) { this.workbook = workbook; }

        public void Write(XLSheet sheet, ISheet target)
        {
            // Only cells that hold a value are written here, so a style set on an empty cell, a
            // row or a column reaches the file only through the valued cells under it.
            // ComponentOne's own Save also writes those styles into the sheet.
            for (int r = 0; r < sheet.Rows.Count; r++)
            {
                IRow row = null;
                XLStyle rowStyle = sheet.Rows[r].Style;
                for (int c = 0; c < sheet.Columns.Count; c++)
                {
                    XLCell cell = sheet.Find(r, c);
                    object value = cell?.Value;
                    if (value == null || value is DBNull) continue;
                    if (row == null) row = target.CreateRow(r);
                    ICell output = row.CreateCell(c);
                    SetValue(output, value);
                    ICellStyle style = GetStyle(cell.Style, rowStyle, sheet.Columns[c].Style, value is DateTime);
                    if (style != null) output.CellStyle = style;
                }
            }
            for (int c = 0; c < sheet.Columns.Count; c++)
            {
                int twips = sheet.Columns[c].Width;
                if (twips < 0) continue;
                // Twips to pixels, then to 1/256 of the width of a digit (7 pixels), with cell padding.
                double pixels = twips / 15.0 + 5;
                target.SetColumnWidth(c, (int)Math.Min(255 * 256, Math.Ceiling(pixels / 7.0 * 256)));
            }
        }

        private static void SetValue(ICell cell, object value)
        {
            switch (value)
            {
                case string text: cell.SetCellValue(text); break;
                case bool flag: cell.SetCellValue(flag); break;
                case DateTime date: cell.SetCellValue(date); break;
                case float single when !float.IsNaN(single) && !float.IsInfinity(single):
                    // Through the shortest text, so 0.1F is stored as 0.1 and not 0.100000001490116.
                    cell.SetCellValue(double.Parse(single.ToString("R", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture));
                    break;
                case double number when !double.IsNaN(number) && !double.IsInfinity(number): cell.SetCellValue(number); break;
                case byte _: case sbyte _: case short _: case ushort _: case int _: case uint _: case long _: case ulong _: case decimal _:
                    cell.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture));
                    break;
                default: cell.SetCellValue(Convert.ToString(value, CultureInfo.CurrentCulture)); break;
            }
        }

        // The cell's own style wins over the row's, and the row's over the column's, field by field.
        private ICellStyle GetStyle(XLStyle cell, XLStyle row, XLStyle column, bool isDate)
        {
            XLStyle[] chain = { cell, row, column };
            string format = null;
            XLFont font = null;
            XLAlignVert align = XLAlignVert.Undefined;
            bool wrap = false;
            foreach (XLStyle s in chain)
            {
                if (s == null) continue;
                if (string.IsNullOrEmpty(format) && !string.IsNullOrEmpty(s.Format)) format = s.Format;
                if (font == null) font = s.Font;
                if (align == XLAlignVert.Undefined) align = s.AlignVert;
                wrap |= s.WordWrap;
            }
            if (isDate && string.IsNullOrEmpty(format)) format = "yyyy-mm-dd hh:mm:ss";
            if (string.IsNullOrEmpty(format) && font == null && align == XLAlignVert.Undefined && !wrap) return null;
            string key = format + "|" + font?.FontName + "|" + font?.FontSize + "|" + font?.Bold + "|" + font?.Italic + "|" + align + "|" + wrap;
            if (styles.TryGetValue(key, out ICellStyle style)) return style;
            style = workbook.CreateCellStyle();
            if (!string.IsNullOrEmpty(format)) style.DataFormat = workbook.CreateDataFormat().GetFormat(format);
            if (font != null)
            {
                IFont output = workbook.CreateFont();
                output.FontName = font.FontName;
                output.FontHeightInPoints = font.FontSize;
                output.IsBold = font.Bold;
                output.IsItalic = font.Italic;
                style.SetFont(output);
            }
            if (align != XLAlignVert.Undefined)
                style.VerticalAlignment = align == XLAlignVert.Top ? VerticalAlignment.Top : align == XLAlignVert.Center ? VerticalAlignment.Center : VerticalAlignment.Bottom;
            style.WrapText = wrap;
            styles[key] = style;
            return style;
        }
    }
}
