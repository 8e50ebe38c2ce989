// Stand-in for the eRoutes DraraRen web service v4.0 (SOAP 1.1 over HTTP, Basic credentials
// "<domain>/<user>"), written from the client's contract: actions getProjectSettings and
// getProjectSetting, faults permissionDeniedFault and invalidArgumentsFault. The sample folder's
// *.xml files hold <projectSetting> elements (schema Common-v9) as the service returns them.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;
using System.Xml.Linq;

namespace Norrilia.TestServers
{
    public sealed class ERoutesServerStub : ServerStub
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace Common = "http://eRoutes.info/webservices/schema/Common-v9/";
        private const string ActionRoot = "http://eRoutes.info/webservices/DraraRenService/";

        private static readonly XNamespace DataContractFaults = "http://schemas.datacontract.org/2004/07/TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4";

        private readonly string _domain, _user, _password;

        public ERoutesServerStub(string folder, string domain, string user, string password) : base(folder)
        {
            _domain = domain;
            _user = user;
            _password = password;
        }

        /// <summary>Value for the client's web service address setting.</summary>
        public string ServiceUrl => BaseUri + "api/webservices/DraraRenServiceV40";

        protected override void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            var credentials = BasicCredentials(request);
            if (credentials == null || credentials.Item1 != _domain + "/" + _user || credentials.Item2 != _password)
            {
                response.AddHeader("WWW-Authenticate", "Basic realm=\"eRoutes\"");
                Reply(response, 401, "text/html", "<html><body>Unauthorized</body></html>", "Unauthorized");
                return;
            }
            if (request.HttpMethod != "POST" || request.Url.AbsolutePath != new Uri(ServiceUrl).AbsolutePath)
            {
                Reply(response, 404, "text/html", "<html><body>Not found</body></html>");
                return;
            }
            var action = (request.Headers["SOAPAction"] ?? "").Trim('"');
            var call = XDocument.Parse(ReadBody(request)).Root?.Element(Soap + "Body")?.Elements().FirstOrDefault();
            string Value(string name) => call?.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value;
            if (call == null || action != ActionRoot + call.Name.LocalName)
            {
                Fault(response, Common, "s:Client", "Unknown action.", null);
                return;
            }
            // Replies take the shape this client's runtime reads for the contract: .NET writes the
            // request element in the service namespace and reads fault details as XML (schema
            // Common-v9); Mono writes it without a namespace and reads details as data contracts.
            var reply = call.Name.Namespace;
            var faults = reply == XNamespace.None ? DataContractFaults : Common;
            if (Value("domainID") != _domain)
            {
                Fault(response, faults, "s:Client", "Permission denied for this domain.", "permissionDeniedFault");
                return;
            }
            var projects = Directory.GetFiles(Folder, "*.xml").OrderBy(f => f, StringComparer.Ordinal)
                .SelectMany(f => XDocument.Load(f).Descendants(Common + "projectSetting"))
                .Where(p => (string)p.Element(Common + "domain")?.Element(Common + "domainID") == _domain).ToList();
            if (call.Name.LocalName == "getProjectSettings")
            {
                DateTime from, to;
                try
                {
                    from = XmlConvert.ToDateTime(Value("startDateTime"), XmlDateTimeSerializationMode.RoundtripKind);
                    to = XmlConvert.ToDateTime(Value("endDateTime"), XmlDateTimeSerializationMode.RoundtripKind);
                }
                catch (Exception)
                {
                    from = to = DateTime.MaxValue;
                }
                if (from > to)
                {
                    Fault(response, faults, "s:Client", "Invalid date range.", "invalidArgumentsFault");
                    return;
                }
                var found = projects.Where(p =>
                {
                    var start = XmlConvert.ToDateTime(p.Element(Common + "startTime").Elements().First(e => e.Name.LocalName == "DateTime").Value, XmlDateTimeSerializationMode.RoundtripKind);
                    return start >= from && start <= to;
                });
                Envelope(response, new XElement(reply + "getProjectSettingsResponse", found));
            }
            else if (call.Name.LocalName == "getProjectSetting")
            {
                var project = projects.FirstOrDefault(p => (string)p.Element(Common + "projectID") == Value("projectID"));
                if (project == null) Fault(response, faults, "s:Client", "Unknown project.", "invalidArgumentsFault");
                else Envelope(response, new XElement(reply + "getProjectSettingResponse", project));
            }
            else
            {
                Fault(response, faults, "s:Client", "Unknown action.", null);
            }
        }

        private static void Envelope(HttpListenerResponse response, XElement body, int status = 200)
        {
            var envelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap.NamespaceName), new XElement(Soap + "Body", body));
            Reply(response, status, "text/xml; charset=utf-8", envelope.ToString(SaveOptions.DisableFormatting));
        }

        private static void Fault(HttpListenerResponse response, XNamespace faults, string code, string text, string detail)
        {
            Envelope(response, new XElement(Soap + "Fault",
                new XElement("faultcode", code), new XElement("faultstring", text),
                detail == null ? null : new XElement("detail", new XElement(faults + detail))), 500);
        }
    }
}
