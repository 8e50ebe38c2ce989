/*
 * Holds an OAuth token reply, bound by Json.NET to its snake_case names. Setting ExpiresIn, as
 * deserialization does, also stamps ExpiresAt as local now plus that many seconds, and IsExpired
 * compares against that.
 */
using System;
using Newtonsoft.Json;

namespace Norrilia.Readers.Sitelink2Api {
    public class AccessToken {
        private int _expiresIn;

        [JsonProperty(PropertyName = "access_token")]
        public string Token { get; set; }

        [JsonProperty(PropertyName = "expires_in")]
        public int ExpiresIn {
            get => _expiresIn;
            set {
                _expiresIn = value;
                // For example, expires_in 3600 read at time T gives ExpiresAt T plus one hour.
                ExpiresAt = DateTime.Now.AddSeconds(value);
            }
        }

        [JsonProperty(PropertyName = "refresh_token")]
        public string RefreshToken { get; set; }

        [JsonProperty(PropertyName = "token_type")]
        public string TokenType { get; set; }

        public DateTime ExpiresAt { get; private set; }

        public bool IsExpired => DateTime.Now > ExpiresAt;
    }
}
