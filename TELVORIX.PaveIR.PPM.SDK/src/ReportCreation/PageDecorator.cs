/*
 * Keeps page decorations in the order they were added and renders each of them onto a page when
 * DecoratePage is called.
 */
using System.Collections.Generic;
using System.Drawing.Imaging;

using TELVORIX.PaveIR.PPM.SDK.Data;

using PdfSharp;
using PdfSharp.Pdf;
using PdfSharp.Drawing;
using PdfSharp.Drawing.BarCodes;


namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    public class PageDecorator
    {
        public void AddDecoration(PageDecorationElement decorationElement)
        {
            _pageDecorations.Add( decorationElement );
        }

        internal void DecoratePage(PageRenderer renderer, int currentPageIndex, int totalPageAmount)
        {
            foreach( PageDecorationElement element in _pageDecorations ){
                // Converts the zero-based page index to a one-based page number for the elements,
                // e.g. index 0 becomes page 1.
                element.Render(renderer, currentPageIndex + 1, totalPageAmount);
            }
        }

        List<PageDecorationElement> _pageDecorations = new List<PageDecorationElement>();
    }
}
