using System;
using Newtonsoft.Json;

namespace Norrilia.Readers.Pavelink
{
    /// <summary>
    /// One recorded thermal track as returned by the track listing.
    /// </summary>
    public class TrackModel
    {
        /// <summary>UUID of track</summary>
        [JsonProperty(PropertyName = "trackUUID")]
        public string TrackUuid { get; set; }

        /// <summary>Track start time</summary>
        [JsonProperty(PropertyName = "start")]
        public DateTimeOffset StartDate { get; set; }

        /// <summary>Track end time</summary>
        [JsonProperty(PropertyName = "stop")]
        public DateTimeOffset StopDate { get; set; }

        /// <summary>Reference name typically from design/alignment</summary>
        [JsonProperty(PropertyName = "reference")]
        public string Reference { get; set; }
    }
}
