/*
 * One site in a list page; identifier and name bind by their own names, and Timezone binds from
 * rdm_timezone.
 */
namespace Norrilia.Readers.Sitelink2Api {
    public class Site {
        public string identifier { get; set; }
        public string name { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "rdm_timezone")]
        public string Timezone { get; set; }
    }
}
