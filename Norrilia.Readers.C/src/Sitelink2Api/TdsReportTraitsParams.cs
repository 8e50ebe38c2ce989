/*
 * Parameter block of a report submission: from and to are Unix epoch milliseconds, and
 * timezone_offset_minutes is the zone offset, for example 120 for +02:00.
 */
namespace Norrilia.Readers.Sitelink2Api {
    public class TdsReportTraitsParams {
        public string name { get; set; }
        [Newtonsoft.Json.JsonProperty(PropertyName = "from")]
        public long StartTime { get; set; }
        [Newtonsoft.Json.JsonProperty(PropertyName = "to")]
        public long StopTime { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "timezone_offset_minutes")]
        public int TimezoneOffsetMinutes { get; set; }
    }
}
