/*
 * Page decoration that draws a prefix followed by a formatted date at a relative position. The
 * one-argument constructor shows the date at render time; the two-argument one fixes the given
 * date. Render does not use the page numbers it is passed.
 */
using System;
using PdfSharp;
using PdfSharp.Pdf;

using PdfSharp.Drawing;
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
{
    public class DateDecoration : PageDecorationElement
    {
        private DateTime _date;
        private PointF _location;
        private Anchor _anchor;

        public Anchor Anchor { get { return _anchor; } set { _anchor = value; } }

        private string _prefix = "";
        public string Prefix { get { return _prefix; } set { _prefix = value; } }

        /// <summary>
        /// Default format; any DateTime format string can be assigned.
        /// </summary>
        private string _dateFormat = "dd.MM.yyyy";
        public string DateFormat { get { return _dateFormat; } set { _dateFormat = value; } }

        private bool _useCurrentDate = true;

        public DateDecoration(PointF relativeLocation)
        {
            _location = relativeLocation;
        }

        public DateDecoration(PointF relativeLocation, DateTime displayedDate)
        {
            _location = relativeLocation;
            _date = displayedDate;
            _useCurrentDate = false;
        }

        public override void Render(PageRenderer renderer, int currentPageNumber, int totalPageAmount)
        {
            // DateTime.Now is read on each Render call, so the date reflects when the page is
            // drawn.
            DateTime dateToShow = _useCurrentDate ? DateTime.Now : _date;
            String text = _prefix + dateToShow.ToString(_dateFormat);
            // _font comes from PageDecorationElement, and the text is drawn with rotation 0.
            renderer.DrawString(text, _font, _location, _anchor, 0d);
        }
    }
}
