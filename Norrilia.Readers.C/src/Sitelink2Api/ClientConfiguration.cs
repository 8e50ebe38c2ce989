/*
 * Settings the Client constructor copies once; AccessTokenRefreshThreshold counts the seconds of
 * token lifetime left, below which EnsureAuthorized refreshes.
 */
using System;

namespace Norrilia.Readers.Sitelink2Api {
    public class ClientConfiguration {
        public Uri ApiUri { get; set; }
        public Uri AuthorizationUri { get; set; }
        public string AuthorizationRedirectUri { get; set; }
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public int AccessTokenRefreshThreshold { get; set; }
    }
}
