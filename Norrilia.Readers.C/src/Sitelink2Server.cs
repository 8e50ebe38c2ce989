/*
 * Server settings that keep a site id, a date range and a time zone name as typed properties in
 * the base Properties collection. A token and a site list are kept beside them as plain properties
 * outside that collection.
 */
using LORDATIX;
using LORDATIX.Properties;

namespace Norrilia.Readers {
    public class Sitelink2Server : ServerBase {
        /// <summary>
        /// Ids given to the typed properties, from SiteID = 1 onward in declaration order.
        /// </summary>
        private enum eProperty {
            SiteID = 1, StartDate, StopDate, Timezone
        }

        private const string _key = "6";

        public TGString SiteID { get; }
        public TGDateTime StartDate { get; }
        public TGDateTime StopDate { get; }
        public TGString Timezone { get; }
        
        /// <summary>
        /// Not added to Properties, unlike the typed values above.
        /// </summary>
        public Sitelink2Api.AccessToken Token { get; set; }
        public System.Collections.Generic.List<Sitelink2Api.Site> Sites { get; set; }
        
        public Sitelink2Server() : base(_key) {
            SiteID = new TGString((int)eProperty.SiteID, "SiteID");
            Properties.Add(SiteID);

            StartDate = new TGDateTime((int)eProperty.StartDate, "StartDate");
            Properties.Add(StartDate);
            
            StopDate = new TGDateTime((int)eProperty.StopDate, "StopDate");
            Properties.Add(StopDate);

            Timezone = new TGString((int)eProperty.Timezone, "Timezone");
            Properties.Add(Timezone);

            // Both dates default to today's date and are set while AllowNotifications is false; it
            // is set back to true afterwards.
            Properties.AllowNotifications = false;
            StartDate.SetValue(System.DateTime.Now.Date);
            StopDate.SetValue(System.DateTime.Now.Date);
            Properties.AllowNotifications = true;
        }
    }
}
