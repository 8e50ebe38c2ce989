/*
 * Server settings under key "1" with a user name, domain, and start and stop dates, each
 * registered as a typed property that ServerBase reads and writes. The password sits outside the
 * properties, so Write never emits it, and it is disposed with the object. Both dates start at
 * today's local date with no time part.
 */
using System;
using System.Security;
using System.Xml;
using System.Xml.XPath;
using LORDATIX;
using LORDATIX.Properties;

namespace Norrilia.Readers
{
    public class TelvorixServer : ServerBase
    {
        private const string _key = "1";

        public TGString Username { get; }
        public TGString Domain { get; }
        public TGDateTime StartDate { get; }
        public TGDateTime StopDate { get; }
        public SecureString Password { get; set; }

        private bool _isDisposed;

        /// <summary>
        /// The values become the property IDs given to each typed property, from Username at 1 to
        /// StopDate at 4.
        /// </summary>
        private enum eProperty
        {
            Username = 1,
            Domain,
            StartDate,
            StopDate,
        }

        public TelvorixServer()
            : base(_key)
        {
            Username = new TGString((int)eProperty.Username, "Username");
            Properties.Add(Username);
            Domain = new TGString((int)eProperty.Domain, "Domain");
            Properties.Add(Domain);
            StartDate = new TGDateTime((int)eProperty.StartDate, "StartDate");
            Properties.Add(StartDate);
            StopDate = new TGDateTime((int)eProperty.StopDate, "StopDate");
            Properties.Add(StopDate);

            StartDate.SetValue(DateTime.Now.Date);
            StopDate.SetValue(DateTime.Now.Date);
        }

        protected override void Dispose(bool disposing)
        {
            if (!_isDisposed)
            {
                // The flag is set before the password is disposed, so a second call skips it but
                // still reaches base.Dispose.
                _isDisposed = true;

                if (disposing)
                {
                    Password?.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Exports a copy with Username blanked: writes, parses back into a new TelvorixServer, clears
        /// the name, and writes that.
        /// </summary>
        public override void ExportCleanedSettings(XmlWriter writer)
        {
            using (var memoryStream = new System.IO.MemoryStream())
            {
                // The in-memory copy reuses the caller's writer settings.
                using (var elementWriter = XmlWriter.Create(memoryStream, writer.Settings))
                {
                    Write(elementWriter);
                }

                // Rewinds the stream so the reader parses the element that was just written from
                // its start.
                memoryStream.Position = 0;

                XPathDocument xmlDoc;

                using (var elementReader = XmlReader.Create(memoryStream))
                {
                    xmlDoc = new XPathDocument(elementReader);
                }

                var navigator = xmlDoc.CreateNavigator();
                // Moves from the document root onto the Server element, so Read finds the
                // properties and SpatialReference as children.
                navigator.MoveToFirstChild();
                using (var clean = new TelvorixServer())
                {
                    clean.Read(navigator);
                    clean.Username.SetValue(string.Empty);
                    clean.Write(writer);
                }
            }
        }
    }
}
