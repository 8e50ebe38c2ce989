
/*
 * Builds a ClientConfiguration, QA or not, then a Client from it and an AccessToken.
 */
namespace Norrilia.Readers.Sitelink2Api
{
    public interface IClientFactory
    {
        ClientConfiguration CreateConfiguration(bool isQa);
        Client CreateClient(ClientConfiguration config, AccessToken token);
    }
}
