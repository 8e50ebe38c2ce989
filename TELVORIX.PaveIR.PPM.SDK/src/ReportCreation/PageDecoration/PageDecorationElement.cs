using System.Linq;
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
{
    /// <summary>
    /// Abstraction of a decoration defining base functionalities. It forces deriving classes
    /// to implement a render method and gives access to a font member.
    /// </summary>
    public abstract class PageDecorationElement
    {
        #region Fields

        /// <summary>
        /// A protected member, that gives deriving classes access to font
        /// initialisation.
        /// </summary>
        protected Font _font = new Font(FontFamily.GenericMonospace, 8.0f);

        #endregion

        #region Constructor
        /// <summary>
        /// Every element starts with its own 8 point generic monospace font, which subclasses may
        /// replace. Render is called per page with the current page number and the total, and
        /// page-dependent output needs both.
        /// </summary>
        public PageDecorationElement()
        {
            
        }
        #endregion

        #region Base Methods
        /// <summary>
        /// A method getting called from the report creator up on page rendering start. It needs to be
        /// implemented taking the given parameter to it. The report creator must be up to date with the
        /// current page, and total page amount.
        /// </summary>
        /// <param name="renderer">Render object of the report creator.</param>
        /// <param name="currentPageNumber">Current page.</param>
        /// <param name="totalPageAmount">Amount of pages in total.</param>
        public abstract void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount);
        #endregion
    }
}
