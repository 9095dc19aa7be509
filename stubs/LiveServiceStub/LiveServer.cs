// Stand-in for the video site's live service (live.nicovideo.jp and its TCP alert stream), which
// can't be reached from here. It listens on 127.0.0.1 and answers as an HTTP proxy would, so the
// code keeps its URLs: a test sets WebRequest.DefaultWebProxy to Proxy, a run sets http_proxy.
// Routes are methods marked [Route(host, path)] in any file of this partial class; a request
// sent to 127.0.0.1 itself (a setting that names the stand-in) is routed by its path alone.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml.Serialization;

namespace Stubs.LiveService
{
    /// <summary>Marks a route; a path that ends with '/' takes every path beneath it.</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class RouteAttribute : Attribute
    {
        public RouteAttribute(string host, string path)
        {
            Host = host;
            Path = path;
        }

        public string Host { get; private set; }
        public string Path { get; private set; }

        public bool Matches(Uri url)
        {
            return (url.IsLoopback || url.Host == Host) && (url.AbsolutePath == Path || Path.EndsWith("/") && url.AbsolutePath.StartsWith(Path));
        }
    }

    public class StubRequest
    {
        public string Method { get; set; }
        public Uri Url { get; set; }
        public Dictionary<string, string> Headers { get; set; }
        public string Body { get; set; }

        public NameValueCollection Query
        {
            get { return Parse(Url.Query.TrimStart('?')); }
        }

        public NameValueCollection Form
        {
            get { return Parse(Body); }
        }

        private static NameValueCollection Parse(string text)
        {
            var result = new NameValueCollection();
            foreach (var pair in text.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var parts = pair.Split(new[] { '=' }, 2);
                // Decodes '+' as a space only in values, while form decoding turns it into a space
                // in names too.
                result.Add(Uri.UnescapeDataString(parts[0]), parts.Length > 1 ? Uri.UnescapeDataString(parts[1].Replace('+', ' ')) : "");
            }
            return result;
        }
    }

    public class StubResponse
    {
        public int StatusCode { get; set; }
        public string ContentType { get; set; }
        public byte[] Body { get; set; }

        public static StubResponse Text(string text, string contentType, int statusCode = 200)
        {
            return new StubResponse { StatusCode = statusCode, ContentType = contentType + "; charset=utf-8", Body = Encoding.UTF8.GetBytes(text) };
        }

        public static StubResponse Xml(string xml)
        {
            return Text("<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" + xml, "text/xml");
        }
    }

    public partial class LiveServer : IDisposable
    {
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        private readonly List<KeyValuePair<RouteAttribute, MethodInfo>> Routes_ = new List<KeyValuePair<RouteAttribute, MethodInfo>>();
        private readonly List<string> Chats_ = new List<string>();
        private readonly List<Stream> AlertClients_ = new List<Stream>();
        private readonly HashSet<int> Announced_ = new HashSet<int>();
        private TcpListener Http_;
        private TcpListener Alert_;
        private Timer Timer_;

        public LiveServer()
        {
            Programs = new List<StubProgram>();
            Stations = new List<StubStation>();
            AlertThread = "1000000001";
            PageSize = 18;
            foreach (var method in GetType().GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
                foreach (RouteAttribute route in method.GetCustomAttributes(typeof(RouteAttribute), false))
                    Routes_.Add(new KeyValuePair<RouteAttribute, MethodInfo>(route, method));
        }

        /// <summary>Lock this while changing the lists from outside.</summary>
        public readonly object SyncRoot = new object();
        public List<StubProgram> Programs { get; private set; }
        public List<StubStation> Stations { get; private set; }
        public string AlertThread { get; set; }
        public int PageSize { get; set; }
        public int Port { get; private set; }
        /// <summary>The alert stream's port, which the alert-server routes name; a test may name another.</summary>
        public int AlertPort { get; set; }

        public IWebProxy Proxy
        {
            get { return new WebProxy("127.0.0.1", Port); }
        }

        /// <summary>Listens on 127.0.0.1 at the given port (0: a free one) and a free alert port.</summary>
        public void Start(int port = 0)
        {
            Http_ = new TcpListener(IPAddress.Loopback, port);
            Http_.Start();
            Port = ((IPEndPoint)Http_.LocalEndpoint).Port;
            Alert_ = new TcpListener(IPAddress.Loopback, 0);
            Alert_.Start();
            AlertPort = ((IPEndPoint)Alert_.LocalEndpoint).Port;
            Run(() => Accept(Http_, ServeHttp));
            Run(() => Accept(Alert_, ServeAlert));
            Timer_ = new Timer(state => AnnounceDue(), null, 0, 1000);
        }

        public void Stop()
        {
            if (Timer_ != null) Timer_.Dispose();
            if (Http_ != null) Http_.Stop();
            if (Alert_ != null) Alert_.Stop();
            lock (SyncRoot)
            {
                foreach (var client in AlertClients_) client.Close();
                AlertClients_.Clear();
            }
        }

        public void Dispose()
        {
            Stop();
        }

        /// <summary>Adds a program; one whose start has come goes out on the alert stream at once.</summary>
        public void AddProgram(StubProgram program)
        {
            lock (SyncRoot) Programs.Add(program);
            AnnounceDue();
        }

        public StubProgram FindProgram(int id)
        {
            lock (SyncRoot) return Programs.FirstOrDefault(p => p.Id == id);
        }

        /// <summary>The station of that id, or one named after its id.</summary>
        public StubStation FindStation(string id)
        {
            lock (SyncRoot) return Stations.FirstOrDefault(s => s.Id == id) ?? new StubStation { Id = id, Name = id };
        }

        /// <summary>Reads a programs file (see StubData).</summary>
        public void Load(string path)
        {
            StubData data;
            using (var stream = File.OpenRead(path))
                data = (StubData)new XmlSerializer(typeof(StubData)).Deserialize(stream);
            lock (SyncRoot) Stations.AddRange(data.Stations ?? new List<StubStation>());
            foreach (var program in data.Programs ?? new List<StubProgram>())
            {
                if (program.Start == default(DateTime)) program.Start = DateTime.Now;
                AddProgram(program);
            }
        }

        public static long ToUnixTime(DateTime time)
        {
            return (long)(time.ToUniversalTime() - Epoch).TotalSeconds;
        }

        private static void Run(ThreadStart start)
        {
            new Thread(start) { IsBackground = true }.Start();
        }

        private static void Accept(TcpListener listener, Action<TcpClient> serve)
        {
            try
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient();
                    Run(() => serve(client));
                }
            }
            catch (Exception)
            {
                // The listener was stopped.
            }
        }

