/*
 * One page of the site list; GetSiteList adds its items and stops when next_key is empty or
 * missing.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Norrilia.Readers.Sitelink2Api {
    public class SiteSearchResult {
        [JsonProperty(PropertyName = "next_key")]
        public string NextKey { get; set; }
        public List<Site> items { get; set; }
    }
}
