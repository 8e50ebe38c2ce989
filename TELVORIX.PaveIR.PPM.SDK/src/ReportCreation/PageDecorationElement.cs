using System.Linq;
using System.Drawing;





namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    /// <summary>
    /// Encapsules a decoration element of a document page
    /// </summary>
    /// <remarks>
    /// All decoration elements must be derived from this class.
    /// </remarks>
    public abstract class PageDecorationElement
    {
        /// <summary>
        /// Renders the decoration element.
        /// </summary>
        /// <param name="renderer">The renderer.</param>
        /// <param name="currentPageNumber">The current page number.</param>
        /// <param name="totalPageAmount">The total page amount.</param>
        public abstract void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount);
        /// <summary>
        /// The default font size of 10 is in world units, so its physical size depends on the page
        /// transform of the renderer.
        /// </summary>
        protected Font _font = new Font("Arial",10,GraphicsUnit.World);
        public Font Font
        {
            get
            {
                return this._font;
            }

            // The previous font is replaced without being disposed.
            set
            {
                this._font = value;
            }
        }  // public System.Drawing.Font Font
    } // class PageDecorationElement
} // namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
