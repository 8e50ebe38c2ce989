using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
namespace PageDecoration
{
/// <summary>
/// Encapsules a rectangle drawing page decoration
/// </summary>
/// <remarks>
/// The Rectangle is given by a X- and Y-Coordinate, a width and a height. If this object
/// is used as a logo on the first page the bounds must be set to:
/// X = 25pt, Y = 20pt Width = A4-Width - (2 * X) Height = 50pt
/// </remarks>
public class RectangleDecoration : PageDecorationElement {
    /// <summary>
    /// Initializes a new instance of the <see cref="RectangleDecoration"/> class.
    /// </summary>
    /// <param name="pen">The pen.</param>
    /// <param name="x">The x.</param>
    /// <param name="y">The y.</param>
    /// <param name="width">The width.</param>
    /// <param name="height">The height.</param>
    public RectangleDecoration(Pen pen, float x, float y, float width, float height) {
        // The pen is stored, not copied, so disposing it elsewhere breaks later rendering.
        this._pen = pen;
        this._bounds = new RectangleF(x,y,width,height);
    }  // public RectangleDecoration(Pen pen, float x, float y, float width, float height)



    /// <summary>
    /// Initializes a new instance of the <see cref="RectangleDecoration"/> class.
    /// </summary>
    /// <param name="pen">The pen.</param>
    /// <param name="bounds">The bounds.</param>
    public RectangleDecoration(Pen pen, RectangleF bounds) {
        this._pen = pen;
        this._bounds = bounds;
    }  // public RectangleDecoration(Pen pen, RectangleF bounds)



    private RectangleF _bounds;
    private Pen _pen;

    /// <summary>
    /// Renders the rectangle.
    /// </summary>
    /// <param name="renderer">The renderer.</param>
    /// <param name="currentPageNumber">The current page number.</param>
    /// <param name="totalPageAmount">The total page amount.</param>
    public override void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount) {
        // The same bounds are drawn on every page; the page numbers are not used.
        renderer.DrawRect(this._pen, this._bounds);
    } // Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount)
} // class RectangleDecoration
} // namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
} // namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
