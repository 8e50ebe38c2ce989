/*
 * Builds Clients that share one service base URI: BaseUriSetting, then the environment name, then
 * a slash, fixed when the factory is constructed. Each CreateClient call gives its client a new
 * HttpInterceptor holding that caller's credentials and sets the same URI as the HttpClient's base
 * address.
 */
using System;
using System.Security;

namespace Norrilia.Readers.Pavelink
{
    public interface IClientFactory
    {
        Client CreateClient(string clientId, SecureString clientSecret);
    }

    public class ClientFactory : IClientFactory
    {
        /// <summary>Server setting; the default is the service's own address.</summary>
        public static string BaseUriSetting { get; set; } = "https://pavelink.topcon.io/v1/";

        private readonly Uri _baseUri;

        public ClientFactory() : this("") { }

        public ClientFactory(string environment)
        {
            // A null, empty or blank environment falls back to "production", so the parameterless
            // constructor gives BaseUriSetting + "production/".
            if (string.IsNullOrWhiteSpace(environment))
            {
                environment = "production";
            }

            // BaseUriSetting is read only here, so a later change affects only factories built
            // afterwards. It needs a trailing slash, or the environment joins the previous
            // segment.
            _baseUri = new Uri(BaseUriSetting + environment + "/");
        }

        public Client CreateClient(string clientId, SecureString clientSecret)
        {
            var client = new Client(new HttpInterceptor(_baseUri, clientId, clientSecret));
            // The base address lets the services pass relative paths such as
            // "thermalmappers/tracks?...".
            client.WebClient.BaseAddress = _baseUri;
            return client;
        }
    }
}
