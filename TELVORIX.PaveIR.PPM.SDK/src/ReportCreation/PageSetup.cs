using System;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    /// <summary>
    /// definition of the printing area, in referrence to the printing area.
    /// Example: BorderWidhsLeft = 0.1, PageWidth = 0.8, BorderWidthRight = 0.1
    /// BorderHeightTop = 0.2, PageHeight = 0.75, BorderHeightBottom = 0.05
    /// </summary>
    public class PageSetup
    {
        private float _borderWidthLeft;
        private float _borderWidthRight;
        private float _borderHeightTop;
        private float _borderHeightBottom;

        // create inverval of border 0
        public PageSetup()
        {

        }

        // create interval with given border
        public PageSetup(float border)
        {
            // The constructors set fields directly, bypassing the 0 to 0.5 checks of the
            // properties.
            this._borderWidthLeft = border;
            this._borderWidthRight = border;
            this._borderHeightTop = border;
            this._borderHeightBottom = border;
        }

        // create interval with given interval borders
        // first is left-border, second is top-border, third is right border, fourth is bottom border
        public PageSetup(float left, float top, float right, float bottom)
        {
            this._borderWidthLeft = left;
            this._borderWidthRight = right;
            this._borderHeightTop = top;
            this._borderHeightBottom = bottom;
        }

        // gets and sets the left-border in range of 0 to 0.5
        public float BorderWidthLeft
        {
            get { return _borderWidthLeft; }
            set
            {
                // Each border alone is at most 0.5; two borders of 0.5 leave a printable size of
                // 0.
                if (value < 0 || value > 0.5)
                    throw new ArgumentException("Value must be between 0 and 0.5");
                _borderWidthLeft = value;
            }
        }

        // gets and sets the right-border in range of 0 to 0.5
        public float BorderWidthRight
        {
            get { return _borderWidthRight; }
            set
            {
                if (value < 0 || value > 0.5)
                    throw new ArgumentException("Value must be between 0 and 0.5");
                _borderWidthRight = value;
            }
        }

        // gets and sets the top-border in range of 0 to 0.5
        public float BorderHeightTop
        {
            get { return _borderHeightTop; }
            set
            {
                if (value < 0 || value > 0.5)
                    throw new ArgumentException("Value must be between 0 and 0.5");
                _borderHeightTop = value;
            }
        }

        // gets and sets the bottom-border in range of 0 to 0.5
        public float BorderHeightBottom
        {
            get { return _borderHeightBottom; }
            set
            {
                if (value < 0 || value > 0.5)
                    throw new ArgumentException("Value must be between 0 and 0.5");
                _borderHeightBottom = value;
            }
        }

        // gets the calculated page width, which is not changable
        public float PageWidth
        {
            // Example: left 0.1 and right 0.1 give 0.8 of the page width.
            get { return 1 - _borderWidthLeft - _borderWidthRight; }
        }

        // gets the calculated page height, which is not changable
        public float PageHeight
        {
            get { return 1 - _borderHeightTop - _borderHeightBottom; }
        }
    }
}
