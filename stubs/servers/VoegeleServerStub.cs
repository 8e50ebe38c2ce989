// Stand-in for the Vögele (Wirtgen group) file share, https://wwshare.services.wirtgen-group.com/:
// a share link "<host>download?md5=<id>" returns the CSV <id>.csv of the sample folder, or 404.
using System.IO;
using System.Net;

namespace Norrilia.TestServers
{
    public sealed class VoegeleServerStub : ServerStub
    {
        public VoegeleServerStub(string folder) : base(folder) { }

        /// <summary>Value for the client's share host setting.</summary>
        public string ShareHost => BaseUri.ToString();

        /// <summary>The share link of a file id, as a user would paste it.</summary>
        public string LinkFor(string id) => BaseUri + "download?md5=" + id;

        protected override void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            var id = request.QueryString["md5"];
            var file = string.IsNullOrEmpty(id) ? null : LocalPath(id + ".csv");
            if (request.Url.AbsolutePath != "/download" || file == null || !File.Exists(file))
                Reply(response, 404, "text/html", "<html><body>File not found</body></html>");
            else
                Reply(response, 200, "text/csv", File.ReadAllBytes(file));
        }
    }
}
