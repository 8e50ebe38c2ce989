/*
 * Builds clients and their configurations. CreateConfiguration picks the QA or the normal
 * credentials and server addresses and reads the static settings at call time, so changing a
 * setting affects only configurations made afterwards. CreateClient gives each client a new
 * redirect listener, and that client disposes it.
 */
using System;

namespace Norrilia.Readers.Sitelink2Api {
    public class ClientFactory : IClientFactory {
        /// <summary>Server settings; the defaults are the service's own addresses.</summary>
        public static string ApiUriSetting { get; set; } = @"https://api.sitelink.topcon.com/";
        public static string AuthUriSetting { get; set; } = @"https://sitelink.topcon.com/";
        public static string QaApiUriSetting { get; set; } = @"https://qa-api.sitelink.topcon.com/";
        public static string QaAuthUriSetting { get; set; } = @"https://qa.sitelink.topcon.com/";

        public Client CreateClient(ClientConfiguration config, AccessToken token) {
            // The listener prefix uses the '+' wildcard host on port 80 under the same path as
            // AuthorizationRedirectUri, so a redirect sent to localhost reaches it.
            var listener = new PkceRedirectListener(@"http://+:80/Temporary_Listen_Addresses/norrilia8-sitelink2/");
            return new Client(config, token, listener);
        }

        public ClientConfiguration CreateConfiguration(bool isQa) {
            string APIUri, AuthUri, ClientId, ClientSecret;

            if(isQa) {
                ClientId = "<qa-client-id>";
                ClientSecret = "<qa-client-secret>";
                APIUri = QaApiUriSetting;
                AuthUri = QaAuthUriSetting;
            }
            else {
                ClientId = "<client-id>";
                ClientSecret = "<client-secret>";
                APIUri = ApiUriSetting;
                AuthUri = AuthUriSetting;
            }

            // A threshold of 600 means a token is refreshed once ten minutes or less of its
            // lifetime remain.
            return new ClientConfiguration {
                AccessTokenRefreshThreshold = 600,
                ApiUri = new Uri(APIUri),
                AuthorizationUri = new Uri(AuthUri),
                AuthorizationRedirectUri = "http://localhost/Temporary_Listen_Addresses/norrilia8-sitelink2/",
                ClientId = ClientId,
                ClientSecret = ClientSecret
            };
        }
    }
}
