/*
 * Draws a fixed string at a fixed point in the base class's 8-point monospace font, anchored
 * bottom left unless another anchor is passed.
 */
using System;
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
{
    /// <summary>
    /// Statically decorates a page. Keeps the same content on each page.
    /// </summary>
    public class TextDecoration : PageDecorationElement
    {
        #region Fields
        Anchor _anchor;
        String _text;
        PointF _location;
        #endregion

        #region Constructor
        public TextDecoration(string text, PointF location, Anchor anchor = Anchor.BottomLeft)
        {
            _anchor = anchor;
            _text = text;
            _location = location;
        }
        #endregion

        #region Base Methods
        /// <summary>
        /// The page numbers are ignored; the stored text is drawn unchanged.
        /// </summary>
        public override void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount)
        {
            renderer.DrawString(_text, _font, _location, _anchor);
        }
        #endregion
    }
}
