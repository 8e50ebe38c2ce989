using Newtonsoft.Json;

namespace Norrilia.Readers.Pavelink
{
    /// <summary>
    /// One downloadable data file for a track, as returned by the TDS file listing.
    /// </summary>
    public class TdsDownloadModel
    {
        /// <summary>UUID of track</summary>
        [JsonProperty(PropertyName = "trackUUID")]
        public string TrackUuid { get; set; }

        /// <summary>User friendly name of track</summary>
        [JsonProperty(PropertyName = "trackName")]
        public string TrackName { get; set; }

        /// <summary>Location to download TDS file</summary>
        [JsonProperty(PropertyName = "url")]
        public string Uri { get; set; }
    }
}
