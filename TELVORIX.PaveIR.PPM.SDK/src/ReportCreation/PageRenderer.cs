/*
 * Draws text, framed text fields, lines, rectangles, images and diagrams onto one PdfSharp page,
 * taking positions and sizes as fractions of the printable area described by a PageSetup. The
 * public methods pass these relative values, and the System.Drawing fonts, colors, pens and
 * images, through the private convert helpers to their PdfSharp counterparts, then draw on the
 * XGraphics given at construction. The measuring methods convert results back into the same
 * relative units, so callers can lay out content before drawing it. Changing Setup affects every
 * later conversion. A rotation set by Rotate stays on the shared graphics, while DrawString undoes
 * its own rotation. Diagrams and page decorations are handed to a DiagramRenderer and the optional
 * Decorator, which draw back through this renderer.
 */
using System;
using System.Device.Location;
using System.Drawing;
using PdfSharp.Drawing;
using PdfSharp.Drawing.Layout;
using PdfSharp.Pdf;
using XFontStyle = PdfSharp.Drawing.XFontStyleEx;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    // provide simple methods for drawing text, rectangles and images on a PDF page in a specified setup
    public class PageRenderer
    {
        /// <summary>
        /// Its width and height scale every relative coordinate into page units.
        /// </summary>
        private PdfPage _page;
        /// <summary>
        /// Shared by every drawing call, so transforms applied to it carry over to later calls.
        /// </summary>
        private XGraphics _graphics;
        // text-formatter for drawing text rectangles
        private XTextFormatter _tf;

        public PageDecorator Decorator { get; set; }

        private PageSetup _setup = new PageSetup();
        public PageSetup Setup
        {
            get { return _setup; }
            set
            {
                // A null value is ignored, so _setup is never null and the convert helpers can
                // always read it.
                if (value != null)
                    _setup = value;
            }
        }

        public PageRenderer(PdfPage page, XGraphics graphics)
        {
            this._page = page;
            this._graphics = graphics;
            // The text formatter is bound to the same graphics, so wrapped text lands on this
            // page.
            _tf = new XTextFormatter(_graphics);
        }
        public void DrawString(string text, Font font, PointF relativeLocation, Anchor anchor = Anchor.TopLeft, double angle = 0)
        {
            // Shorthand that draws in black.
            DrawString(text, font, Color.Black, relativeLocation, anchor, angle);
        }

        public void DrawString(string text, Font font, Color color, PointF relativeLocation, Anchor anchor = Anchor.TopLeft, double angle = 0)
        {
            // Null text draws nothing and returns before any measuring.
            if (text == null)
                return;

            XFont xfont = convertFont(font);
            XSize measuredSize = _graphics.MeasureString(text, xfont);
            // The given point is the anchor; x and y below become the bottom-left start point that
            // PdfSharp draws from.
            XPoint origin = convertPoint(relativeLocation);

            double x = origin.X;
            double y = origin.Y;

            // calculate x and y level using the string width and height, because string coordinates
            // in pdfSharp refer to the bottom left corner of the string, not the top left.
            switch (anchor)
            {
                case Anchor.TopLeft:
                    y += measuredSize.Height;
                    break;
                // E.g. text 40 wide and 10 high, anchored top-center at (100, 50), is drawn from x
                // 80, y 60.
                case Anchor.TopCenter:
                    x -= measuredSize.Width / 2;
                    y += measuredSize.Height;
                    break;
                case Anchor.TopRight:
                    x -= measuredSize.Width;
                    y += measuredSize.Height;
                    break;
                case Anchor.CenterLeft:
                    y += measuredSize.Height / 2;
                    break;
                case Anchor.Center:
                    x -= measuredSize.Width / 2;
                    y += measuredSize.Height / 2;
                    break;
                case Anchor.CenterRight:
                    x -= measuredSize.Width;
                    y += measuredSize.Height / 2;
                    break;
                // Bottom anchors need no vertical shift; an anchor with no case here leaves x and
                // y at the origin.
                case Anchor.BottomCenter:
                    x -= measuredSize.Width / 2;
                    break;
                case Anchor.BottomRight:
                    x -= measuredSize.Width;
                    break;
            }

            // Saving and restoring the state limits the rotation to this one string, so later
            // drawing is not rotated.
            XGraphicsState saved = _graphics.Save();
            if (angle != 0)
            {
                // The turn is about the anchor point, not the shifted start, so rotated text keeps
                // its anchor in place.
                _graphics.RotateAtTransform(angle, origin);
            }
            _graphics.DrawString(text, xfont, new XSolidBrush(convertColor(color)), x, y);
            _graphics.Restore(saved);
        }

        /// <summary>
        /// Returns the text size as fractions of the printable width and height, the units the
        /// drawing methods take.
        /// </summary>
        public SizeF MeasureStringRelative(string text, Font font)
        {
            XFont xfont = convertFont(font);
            XSize measured = _graphics.MeasureString(text, xfont);
            return convertSize(measured);
        }

        public void DrawTextField(string text, Font font, RectangleF relativeLocation, bool center)
        {
            // Shorthand with black text and a black frame.
            DrawTextField(text, Color.Black, Color.Black, font, relativeLocation, center);
        }


        public void DrawTextField(string text, Color textColor, Color frameColor, Font font, RectangleF relativeLocation, bool center)
        {
            XRect rect = convertRectangle(relativeLocation);
            XRect textLocation = new XRect(rect.TopLeft, rect.BottomRight);
            // Moves the text 2 units right of the frame's left edge so it does not touch the frame
            // line.
            textLocation.X += 2;
            XFont xFont = convertFont(font);

            if (center)
            {
                // Centered mode splits on '\n' and draws each line itself; the other mode leaves
                // wrapping to the text formatter.
                string[] lines = text.Split('\n');
                // The step between lines is the measured height of the whole text divided by 1.5.
                double lineHeight = (_graphics.MeasureString(text, xFont).Height / 1.5);
                double y = textLocation.Top - (lineHeight * (lines.Length - 1)) / 2;
                foreach (var lineOfText in lines)
                {
                    XRect lineLocation = new XRect(new XPoint(textLocation.Left, y), rect.Size);
                    _graphics.DrawString(lineOfText, xFont, new XSolidBrush(convertColor(textColor)), lineLocation, XStringFormats.Center);
                    y += lineHeight;
                }
            }
            else
            {
                // The formatter wraps the text inside textLocation, starting at its top-left
                // corner.
                _tf.DrawString(text, xFont, new XSolidBrush(convertColor(textColor)), textLocation);
            }

            // The frame is drawn last, over the text, using the full unshifted rectangle.
            _graphics.DrawRectangle(new XPen(convertColor(frameColor)), rect);
        }


        /// <summary>
        /// Turns all following drawing by 90 degrees about the given point; nothing here undoes it,
        /// so the turn stays on the shared graphics.
        /// </summary>
        public void Rotate(PointF relativePoint)
        {
            XPoint point = convertPoint(relativePoint);
            _graphics.RotateAtTransform(90, point);
        }
        public void AddImage(Image image, RectangleF relativeLocation, float resizeFactor = 1)
        {
            Image resizedImage = image;
            // A factor of exactly 1 draws the image as it is, without making a copy.
            if (resizeFactor != 1)
            {
                int width = (int)(resizeFactor * image.Width);
                int height = (int)(resizeFactor * image.Height);
                resizedImage = new Bitmap(image, new Size(width, height));
            }
            // The image fills the target rectangle; the resize factor only sets the pixel size of
            // the embedded copy, e.g. 0.5 halves its width and height.
            XRect location = convertRectangle(relativeLocation);
            XImage _image = convertImage(resizedImage);
            // Only the resized copy is disposed, after convertImage has encoded it; the caller's
            // image is left open.
            if (resizedImage != image)
                resizedImage.Dispose();

            _graphics.DrawImage(_image, location);
        }

        public void DrawLine(Pen pen, PointF start, PointF end)
        {
            XPoint xStart = convertPoint(start);
            XPoint xEnd = convertPoint(end);
            _graphics.DrawLine(convertPen(pen), xStart, xEnd);
        }

        /// <summary>
        /// Draws only the part of the line inside bounds; if neither end lies inside, nothing is
        /// drawn, even when the line crosses the rectangle.
        /// </summary>
        public void DrawLine(Pen pen, PointF start, PointF end, RectangleF bounds)
        {
            PointF virtualStart = start;
            PointF virtualEnd = end;

            //if one end point is contained in the bounding rectangle, cut the other end to 
            // the bounding rectangle, if points are closer or same, then return
            // if both points are outside the rectangle, do nothing.
            if (bounds.Contains(start))
            {
                if (!bounds.Contains(end))
                {
                    virtualEnd = FindClosestPointOnBoundingRect(virtualStart, virtualEnd, bounds);
                }
            }
            else if (bounds.Contains(end))
            {
                virtualStart = FindClosestPointOnBoundingRect(virtualEnd, virtualStart, bounds);
            }
            else
            {
                return;
            }

            DrawLine(pen, virtualStart, virtualEnd);
        }

        /// <summary>
        /// Finds where the line from the inside point toward the outside point leaves the
        /// rectangle, testing the left or right side first (picked by direction) and then the top
        /// or bottom.
        /// </summary>
        private PointF FindClosestPointOnBoundingRect(PointF pointInRect, PointF pointOutOfRect, RectangleF bounds)
        {
            float deltaX = pointOutOfRect.X - pointInRect.X;
            float deltaY = pointOutOfRect.Y - pointInRect.Y;

            // A vertical segment has deltaX 0 and goes straight to the top/bottom test, which
            // avoids dividing by zero.
            if (deltaX != 0)
            {
                float gradient = deltaY / deltaX;
                // n is the y-intercept of y = gradient * x + n, so xLeft and xRight hold y values
                // on the left and right edges.
                float n = pointInRect.Y - (pointInRect.X * gradient);

                // check left and right side closest intersect
                float xLeft = n + gradient * bounds.Left;
                float xRight = n + gradient * bounds.Right;

                // E.g. bounds 0..10 on both axes, inside (5, 5), outside (15, 10): gradient 0.5, n
                // 2.5, y at the right edge 7.5, which lies in range with deltaX positive, so (10,
                // 7.5) is returned.
                if (bounds.Bottom >= xLeft && xLeft >= bounds.Top && deltaX < 0)
                {
                    return new PointF(bounds.Left, xLeft);
                }
                else if (bounds.Bottom >= xRight && xRight >= bounds.Top && deltaX > 0)
                {
                    return new PointF(bounds.Right, xRight);
                }
            }
            if (deltaY != 0)
            {
                // Here the line is written as x = gradient * y + n, so yTop and yBottom hold x
                // values on the top and bottom edges.
                float gradient = deltaX / deltaY;
                float n = pointInRect.X - (pointInRect.Y * gradient);

                // check top and bottom closest intersect
                float yTop = n + gradient * bounds.Top;
                float yBottom = n + gradient * bounds.Bottom;

                if (bounds.Right >= yTop && yTop >= bounds.Left && deltaY < 0)
                {
                    return new PointF(yTop, bounds.Top);
                }
                else if (bounds.Right >= yBottom && yBottom >= bounds.Left && deltaY > 0)
                {
                    return new PointF(yBottom, bounds.Bottom);
                }

            }
            // Reached when no edge test matches, including when both points are the same.
            throw new Exception("No closest point found for diagram");
        }
        public void DrawRect(Pen pen, RectangleF bounds)
        {
            XRect rectangle = convertRectangle(bounds);
            _graphics.DrawRectangle(convertPen(pen), rectangle);
        }

        /// <summary>
        /// Fills the rectangle with a solid color and draws no outline.
        /// </summary>
        public void FillRect(Color color, RectangleF bounds)
        {
            XRect rectangle = convertRectangle(bounds);
            _graphics.DrawRectangle(new XSolidBrush(convertColor(color)), rectangle);
        }

        public void DrawDiagram(Diagram diagram, RectangleF bounds)
        {
            // A new DiagramRenderer is built for each call and draws back through this renderer,
            // so it uses the same page setup.
            DiagramRenderer renderer = new DiagramRenderer(this);
            renderer.Render(diagram, bounds);
        }

        public void RenderDecorations(int currentPageIndex, int totalPageAmount)
        {
            // Without a Decorator this does nothing; otherwise the decorator gets this renderer,
            // the page index and the total page count.
            if (Decorator != null)
                Decorator.DecoratePage(this, currentPageIndex, totalPageAmount);
        }

        // calculate the height of a text block with the given width
        // breaks in lines count as new lines, spaces as possible characters for line-breaking.
        // a single word can neither be breaked manually with a - nor through breaking inbetween letters
        // this causes super long words beeing displayed outside the border
        public float MeasureTextHeightRelative(string text, Font font, float width)
        {
            // The relative width is turned into page units so it can be compared with measured
            // widths.
            double realWidth = convertWidthToReal(width);
            XFont xFont = convertFont(font);

            // Every line is counted with the height of a single measured "A".
            var fontSize = _graphics.MeasureString("A", xFont);
            float lineHeight = (float)fontSize.Height;

            int noOfLines = 0;

            // Explicit breaks are recognized only as "\r\n", and each piece counts as at least one
            // line, even an empty one.
            string[] requestedLines = text.Split(new[] { "\r\n" }, StringSplitOptions.None);
            foreach (var line in requestedLines)
            {
                noOfLines++;
                string[] words = line.Split(' ');
                if (words.Length == 0)
                    continue;

                var vline = words[0];
                // Greedy wrap: a word joins the current line while the joined text is narrower
                // than the width, otherwise it starts a new line; e.g. if "aa bb" fits but "aa bb
                // cc" does not, that text gives two lines. A single word wider than the width
                // still counts as one line.
                for (int i = 1; i < words.Length; i++)
                {
                    string test = vline + " " + words[i];

                    double lineWidth = _graphics.MeasureString(test, xFont).Width;

                    if (lineWidth >= realWidth)
                    {
                        noOfLines++;
                        vline = words[i];
                    }
                    else
                    {
                        vline = test;
                    }
                }

            }

            // Line count times the "A" height, converted back to a fraction of the printable
            // height.
            return convertHeightToRelative(lineHeight * noOfLines);
        }

        // convert scales used in the application to PdfSharp scales

        private XFont convertFont(Font font)
        {
            // Only single styles match a case; a combined style such as bold italic keeps the
            // initial 0.
            XFontStyle xfs = 0;

            switch (font.Style)
            {
                case FontStyle.Bold:
                    xfs = XFontStyle.Bold;
                    break;
                case FontStyle.Italic:
                    xfs = XFontStyle.Italic;
                    break;
                case FontStyle.Regular:
                    xfs = XFontStyle.Regular;
                    break;
                case FontStyle.Strikeout:
                    xfs = XFontStyle.Strikeout;
                    break;
                case FontStyle.Underline:
                    xfs = XFontStyle.Underline;
                    break;
            }
            // use font embedding to support japanese characters
            return new XFont(font.Name, font.Size, xfs, new XPdfFontOptions(PdfFontEmbedding.Default));
        }

        private XColor convertColor(Color color)
        {
            // The ARGB value includes the alpha channel, so transparency carries over.
            uint argb = (uint)color.ToArgb();
            return XColor.FromArgb((int)argb);
        }

        private XPen convertPen(Pen pen)
        {
            XColor color = convertColor(pen.Color);
            // Only color and width carry over to the PdfSharp pen.
            return new XPen(color, pen.Width);
        }

        private XBrush convertBrush(Brush brush)
        {
            if (brush is SolidBrush)
            {
                return new XSolidBrush(convertColor((brush as SolidBrush).Color));
            }
            // Any brush that is not a SolidBrush becomes solid black.
            return new XSolidBrush(XColors.Black);
        }

        private XImage convertImage(Image image)
        {
            // A copy is drawn so any Image type becomes a Bitmap, handed to PDFsharp as PNG.
            Bitmap bmp = new Bitmap(image);
            System.IO.MemoryStream png = new System.IO.MemoryStream();
            bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png);
            // The stream is rewound so PdfSharp reads the PNG from its first byte.
            png.Position = 0;
            return XImage.FromStream(png);
        }

        private XRect convertRectangle(RectangleF relativeLocation)
        {

            // Relative x is scaled by the printable width, offset by the left border (both
            // fractions of the page), then multiplied by the page width; e.g. left 0.1, PageWidth
            // 0.8 and x 0.5 on a page 600 wide give (0.1 + 0.4) * 600 = 300.
            double x = (_setup.BorderWidthLeft + _setup.PageWidth * relativeLocation.X) * _page.Width;
            double y = (_setup.BorderHeightTop + _setup.PageHeight * relativeLocation.Y) * _page.Height;
            // Sizes get no border offset, only the printable-area scale.
            double width = _setup.PageWidth * relativeLocation.Width * _page.Width;
            double height = _setup.PageHeight * relativeLocation.Height * _page.Height;
            return new XRect(x, y, width, height);

        }

        private XPoint convertPoint(PointF relativeLocation)
        {
            // Same mapping as convertRectangle, applied to a single point.
            double x = (_setup.BorderWidthLeft + _setup.PageWidth * relativeLocation.X) * _page.Width;
            double y = (_setup.BorderHeightTop + _setup.PageHeight * relativeLocation.Y) * _page.Height;
            return new XPoint(x, y);
        }

        private SizeF convertSize(XSize size)
        {
            // Reverses the size scaling, turning page units back into fractions of the printable
            // area.
            float width = (float)(size.Width / _page.Width / _setup.PageWidth);
            float height = (float)(size.Height / _page.Height / _setup.PageHeight);

            return new SizeF(width, height);
        }

        private double convertWidthToReal(float width)
        {
            return width * _setup.PageWidth * _page.Width;
        }

        private float convertHeightToRelative(double height)
        {
            return (float)(height / _page.Height / _setup.PageHeight);
        }
    }
}
