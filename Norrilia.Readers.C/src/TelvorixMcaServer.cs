/*
 * Server settings under key "5" with a server address, user name, project, and start and stop
 * dates, each registered as a typed property so that ServerBase reads and writes it. The password
 * is held outside the properties, so Write never emits it, and it is disposed with the object.
 * ExportCleanedSettings round-trips the settings through memory into a fresh instance and writes a
 * copy with the user name emptied.
 */
using System;
using System.Security;
using System.Xml;
using System.Xml.XPath;
using LORDATIX;
using LORDATIX.GeoFramework;
using LORDATIX.Properties;

namespace Norrilia.Readers
{
    public class TelvorixMcaServer : ServerBase
    {
        private const string _key = "5";

        public TGString Server { get; }
        public TGString Username { get; }
        public TGString Project { get; }
        public TGDateTime StartDate { get; }
        public TGDateTime StopDate { get; }
        public SecureString Password { get; set; }

        private bool _isDisposed;

        /// <summary>
        /// The values become the property IDs passed to each constructor; Username is 1 and Server
        /// is 5, though Server is added to Properties first.
        /// </summary>
        private enum eProperty
        {
            Username = 1,
            Project,
            StartDate,
            StopDate,
            Server
        }

        public TelvorixMcaServer()
            : base(_key)
        {
            Server = new TGString((int)eProperty.Server, "Server");
            Properties.Add(Server);
            Username = new TGString((int)eProperty.Username, "Username");
            Properties.Add(Username);
            Project = new TGString((int)eProperty.Project, "Project");
            Properties.Add(Project);
            StartDate = new TGDateTime((int)eProperty.StartDate, "StartDate");
            Properties.Add(StartDate);
            StopDate = new TGDateTime((int)eProperty.StopDate, "StopDate");
            Properties.Add(StopDate);

            Server.SetValue("https://us-con01.telvorix-cloud.com/MCAWebService_Construction_US_Demo/REST/");
            // Both dates start at today's local date with no time part.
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

        public override void ExportCleanedSettings(XmlWriter writer)
        {
            using (var memoryStream = new System.IO.MemoryStream())
            {
                // The in-memory copy reuses the caller's writer settings.
                using (var elementWriter = XmlWriter.Create(memoryStream, writer.Settings))
                {
                    Write(elementWriter);
                }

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
                using (var clean = new TelvorixMcaServer())
                {
                    clean.Read(navigator);
                    // Only the user name is cleared; the address, project and dates are written as
                    // they were read.
                    clean.Username.SetValue(string.Empty);
                    clean.Write(writer);
                }
            }
        }
    }
}
