/*
 * Server settings for an account and site. User name, account id, site id, a date range, JSON text
 * for the selected site, layers and tasks, and a list of unselected files are typed properties in
 * the base Properties collection. TaskToLayer and Password are kept outside that collection, and
 * Password is disposed with the server. ExportCleanedSettings round-trips the settings through XML
 * into a fresh instance, blanks the account id and user name there and writes that copy without
 * changing this one.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security;
using System.Xml;
using System.Xml.XPath;

using LORDATIX;
using LORDATIX.Properties;

namespace Norrilia.Readers
{
    public class TopconServer : ServerBase
    {
        private enum eProperty
        {
            /// <summary>
            /// Property ids follow declaration order, from Username = 1 to UnselectedFiles = 9.
            /// </summary>
            Username = 1, AccountID, SiteID, StartDate, StopDate, SelectedSiteJSON, LayersJSON, TasksJSON, UnselectedFiles
        }

        private const string ID = "2";
        private bool _isDisposed;

        public TGString Username { get; }
        public TGString AccountID { get; }
        public TGString SiteID { get; }
        public TGDateTime StartDate { get; }
        public TGDateTime StopDate { get; }
        
        public TGString SelectedSiteJSON { get; }
        public TGString TasksJSON { get; }
        public TGString LayersJSON { get; }

        public TGStringArray UnselectedFiles { get; }

        /// <summary>
        /// An int-to-int map that starts empty and is not one of Properties.
        /// </summary>
        public Dictionary<int, int> TaskToLayer { get; }

        public SecureString Password { get; set; }


        public TopconServer() : base(ID)
        {
            TaskToLayer = new Dictionary<int, int>();

            Username = new TGString((int)eProperty.Username, "Username");
            Properties.Add(Username);

            AccountID = new TGString((int)eProperty.AccountID, "AccountID");
            Properties.Add(AccountID);

            SiteID = new TGString((int)eProperty.SiteID, "SiteID");
            Properties.Add(SiteID);

            StartDate = new TGDateTime((int)eProperty.StartDate, "StartDate");
            Properties.Add(StartDate);

            StopDate = new TGDateTime((int)eProperty.StopDate, "StopDate");
            Properties.Add(StopDate);

            SelectedSiteJSON = new TGString((int)eProperty.SelectedSiteJSON, "SelectedSiteJSON");
            Properties.Add(SelectedSiteJSON);

            LayersJSON = new TGString((int)eProperty.LayersJSON, "LayersJSON");
            Properties.Add(LayersJSON);

            TasksJSON = new TGString((int)eProperty.TasksJSON, "TasksJSON");
            Properties.Add(TasksJSON);

            UnselectedFiles = new TGStringArray((int)eProperty.UnselectedFiles, "UnselectedFiles");
            Properties.Add(UnselectedFiles);

            // Both dates default to today's date at midnight.
            StartDate.SetValue(DateTime.Now.Date);
            StopDate.SetValue(DateTime.Now.Date);
        }

        protected override void Dispose(bool disposing)
        {
            // The flag makes a second Dispose skip the password, while base.Dispose still runs on
            // every call.
            if(!_isDisposed)
            {
                _isDisposed = true;
                if(disposing)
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
            using var cfg = new TopconServer();
            cfg.Read(nav);
            cfg.AccountID.SetValue("");
            cfg.Username.SetValue("");
            cfg.Write(writer);
        }
    }
}
