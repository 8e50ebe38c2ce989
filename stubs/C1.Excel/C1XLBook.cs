// Stand-in for ComponentOne C1.Excel (C1XLBook, FileFormat, XLSheetCollection): only the members the
// reports call, kept in memory and written to real .xlsx/.xls files through NPOI on Save.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace C1.Excel
{
    /// <summary>File formats a book can be saved in.</summary>
    public enum FileFormat
    {
        /// <summary>Chosen from the file extension: .xlsx/.xlsm give OpenXml, anything else Biff8.</summary>
        Default,
        Biff8,
        OpenXml
    }

    /// <summary>An Excel workbook held in memory.</summary>
    public class C1XLBook : IDisposable
    {
        public C1XLBook()
        {
            Sheets = new XLSheetCollection(this);
            DefaultFont = new XLFont("Calibri", 11);
        }

        public string Author { get; set; }

        public XLSheetCollection Sheets { get; }

        /// <summary>Font of cells whose style names none.</summary>
        public XLFont DefaultFont { get; set; }

        /// <summary>Screen pixels (96 dpi) to twips (1/1440 inch).</summary>
        public static int PixelsToTwips(double pixels) { return (int)Math.Round(pixels * 15.0); }

        public void Save(string fileName) { Save(fileName, FileFormat.Default); }

        public void Save(string fileName, FileFormat format)
        {
            if (format == FileFormat.Default)
            {
                string ext = Path.GetExtension(fileName).ToLowerInvariant();
                format = ext == ".xlsx" || ext == ".xlsm" ? FileFormat.OpenXml : FileFormat.Biff8;
            }
            IWorkbook workbook = format == FileFormat.OpenXml ? (IWorkbook)new XSSFWorkbook() : new HSSFWorkbook();
            try
            {
                var writer = new BookWriter(workbook);
                var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (XLSheet sheet in Sheets)
                    writer.Write(sheet, workbook.CreateSheet(UniqueSheetName(sheet.Name, names)));
                if (workbook.NumberOfSheets == 0) workbook.CreateSheet("Sheet1");
                SetAuthor(workbook);
                using (var stream = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                    workbook.Write(stream, false);
            }
            finally
            {
                workbook.Close();
            }
        }

        public void Dispose() { Sheets.Clear(); }

        private void SetAuthor(IWorkbook workbook)
        {
            if (string.IsNullOrEmpty(Author)) return;
            if (workbook is XSSFWorkbook xssf)
                xssf.GetProperties().CoreProperties.Creator = Author;
            else if (workbook is HSSFWorkbook hssf)
            {
                hssf.CreateInformationProperties();
                hssf.SummaryInformation.Author = Author;
            }
        }

        // Excel allows 31 characters without []:*?/\ and no two sheets of the same name.
        private static string UniqueSheetName(string name, HashSet<string> used)
        {
            string baseName = WorkbookUtil.CreateSafeSheetName(string.IsNullOrEmpty(name) ? "Sheet" : name);
            string candidate = baseName;
            for (int n = 2; !used.Add(candidate); n++)
            {
                string suffix = " (" + n + ")";
                candidate = (baseName.Length + suffix.Length > 31 ? baseName.Substring(0, 31 - suffix.Length) : baseName) + suffix;
            }
            return candidate;
        }
    }

    /// <summary>The sheets of a book, in order.</summary>
    public class XLSheetCollection : IEnumerable<XLSheet>
    {
        private readonly List<XLSheet> sheets = new List<XLSheet>();
        private readonly C1XLBook book;

        internal XLSheetCollection(C1XLBook book) { this.book = book; }

        public int Count { get { return sheets.Count; } }

        public XLSheet this[int index] { get { return sheets[index]; } }

        public XLSheet Add(string name)
        {
            var sheet = new XLSheet(book, name);
            sheets.Add(sheet);
            return sheet;
        }

        public void Clear() { sheets.Clear(); }

        public IEnumerator<XLSheet> GetEnumerator() { return sheets.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
