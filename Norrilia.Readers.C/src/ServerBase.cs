/*
 * Base for server settings: a key fixed at construction, a PropertyCollection that subclasses fill
 * with typed properties, and a spatial reference. Read loads the properties and the reference from
 * a Server element, and Write emits that element with the key as an attribute.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using LORDATIX.GeoFramework;
using LORDATIX.Properties;

namespace Norrilia.Readers
{
    public class ServerBase : IDisposable
    {
        private bool disposedValue = false;
        public string Key { get; }
        protected PropertyCollection Properties { get; }
        public SpatialReferenceSystem SpatialReference { get; set; }

        public ServerBase()
        {
            Properties = new PropertyCollection();
        }

        /// <summary>
        /// Key is set only here; the parameterless constructor leaves it null.
        /// </summary>
        public ServerBase(string key)
        {
            Key = key;
            Properties = new PropertyCollection();
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) below.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Properties?.Clear();
                }
            }
            // The flag is set after the first call, so later Dispose calls skip the clearing.
            disposedValue = true;
        }

        public virtual void Read(XPathNavigator aoXML)
        {
            // The Key attribute is not read here; the key comes from the constructor, and
            // ServerCollection matches elements to servers by it.
            PropertiesXmlReader.LoadData(Properties, aoXML);

            SpatialReference = ReaderUtils.ReadSRS(aoXML, "SpatialReference");
        }

        public virtual void Write(XmlWriter aoWriter)
        {
            aoWriter.WriteStartElement("Server");
            aoWriter.WriteAttributeString("Key", Key);

            PropertiesXmlWriter.Write(Properties, aoWriter);

            ReaderUtils.WriteSRS(aoWriter, "SpatialReference", SpatialReference);

            aoWriter.WriteEndElement();
        }

        /// <summary>
        /// Writes everything unchanged; subclasses that hold a user name override this to blank it.
        /// </summary>
        public virtual void ExportCleanedSettings(XmlWriter writer)
        {
            Write(writer);
        }
    }
}
