/*
 * JSON body of a report submission under the mapped names; TdsReportTraitsFactory.CreateTraits
 * fills every member but source, which it leaves null.
 */
using Newtonsoft.Json;

namespace Norrilia.Readers.Sitelink2Api {
    public class TdsReportTraits {
        [JsonProperty(PropertyName = "site_id")]
        public string SiteId { get; set; }
        public string source { get; set; }
        [JsonProperty(PropertyName = "job_type")]
        public string JobType { get; set; }
        [JsonProperty(PropertyName = "issued_by")]
        public string IssuedBy { get; set; }

        [JsonProperty(PropertyName = "params")]
        public TdsReportTraitsParams parameters { get; set; }
    }
}
