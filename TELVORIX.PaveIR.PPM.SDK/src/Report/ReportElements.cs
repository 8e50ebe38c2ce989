namespace TELVORIX.PaveIR.PPM.SDK.Report {
    using System.Collections.Generic;
    using System.Xml.Schema;
    using System.Xml.Serialization;

    // Element types of the ReportGenerator schema that ReportData, ChartElement, ReportBuilder and
    // DataModule use (the schema file itself is not part of the sources).
    public class TextElement {
        [XmlAttribute()] public string key { get; set; }
        [XmlText()] public string Value { get; set; }
    }

    /// <summary>Value holds the image as Base64 PNG.</summary>
    public class ImageElement {
        [XmlAttribute()] public string key { get; set; }
        [XmlText()] public string Value { get; set; }
    }

    /// <summary>A module's own report entries, keyed by the module name.</summary>
    public class ModuleElement {
        public ModuleElement() { Items = new List<object>(); }
        [XmlElement("chartTable", typeof(ChartTableElement), Form = XmlSchemaForm.Unqualified)]
        [XmlElement("chart", typeof(ChartElement), Form = XmlSchemaForm.Unqualified)]
        [XmlElement("text", typeof(TextElement), Form = XmlSchemaForm.Unqualified)]
        [XmlElement("image", typeof(ImageElement), Form = XmlSchemaForm.Unqualified)]
        [XmlElement("imageTable", typeof(ImageTableElement), Form = XmlSchemaForm.Unqualified)]
        [XmlElement("table", typeof(TableElement), Form = XmlSchemaForm.Unqualified)]
        public List<object> Items { get; set; }
        [XmlAttribute()] public string key { get; set; }
    }

    public class TableElement {
        [XmlAttribute()] public string key { get; set; }
    }

    public class ImageTableElement {
        [XmlAttribute()] public string key { get; set; }
    }

    public class ChartTableElement {
        [XmlAttribute()] public string key { get; set; }
    }

    public class ChartElementCaptions {
    }

    /// <summary>
    /// Starts empty (min above max), because ReportBuilder.addSeriesToChart only widens the limits.
    /// </summary>
    public class ChartElementLimits {
        public ChartElementLimits() { xmin = ymin = double.MaxValue; xmax = ymax = double.MinValue; }
        [XmlAttribute()] public double xmin { get; set; }
        [XmlAttribute()] public double xmax { get; set; }
        [XmlAttribute()] public double ymin { get; set; }
        [XmlAttribute()] public double ymax { get; set; }
    }

    public class ChartElementSeries {
        public ChartElementSeries() { point = new List<ChartElementSeriesPoint>(); }
        [XmlElement("point", Form = XmlSchemaForm.Unqualified)] public List<ChartElementSeriesPoint> point { get; set; }
        [XmlAttribute()] public string color { get; set; }
        [XmlAttribute()] public string name { get; set; }
    }

    public class ChartElementSeriesPoint {
        [XmlAttribute()] public double x { get; set; }
        [XmlAttribute()] public double y { get; set; }
    }
}