        private void ServeHttp(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            {
                try
                {
                    var lines = ReadUntil(stream, "\r\n\r\n").Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    var first = lines[0].Split(' ');
                    var request = new StubRequest { Method = first[0], Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) };
                    foreach (var line in lines.Skip(1))
                    {
                        int colon = line.IndexOf(':');
                        request.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                    }
                    // A proxy request names the absolute URI; a direct one names the path and the Host header.
                    request.Url = first[1].StartsWith("http://") ? new Uri(first[1]) : new Uri("http://" + request.Headers["Host"] + first[1]);
                    string value;
                    if (request.Headers.TryGetValue("Expect", out value) && value.ToLowerInvariant() == "100-continue")
                        Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                    // Only a Content-Length body is read; a chunked request body, which HTTP/1.1
                    // servers must accept, is left unread and the body taken as empty.
                    var body = new byte[request.Headers.TryGetValue("Content-Length", out value) ? int.Parse(value) : 0];
                    for (int read = 0, count; read < body.Length; read += count)
                        if ((count = stream.Read(body, read, body.Length - read)) == 0) break;
                    request.Body = Encoding.UTF8.GetString(body);
                    var response = Dispatch(request);
                    Write(stream, string.Format("HTTP/1.1 {0} {1}\r\nContent-Type: {2}\r\nContent-Length: {3}\r\nDate: {4:r}\r\nConnection: close\r\n\r\n",
                        response.StatusCode, response.StatusCode == 200 ? "OK" : "Error", response.ContentType, response.Body.Length, DateTime.UtcNow));
                    stream.Write(response.Body, 0, response.Body.Length);
                }
                catch (IOException)
                {
                    // The client went away.
                }
            }
        }

        private StubResponse Dispatch(StubRequest request)
        {
            var route = Routes_.Where(r => r.Key.Matches(request.Url)).OrderByDescending(r => r.Key.Path.Length).Select(r => r.Value).FirstOrDefault();
            if (route == null) return StubResponse.Text("not found: " + request.Url, "text/plain", 404);
            try
            {
                return (StubResponse)route.Invoke(this, new object[] { request });
            }
            catch (TargetInvocationException e)
            {
                return StubResponse.Text(e.InnerException.ToString(), "text/plain", 500);
            }
        }

        /// <summary>
        /// The alert stream: after a thread request ending in a NUL, it replays the last -res_from
        /// messages and then sends one chat, NUL-terminated, for each program that starts.
        /// </summary>
        private void ServeAlert(TcpClient client)
        {
            var stream = client.GetStream();
            try
            {
                var request = System.Xml.Linq.XElement.Parse(ReadUntil(stream, "\0").TrimEnd('\0'));
                if ((string)request.Attribute("thread") != AlertThread)
                {
                    client.Close();
                    return;
                }
                int resFrom = -((int?)request.Attribute("res_from") ?? 0);
                lock (SyncRoot)
                {
                    foreach (var chat in Chats_.Skip(Math.Max(0, Chats_.Count - resFrom)))
                        Write(stream, chat);
                    AlertClients_.Add(stream);
                }
            }
            catch (Exception)
            {
                client.Close();
            }
        }

        private void AnnounceDue()
        {
            lock (SyncRoot)
            {
                foreach (var program in Programs.Where(p => p.IsOnAir && !Announced_.Contains(p.Id)).ToList())
                {
                    Announced_.Add(program.Id);
                    var chat = string.Format("<chat thread=\"{0}\" no=\"{1}\" date=\"{2}\">{3},{4},{5}</chat>\0",
                        AlertThread, Chats_.Count + 1, ToUnixTime(DateTime.Now), program.Id, program.StationId, program.CasterId);
                    Chats_.Add(chat);
                    foreach (var client in AlertClients_.ToList())
                    {
                        try
                        {
                            Write(client, chat);
                        }
                        catch (Exception)
                        {
                            AlertClients_.Remove(client);
                        }
                    }
                }
            }
        }

        private static string ReadUntil(Stream stream, string end)
        {
            var bytes = new MemoryStream();
            while (true)
            {
                int b = stream.ReadByte();
                if (b < 0) throw new IOException("closed");
                bytes.WriteByte((byte)b);
                var text = Encoding.UTF8.GetString(bytes.ToArray());
                if (text.EndsWith(end)) return text;
            }
        }

        private static void Write(Stream stream, string text)
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
