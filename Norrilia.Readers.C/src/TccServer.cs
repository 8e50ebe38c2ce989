/*
 * Server settings for one account: organization, user name, filespace, a date range and a list of
 * left-out keys are typed properties in the base Properties collection. The password is a
 * SecureString held outside that collection and disposed with the server. ExportCleanedSettings
 * round-trips the settings through XML into a fresh instance, blanks the organization and user
 * name there and writes that copy, so this instance stays unchanged.
 */
using System;
using System.IO;
using System.Security;
using System.Xml;

using System.Xml.XPath;

using LORDATIX;
using LORDATIX.GeoFramework;
using LORDATIX.Properties;

using Norrilia.Languages;


namespace Norrilia.Readers
{
    public sealed class TccServer : ServerBase
    {
        #region Properties

        private enum eProperty
        {
            /// <summary>
            /// Property ids: Organization = 1 through StopDate = 5 follow declaration order, and
            /// UnselectedKeys is given 7 explicitly.
            /// </summary>
            Organization = 1, Username, Filespace, StartDate, StopDate, UnselectedKeys = 7,
        }

        public const string _key = "3";
        private bool _isDisposed;

        public TGString Username { get; }
        public TGString Organization { get; }
        public TGString Filespace { get; }
        public TGDateTime StartDate { get; }
        public TGDateTime StopDate { get; }
        public TGStringArray UnselectedKeys { get;}
        /// <summary>
        /// Not one of Properties; the caller sets it and the server disposes it.
        /// </summary>
        public SecureString Password { get; set; }
        #endregion

        public TccServer() : base(_key)
        {
            Username = new TGString((int)eProperty.Username, "Username");
            Properties.Add(Username);

            Organization = new TGString((int)eProperty.Organization, "Organization");
            Properties.Add(Organization);

            Filespace = new TGString((int)eProperty.Filespace, "Filespace");
            Properties.Add(Filespace);

            StartDate = new TGDateTime((int)eProperty.StartDate, "StartDate");
            Properties.Add(StartDate);

            StopDate = new TGDateTime((int)eProperty.StopDate, "StopDate");
            Properties.Add(StopDate);

            // The files the user left out are kept with the settings (Write and Read).
            UnselectedKeys = new TGStringArray((int)eProperty.UnselectedKeys, "UnselectedKeys");
            Properties.Add(UnselectedKeys);

            StartDate.SetValue(DateTime.Now.Date);
            StopDate.SetValue(DateTime.Now.Date);
            Filespace.SetValue("Project Library");
        }

        protected override void Dispose(bool disposing)
        {
            // The flag makes a second Dispose skip the password, while base.Dispose still runs on
            // every call.
            if (!_isDisposed)
            {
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
            using var sourceStream = new MemoryStream();
            using (XmlWriter sourceWriter = XmlWriter.Create(sourceStream, writer.Settings))
            {
                Write(sourceWriter);
            }
            // Rewinds the stream written above so the reader starts from the beginning.
            sourceStream.Position = 0;
            XPathDocument config;
            using (XmlReader reader = XmlReader.Create(sourceStream))
            {
                config = new XPathDocument(reader);
            }

            var nav = config.CreateNavigator();
            // Moves from the document root to its first child, the element Write produced, and
            // Read is given that node.
            nav.MoveToFirstChild();

            // A throwaway copy, disposed at the end, so blanking its fields never touches this
            // instance.
            using var cfg = new TccServer();
            cfg.Read(nav);
            cfg.Organization.SetValue("");
            cfg.Username.SetValue("");
            cfg.Write(writer);
        }

    }
}
