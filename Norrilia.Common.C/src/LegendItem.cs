/*
 * Describes one legend band: a fill color, a threshold and the comparison used to test a value
 * against it. Threshold and comparison changes go through SetProperty for change notification. The
 * constructor and CopyTo turn AllowEvents off around their bulk assignments and back on
 * afterwards. WriteXml emits three child elements using invariant formatting, and ReadXml reads
 * them back by element name in any order.
 */
using System;
using System.Drawing;

using LORDATIX;
using LORDATIX.Properties;
using System.Xml.Serialization;
using LORDATIX.Geometry.Drawing;
using Norrilia.Readers;
using LORDATIX.Geometry;
using System.Xml;
using System.Globalization;

namespace Norrilia.Common
{
    public class LegendItem : ObservableObject
    {
        /// <summary>
        /// A plain auto-property, so unlike Threshold and StartComparison it does not go through
        /// SetProperty.
        /// </summary>
        public Color FillColor { get; set; }

        private float _Threshold;
        public float Threshold 
        {
            get
            {
                return _Threshold;
            }

            set
            {
                SetProperty(ref _Threshold, value, "Threshold");
            }
        }

        private eComparison _StartComparison;
        public eComparison StartComparison
        {
            get { return _StartComparison; }

            set
            {
                SetProperty(ref _StartComparison, value, "StartComparison");
            }
        }

        #region Create

        /// <summary>
        /// Initializes a new instance of the <see cref="LegendItem"/> class. Constructor.
        /// </summary>
        public LegendItem()
        {
            AllowEvents = false;
            FillColor = Color.Black;
            Threshold = 0f;
            StartComparison = eComparison.GreaterThanOrEqual;
            // Defaults are black, zero and GreaterThanOrEqual.
            AllowEvents = true;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Copies the legend item to.
        /// </summary>
        /// <param name="aTarget">The legend item.</param>
        public void CopyTo(LegendItem aTarget)
        {
            aTarget.AllowEvents = false;
            aTarget.FillColor = FillColor;
            aTarget.Threshold = Threshold;
            aTarget.StartComparison = StartComparison;
            // The target's AllowEvents ends up true even if it was false before the call.
            aTarget.AllowEvents = true;
        }
        #endregion

        #region Xml Serialization

        /// <summary>
        /// Reads the XML.
        /// </summary>
        /// <param name="reader">The reader.</param>
        public void ReadXml(XmlReader reader)
        {
            // ReadSubtree confines the loop to the current element, so reaching EOF means its end
            // tag was reached rather than the end of the document.
            XmlReader SubReader = reader.ReadSubtree();
            // Positions on the wrapper element itself; its name matches no case, so the default
            // branch's Read steps into its children.
            SubReader.Read();
            while (!SubReader.EOF)
            {
                // Whitespace, text and end tags are stepped over one node at a time.
                if (SubReader.NodeType != XmlNodeType.Element)
                {
                    SubReader.Read();
                    continue;
                }

                switch (SubReader.Name)
                {
                    case "FillColor":
                        // ReadElementContentAs methods consume the element through its end tag, so
                        // these cases need no extra Read. Opaque colors are stored as negative
                        // ints, for example black as -16777216, which FromArgb restores.
                        FillColor = Color.FromArgb(SubReader.ReadElementContentAsInt());
                        break;
                    case "Threshold":
                        Threshold = SubReader.ReadElementContentAsFloat();
                        break;
                    case "StartComparison":
                        // Text that does not parse leaves the current comparison unchanged;
                        // Enum.TryParse also accepts numeric text and matches names
                        // case-sensitively.
                        if (Enum.TryParse(SubReader.ReadElementContentAsString(), out eComparison comparison))
                        {
                            StartComparison = comparison;
                        };
                        break;
                    default:
                        // An unknown element is entered rather than skipped, so its children are
                        // visited by the same loop and are matched by name.
                        SubReader.Read();
                        break;
                }
            }
        }

        /// <summary>
        /// Writes the XML.
        /// </summary>
        /// <param name="writer">The writer.</param>
        public void WriteXml(XmlWriter writer)
        {
            // Invariant culture keeps "." as the decimal separator, which is what the
            // culture-independent XmlReader content methods expect when reading back.
            writer.WriteElementString("FillColor", FillColor.ToArgb().ToString(CultureInfo.InvariantCulture));
            writer.WriteElementString("Threshold", Threshold.ToString(CultureInfo.InvariantCulture));
            // Writes the enum member name, which the Enum.TryParse in ReadXml turns back into the
            // value.
            writer.WriteElementString("StartComparison", StartComparison.ToString());
        }
        #endregion
    }
}
