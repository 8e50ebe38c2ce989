/*
 * Job state returned by the reporting endpoints, bound by Json.NET, with Id read from _id.
 */
using System;

namespace Norrilia.Readers.Sitelink2Api {
    public class ReportJob {
        [Newtonsoft.Json.JsonProperty(PropertyName = "_id")]
        public string Id { get; set; }
        public string status { get; set; }
        public ReportJobResult results { get; set; }

        public bool IsSuccess => string.Equals(status, "COMPLETE", StringComparison.OrdinalIgnoreCase);
        /// <summary>
        /// Matches CANCELLED, COMPLETE or FAILED exactly, while IsSuccess ignores case; a null or
        /// any other status keeps the poll loop going.
        /// </summary>
        public bool IsFinished => Array.IndexOf(new[] { "CANCELLED", "COMPLETE", "FAILED" }, status) > -1;
    }

    public class ReportJobResult {
        public string message { get; set; }
        public string zip { get; set; }
    }
}
