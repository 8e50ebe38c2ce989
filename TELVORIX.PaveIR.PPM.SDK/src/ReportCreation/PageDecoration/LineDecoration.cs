/*
 * Draws one fixed straight line with the given pen on every page, ignoring the page numbers.
 */
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
{
    public class LineDecoration : PageDecorationElement
    {

        #region Fields
        PointF _startPoint;
        PointF _endPoint;
        Pen _pen;
        #endregion

        #region Constructor

        public LineDecoration(Pen pen, float xStart, float yStart, float xEnd, float yEnd)
        {
            _pen = pen;
            _startPoint = new PointF(xStart, yStart);
            _endPoint = new PointF(xEnd, yEnd);
        }

        /// <summary>
        /// Both constructors keep the Pen reference itself, so later changes to that pen show up in
        /// rendering.
        /// </summary>
        public LineDecoration(Pen pen, PointF startPoint, PointF endPoint)
        {
            _pen = pen;
            _startPoint = startPoint;
            _endPoint = endPoint;
        }
        #endregion
        #region Base Methods

        public override void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount)
        {
            renderer.DrawLine(_pen, _startPoint, _endPoint);
        }
        #endregion
    }
}
