// Stand-in for the program's config service (the SOAP 1.1 service at ConfigSoapUri, by default
// http://namaalert.example/config.asmx) that 011 asks at start for its latest version and for new
// values of its settings. It answers GetSettings with the pairs of the server's own Config list.
using System.Collections.Generic;
using System.Xml.Linq;

namespace Stubs.LiveService
{
    public partial class LiveServer
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace ConfigService = "http://namaalert.example/";

        private readonly Dictionary<string, string> Config_ = new Dictionary<string, string>();

        /// <summary>The settings the config service hands out (key LatestVersion: the newest version, as yy-MM-dd).</summary>
        public Dictionary<string, string> Config
        {
            get { return Config_; }
        }

        /// <summary>GetSettings(version): every pair of Config, in a SOAP envelope.</summary>
        [Route("namaalert.example", "/config.asmx")]
        private StubResponse ConfigSoap(StubRequest request)
        {
            var call = XDocument.Parse(request.Body).Root.Element(Soap + "Body").Element(ConfigService + "GetSettings");
            if (call == null) return StubResponse.Text("no such operation", "text/plain", 500);
            var result = new XElement(ConfigService + "GetSettingsResult");
            lock (SyncRoot)
                foreach (var pair in Config_)
                    result.Add(new XElement(ConfigService + "KeyValuePair",
                        new XElement(ConfigService + "Key", pair.Key),
                        new XElement(ConfigService + "Value", pair.Value)));
            return StubResponse.Xml(new XElement(Soap + "Envelope",
                new XElement(Soap + "Body", new XElement(ConfigService + "GetSettingsResponse", result))).ToString());
        }
    }
}
