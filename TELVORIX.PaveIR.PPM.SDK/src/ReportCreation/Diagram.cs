using System.Drawing;
using System.Collections.Generic;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    /// <summary>
    /// Contains information about the diagram's appearance
    /// </summary>
    public class Diagram
    {
        // text displayed above the middle of the diagram
        private Font _titleFont = new Font("Arial", 11, FontStyle.Bold, GraphicsUnit.World);
        /// <summary>
        /// Fonts are in world units, so their size follows the page scale rather than fixed points.
        /// </summary>
        private Font _axisTitleFont = new Font("Arial", 9, FontStyle.Bold, GraphicsUnit.World);
        private Font _axisTickFont = new Font("Arial", 7, FontStyle.Regular, GraphicsUnit.World);

        public string Title { get; set; }

        /// <summary>
        /// No null check; a null font fails only when the diagram is drawn.
        /// </summary>
        public Font TitleFont
        {
            get { return _titleFont; }
            set
            {
                _titleFont = value;
            }
        }

        public Font AxisTitleFont
        {
            get { return _axisTitleFont; }
            set
            {
                _axisTitleFont = value;
            }
        }

        public Font AxisTickFont
        {
            get { return _axisTickFont; }
            set
            {
                _axisTickFont = value;
            }
        }

        // if true, legend text for every series is displayed in the bottom right corner of the diagram
        public bool IsLegendVisible { get; set; }

        // indicates if axis1 is defined, user should not define any value for axis1 if this is false
        public bool IsAxis1Defined { get { return Axis1Max != 0 || Axis1Min != 0; } }
        #region axis1
        // horizontal axis on top of the diagram, used for showing the temperature
        public string Axis1Title { get; set; }

        public float Axis1Min { get; set; }

        public float Axis1Max { get; set; }

        /// <summary>
        /// Axis widths and the x axis height are stored here with no unit checks; the renderer
        /// interprets them.
        /// </summary>
        public float Axis1Width { get; set; }

        private List<DiagramSeries> _axis1Series = new List<DiagramSeries>();
        /// <summary>
        /// Only a getter: the list is fixed per diagram, and series are added to or cleared from
        /// it.
        /// </summary>
        public List<DiagramSeries> Axis1Series
        {
            get { return _axis1Series; }
        }
        #endregion
        #region axis2
        // vertical axis on the right of the diagram, used for showing the compaction
        public string Axis2Title { get; set; }

        public float Axis2Min { get; set; }

        public float Axis2Max { get; set; }

        public float Axis2Width { get; set; }

        private List<DiagramSeries> _axis2Series = new List<DiagramSeries>();
        public List<DiagramSeries> Axis2Series
        {
            get { return _axis2Series; }
        }
        #endregion

        #region xAxis
        // vertical axis on the left of the diagram, used for the measuring length
        public string XAxisTitle { get; set; }

        public float XAxisMin { get; set; }

        public float XAxisMax { get; set; }

        public float XAxisHeight { get; set; }
        #endregion
    }
}
