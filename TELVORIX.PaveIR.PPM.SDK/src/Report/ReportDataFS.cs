/*
 * Saves report data to disk as XML, using one XmlSerializer built for the ReportDataFS type.
 */
using System.Text;
using System.Xml.Serialization;
using System.IO;
using System.Xml;

namespace TELVORIX.PaveIR.PPM.SDK.Report
{
    public class ReportDataFS : ReportData
    {
        #region Base Override

        private static XmlSerializer serializer;

        private static XmlSerializer Serializer
        {
            get
            {
                // Created on first use and then reused, because building an XmlSerializer for a
                // type is costly.
                if (serializer == null)
                {
                    serializer = new XmlSerializer(typeof(ReportDataFS));
                }
                return serializer;
            }
        }

        /// <summary>
        /// Persists the whole content of <seealso cref="ReportData"/> to an xml-File.
        /// </summary>
        /// <param name="fileName">file path</param>
        /// <param name="encoding">encoding type for xml file</param>
        public override void SaveToFile(string fileName, Encoding encoding)
        {
            // Passing false overwrites any existing file; the writer settings use the same
            // encoding as the stream, so the XML declaration names that encoding.
            using (StreamWriter sw = new StreamWriter(fileName, false, encoding))
            {
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.Encoding = encoding;
                XmlWriter writer = XmlWriter.Create(sw, settings);
                Serializer.Serialize(writer, this);
                sw.Close();
            }
        }

        #endregion
    }
}
