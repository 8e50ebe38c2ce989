/*
 * Builds a PDF report with PDFsharp, one PageRenderer per page. A cursor index selects
 * CurrentPage, GotoNextPage adds pages on demand, RenderDecorations draws each page's decorations
 * with its index and the total count, and Save writes the document. A static font resolver is set
 * up once before the first page is created.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp;
using PdfSharp.Fonts;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
	public class ReportCreator
	{
		private static IFontResolver _privateFontCollection;

		private static void LoadFonts()
		{
			// Static check, so only the first ReportCreator installs the resolver; later instances
			// reuse it.
			if (_privateFontCollection == null)
			{
				// Register some fonts: PDFsharp 6 finds them through a font resolver (a resolver the
				// host has set stays in force).
				_privateFontCollection = GlobalFontSettings.FontResolver ?? new ReportFontResolver();
				GlobalFontSettings.FontResolver = _privateFontCollection;
				Uri baseUri = null;

				// tryAdd only checks the name format.
				tryAdd(baseUri, "./Fonts/#Oswald Bold");
				tryAdd(baseUri, "./Fonts/#Oswald Light");
				tryAdd(baseUri, "./Fonts/#Oswald");
				
			}
		}

		private static void tryAdd(Uri baseUri, string familyName)
		{
			if (string.IsNullOrEmpty(familyName))
				throw new ArgumentNullException("familyName");

			if (familyName.Contains(","))
				throw new NotImplementedException("Only one family name is supported.");

			int hashPos = familyName.IndexOf('#');
			if (hashPos < 0)
				throw new ArgumentException("Family name must contain a '#'. Example './#MyFontFamilyName'", "familyName");

			string localFamilyName = familyName.Substring(hashPos + 1); //e.g. Oswald-Light
			if (string.IsNullOrEmpty(localFamilyName))
				throw new ArgumentException("familyName has invalid format.");
		}
		
		PdfDocument _document = new PdfDocument();
		List<PageRenderer> _pages = new List<PageRenderer>();
		/// <summary>
		/// Starts at -1 so that the constructor's GotoNextPage moves to index 0 and creates the
		/// first page.
		/// </summary>
		int _currentPageIndex = -1;

		public PageRenderer CurrentPage
		{
			get
			{
				return _pages[_currentPageIndex];
			}
		}

		public ReportCreator()
		{
			LoadFonts();
			GotoNextPage();
		}

		public void AddFont(byte[] fontData)
		{
		}

		public void GotoPage(int pageIndex)
		{
			// An index outside the existing pages is ignored, and the cursor stays where it was.
			if (pageIndex < 0 || pageIndex >= _pages.Count)
				return;

			_currentPageIndex = pageIndex;
		}

		public void GotoNextPage()
		{
			_currentPageIndex++;
			// Adds pages only when the new index does not exist yet. With three pages and the
			// cursor on index 2, one page is added; after GotoPage(0), moving to index 1 adds
			// none.
			while (_pages.Count <= _currentPageIndex)
			{
				PdfPage page = _document.AddPage();
				XGraphics gfx = XGraphics.FromPdfPage(page);
				_pages.Add(new PageRenderer(page, gfx));
			}
		}

		public void GotoPreviousPage()
		{
			if (_currentPageIndex > 0)
				_currentPageIndex--;
		}

		public void GotoFirstPage()
		{
			_currentPageIndex = 0;
		}

		public void GotoLastPage()
		{
			_currentPageIndex = _pages.Count - 1;
		}

		public void RenderDecorations()
		{
			for (int i = 0; i < _pages.Count; i++)
			{
				PageRenderer page = _pages[i];
				page.RenderDecorations(i, _pages.Count);
			}
		}

		public void Save(string fileName)
		{
			_document.Save(fileName);
		}

	}
}
