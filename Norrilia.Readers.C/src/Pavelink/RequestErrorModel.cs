/*
 * Error body from the service: the "error" code and the "error_description" text, both empty by
 * default.
 */
using Newtonsoft.Json;

namespace Norrilia.Readers.Pavelink
{
    public class RequestErrorModel
    {
        [JsonProperty(PropertyName = "error")]
        public string Errors { get; set; } = "";

        [JsonProperty(PropertyName = "error_description")]
        public string Message { get; set; } = "";
    }
}
