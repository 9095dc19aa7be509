// Stand-in for what the program (011) reads beside the live service: its config service (the SOAP
// 1.1 service at ConfigSoapUri, by default http://namaalert.example/config.asmx), asked at start
// for the latest version and new values of its settings, which answers GetSettings with the pairs
// of the server's own Config list; and the station icons (icon.nicovideo.jp, icon.nimg.jp), a
// blank image for each station of the list.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Stubs.LiveService
{
    public partial class LiveServer
    {
        /// <summary>A blank 1x1 GIF, the placeholder for every station's icon.</summary>
        private static readonly byte[] BlankIcon =
        {
            0x47, 0x49, 0x46, 0x38, 0x39, 0x61, 0x01, 0x00, 0x01, 0x00, 0x80, 0x00, 0x00, 0xFF, 0xFF, 0xFF,
            0x00, 0x00, 0x00, 0x2C, 0x00, 0x00, 0x00, 0x00, 0x01, 0x00, 0x01, 0x00, 0x00, 0x02, 0x02, 0x44,
            0x01, 0x00, 0x3B
        };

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
            XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/", service = "http://namaalert.example/";
            var call = XDocument.Parse(request.Body).Root.Element(soap + "Body").Element(service + "GetSettings");
            if (call == null) return StubResponse.Text("no such operation", "text/plain", 500);
            var result = new XElement(service + "GetSettingsResult");
            lock (SyncRoot)
                foreach (var pair in Config_)
                    result.Add(new XElement(service + "KeyValuePair",
                        new XElement(service + "Key", pair.Key),
                        new XElement(service + "Value", pair.Value)));
            return StubResponse.Xml(new XElement(soap + "Envelope",
                new XElement(soap + "Body", new XElement(service + "GetSettingsResponse", result))).ToString());
        }

        /// <summary>A station's icon, named after its id (co1234.jpg): the blank image for a station of the list.</summary>
        [Route("icon.nicovideo.jp", "/community/")]
        [Route("icon.nicovideo.jp", "/channel/")]
        [Route("icon.nimg.jp", "/community/")]
        [Route("icon.nimg.jp", "/channel/")]
        private StubResponse StationIcon(StubRequest request)
        {
            var id = Path.GetFileNameWithoutExtension(request.Url.AbsolutePath);
            bool known;
            lock (SyncRoot) known = Stations.Any(s => s.Id == id);
            if (!known) return StubResponse.Text("no icon", "text/plain", 404);
            return new StubResponse { StatusCode = 200, ContentType = "image/gif", Body = BlankIcon };
        }
    }
}
