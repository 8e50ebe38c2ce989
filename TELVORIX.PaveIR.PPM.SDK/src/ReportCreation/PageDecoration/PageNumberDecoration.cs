/*
 * Renders page numbering at a fixed location, built from a prefix, the current page, a separator,
 * the total page count and a postfix, in the parts the numbering mode selects. It is anchored top
 * right with "/" as the separator unless these are changed.
 */
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
{
    public class PageNumberDecoration : PageDecorationElement
    {

        #region Fields

        private Anchor _anchor = ReportCreation.Anchor.TopRight;
        private string _prefix = "";
        private string _postFix = "";
        private string _separator = "/";
        private PointF _location;
        private PageNumberingMode _mode;

        #endregion

        #region Properties

        public string Prefix
        {
            get { return _prefix; }
            set { _prefix = value; }
        }

        public string PostFix
        {
            get { return _postFix; }
            set { _postFix = value; }
        }

        public string Separator
        {
            get { return _separator; }
            set { _separator = value; }
        }

        public Anchor Anchor
        {
            get { return _anchor; }
            set { _anchor = value; }
        }

        public PageNumberingMode NumberingMode
        {
            get { return _mode; }
            set { _mode = value; }
        }

        #endregion

        #region Constructor
        public PageNumberDecoration(PointF location)
        {
            _location = location;
        }
        #endregion

        #region Base Methods

        public override void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount)
        {
            // Format arguments: 0 is the prefix, 1 the current page, 2 the separator, 3 the total
            // and 4 the postfix. With prefix "Page ", page 2 of 5 and PageNumberAndAmount, the
            // result is "Page 2/5".
            string renderString = string.Format(getPageNumberRenderingString(_mode), _prefix, currentPageNumber, _separator, totalPageAmount, _postFix);
            renderer.DrawString(renderString, _font, _location, _anchor);
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Each template picks which arguments appear: with the same values, PageNumber gives "Page
        /// 2" and PageAmount gives "Page 5". An unlisted mode returns a template with no
        /// placeholders, so the word unknown is drawn.
        /// </summary>
        private string getPageNumberRenderingString(PageNumberingMode mode)
        {
            switch (mode)
            { 
                case PageNumberingMode.PageNumber:
                    return "{0}{1}{4}";

                case PageNumberingMode.PageAmount:
                    return "{0}{3}{4}";
                
                case PageNumberingMode.PageNumberAndAmount:
                    return "{0}{1}{2}{3}{4}";

                default:
                    return "unknown";
            }
        }

        #endregion

    }
}
