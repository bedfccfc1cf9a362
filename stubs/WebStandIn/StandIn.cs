// Stands in for the servers that 003, 005, 006 and 007 talk to and this machine can't reach: the proxy-list
// and search pages (answered from a folder of pages), the proxy judges (which answer what the request looked
// like) and the proxies themselves: HTTP (transparent, anonymous, elite), SOCKS4/4a and SOCKS5, each of which
// relays to the web listener whatever host was asked, as this machine stands in for the internet.
// Everything listens on 127.0.0.1 only; a dead proxy is a port where nothing listens.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace WebStandIn
{
    public sealed class StandIn : IDisposable
    {
        // Headers that carry the client's address, and the ones by which a proxy gives itself away otherwise.
        private static readonly string[] ForwardingHeaders = { "X-Forwarded-For", "Forwarded", "Forwarded-For", "X-Forwarded", "Client-IP", "X-Client-IP", "X-Real-IP", "X-Originating-IP" };
        private static readonly string[] ProxyHeaders = { "Via", "Proxy-Connection", "XRoxy-Connection", "X-Proxy-ID" };

        private readonly string pages;
        private readonly List<TcpListener> listeners = new List<TcpListener>();
        private int webPort;

        public StandIn(string pagesFolder)
        {
            pages = Path.GetFullPath(pagesFolder).TrimEnd(Path.DirectorySeparatorChar);
        }

        public int Web(int port)
        {
            return webPort = Listen(port, ServeWeb);
        }

        public int HttpProxy(int port, string mode)
        {
            if (mode != "transparent" && mode != "anonymous" && mode != "elite")
                throw new ArgumentException("unknown anonymity mode " + mode);
            return Listen(port, (client, stream) => ServeHttpProxy(client, stream, mode));
        }

        public int Socks4(int port)
        {
            return Listen(port, ServeSocks4);
        }

        public int Socks5(int port)
        {
            return Listen(port, ServeSocks5);
        }

        public void Dispose()
        {
            lock (listeners)
            {
                foreach (TcpListener listener in listeners)
                    listener.Stop();
                listeners.Clear();
            }
        }

        private int Listen(int port, Action<TcpClient, NetworkStream> serve)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            lock (listeners)
                listeners.Add(listener);
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = listener.AcceptTcpClient(); }
                    catch { return; }
                    new Thread(() =>
                    {
                        try
                        {
                            using (client)
                            {
                                client.ReceiveTimeout = client.SendTimeout = 60000;
                                serve(client, client.GetStream());
                            }
                        }
                        catch (Exception e)
                        {
                            Log("connection on port " + port + " dropped: " + e.Message);
                        }
                    }) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        private void ServeWeb(TcpClient client, NetworkStream stream)
        {
            string[] lines = ReadHead(stream);
            string[] request = lines[0].Split(' ');
            var headers = lines.Skip(1).Where(l => l.Contains(':'))
                .Select(l => new KeyValuePair<string, string>(l.Substring(0, l.IndexOf(':')).Trim(), l.Substring(l.IndexOf(':') + 1).Trim())).ToList();
            string length = headers.Where(h => h.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase)).Select(h => h.Value).FirstOrDefault();
            if (length != null)
                ReadExactly(stream, int.Parse(length));

            string target = OriginForm(request.Length > 1 ? request[1] : "/");
            string path = target, query = "";
            if (target.Contains('?'))
            {
                path = target.Substring(0, target.IndexOf('?'));
                query = target.Substring(target.IndexOf('?') + 1);
            }
            path = Uri.UnescapeDataString(path);
            string file = null;
            try { file = Path.GetFullPath(Path.Combine(pages, path.TrimStart('/'))); }
            catch (Exception) { }

            string what, type = "text/html";
            byte[] body;
            if (path == "/search")
            {
                what = "search";
                body = Encoding.UTF8.GetBytes(Search(query));
            }
            else if (file != null && file.StartsWith(pages + Path.DirectorySeparatorChar) && File.Exists(file))
            {
                what = "page " + file.Substring(pages.Length + 1);
                if (!file.EndsWith(".htm", StringComparison.OrdinalIgnoreCase) && !file.EndsWith(".html", StringComparison.OrdinalIgnoreCase))
                    type = "text/plain";
                body = File.ReadAllBytes(file);
            }
            else
            {
                what = "judge";
                body = Encoding.UTF8.GetBytes(Judge(((IPEndPoint)client.Client.RemoteEndPoint).Address.ToString(), headers));
            }
            Log("web " + client.Client.RemoteEndPoint + " " + lines[0] + " -> " + what + ", " + body.Length + " bytes");
            // Every answer is 200 OK. A path with no page behind it gets the judge's page, where a
            // plain web server would answer 404 Not Found.
            Write(stream, "HTTP/1.1 200 OK\r\nContent-Type: " + type + "; charset=utf-8\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
            if (request[0] != "HEAD")
                stream.Write(body, 0, body.Length);
        }

        // A page of links to each page in the folder whose text contains the q parameter.
        // The links lead to this listener, whatever engine host the request named.
        private string Search(string query)
        {
            string text = query.Split('&').Where(p => p.StartsWith("q=")).Select(p => WebUtility.UrlDecode(p.Substring(2))).FirstOrDefault() ?? "";
            var html = new StringBuilder("<html><head><title>Search: " + WebUtility.HtmlEncode(text) + "</title></head><body>\n");
            foreach (string file in Directory.GetFiles(pages, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal))
            {
                if (File.ReadAllText(file).IndexOf(text, StringComparison.OrdinalIgnoreCase) < 0)
                    continue;
                string name = file.Substring(pages.Length + 1).Replace(Path.DirectorySeparatorChar, '/');
                html.AppendFormat("<a href=\"{0}\">{1}</a><br>\n", WebUtility.HtmlEncode("http://127.0.0.1:" + webPort + "/" + Uri.EscapeUriString(name)), WebUtility.HtmlEncode(name));
            }
            return html.Append("</body></html>\n").ToString();
        }

        // What the request looked like to this server, then the verdict on the proxy it came through.
        private static string Judge(string remoteAddress, List<KeyValuePair<string, string>> headers)
        {
            var html = new StringBuilder("<html><head><title>Proxy judge</title></head><body>\n<pre>\nREMOTE_ADDR = " + remoteAddress + "\n");
            foreach (var header in headers)
                html.Append(("HTTP_" + header.Key.ToUpperInvariant().Replace('-', '_') + " = " + header.Value).Replace("<", "&lt;")).Append('\n');
            html.Append("</pre>\n");
            bool forwarded = headers.Any(h => ForwardingHeaders.Contains(h.Key, StringComparer.OrdinalIgnoreCase) &&
                h.Value.Split(' ', ',', ';', '=', '"', '[', ']').Any(IsAddress));
            if (forwarded)
                html.Append("<p><b>transparent proxy</b>: Your IP is detected</p>\n");
            else if (headers.Any(h => ForwardingHeaders.Concat(ProxyHeaders).Contains(h.Key, StringComparer.OrdinalIgnoreCase)))
                html.Append("<p><b>anonymous proxy</b></p>\n");
            else
                html.Append("<p><b>high-anonymous (elite) proxy</b></p>\n");
            return html.Append("</body></html>\n").ToString();
        }

        private static bool IsAddress(string text)
        {
            IPAddress address;
            return (text.Count(c => c == '.') == 3 || text.Contains(':')) && IPAddress.TryParse(text, out address);
        }

        private void ServeHttpProxy(TcpClient client, NetworkStream stream, string mode)
        {
            string[] lines = ReadHead(stream);
            string[] request = lines[0].Split(' ');
            string peer = ((IPEndPoint)client.Client.RemoteEndPoint).Address.ToString();
            Log("http " + ((IPEndPoint)client.Client.LocalEndPoint).Port + " " + mode + " " + client.Client.RemoteEndPoint + " " + lines[0]);
            if (request.Length != 3)
            {
                Write(stream, "HTTP/1.1 400 Bad Request\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                return;
            }
            using (TcpClient upstream = new TcpClient("127.0.0.1", webPort))
            {
                if (request[0] == "CONNECT")
                    Write(stream, "HTTP/1.1 200 Connection established\r\n\r\n");
                else
                {
                    var head = new StringBuilder(request[0] + " " + OriginForm(request[1]) + " " + request[2] + "\r\n");
                    foreach (string line in lines.Skip(1).Where(l => l.Length > 0))
                        if (!line.StartsWith("Proxy-", StringComparison.OrdinalIgnoreCase) && !line.StartsWith("Connection:", StringComparison.OrdinalIgnoreCase))
                            head.Append(line).Append("\r\n");
                    if (mode == "transparent")
                        head.Append("X-Forwarded-For: " + peer + "\r\n");
                    if (mode != "elite")
                        head.Append("Via: 1.1 127.0.0.1:" + ((IPEndPoint)client.Client.LocalEndPoint).Port + "\r\n");
                    Write(upstream.GetStream(), head.Append("Connection: close\r\n\r\n").ToString());
                }
                // An answer says this proxy closes after it, so the client won't send on this connection again.
                Relay(client, upstream, request[0] == "CONNECT" ? null : "Proxy-Connection: close");
            }
        }

        private void ServeSocks4(TcpClient client, NetworkStream stream)
        {
            byte[] request = ReadExactly(stream, 8); // version, command, port, address
            ReadZeroTerminated(stream); // user id
            string host = new IPAddress(request.Skip(4).ToArray()).ToString();
            if (request[4] == 0 && request[5] == 0 && request[6] == 0 && request[7] != 0)
                host = ReadZeroTerminated(stream); // 4a: the host name follows
            Log("socks4 " + client.Client.RemoteEndPoint + " CONNECT " + host + ":" + (request[2] << 8 | request[3]));
            // Only CONNECT (command 1) is served. A SOCKS4 BIND request (command 2) is refused
            // with code 0x5B, although SOCKS4 defines BIND.
            if (request[0] != 4 || request[1] != 1)
            {
                stream.Write(new byte[] { 0, 0x5B, 0, 0, 0, 0, 0, 0 }, 0, 8);
                return;
            }
            using (TcpClient upstream = new TcpClient("127.0.0.1", webPort))
            {
                stream.Write(new byte[] { 0, 0x5A, request[2], request[3], request[4], request[5], request[6], request[7] }, 0, 8);
                Relay(client, upstream);
            }
        }

        private void ServeSocks5(TcpClient client, NetworkStream stream)
        {
            byte[] greeting = ReadExactly(stream, 2);
            byte[] methods = ReadExactly(stream, greeting[1]);
            if (greeting[0] != 5 || !methods.Contains((byte)0))
            {
                stream.Write(new byte[] { 5, 0xFF }, 0, 2);
                return;
            }
            stream.Write(new byte[] { 5, 0 }, 0, 2);
            byte[] request = ReadExactly(stream, 4); // version, command, reserved, address type
            string host;
            if (request[3] == 1 || request[3] == 4)
                host = new IPAddress(ReadExactly(stream, request[3] == 1 ? 4 : 16)).ToString();
            else if (request[3] == 3)
                host = Encoding.ASCII.GetString(ReadExactly(stream, ReadExactly(stream, 1)[0]));
            else
            {
                stream.Write(new byte[] { 5, 8, 0, 1, 0, 0, 0, 0, 0, 0 }, 0, 10);
                return;
            }
            byte[] port = ReadExactly(stream, 2);
            Log("socks5 " + client.Client.RemoteEndPoint + " " + (request[1] == 1 ? "CONNECT " : "command " + request[1] + " ") + host + ":" + (port[0] << 8 | port[1]));
            // Only CONNECT is served. BIND and UDP ASSOCIATE get reply code 7 (command not
            // supported), although SOCKS5 defines both.
            if (request[1] != 1)
            {
                stream.Write(new byte[] { 5, 7, 0, 1, 0, 0, 0, 0, 0, 0 }, 0, 10);
                return;
            }
            using (TcpClient upstream = new TcpClient("127.0.0.1", webPort))
            {
                stream.Write(new byte[] { 5, 0, 0, 1, 127, 0, 0, 1, (byte)(webPort >> 8), (byte)webPort }, 0, 10);
                Relay(client, upstream);
            }
        }

        // Copies each way until the web listener has answered and closed; answerHeader is added to the answer head.
        private static void Relay(TcpClient client, TcpClient upstream, string answerHeader = null)
        {
            client.GetStream().CopyToAsync(upstream.GetStream()).ContinueWith(t =>
            {
                try { if (t.Exception == null) upstream.Client.Shutdown(SocketShutdown.Send); }
                catch (Exception) { }
            });
            if (answerHeader != null)
                Write(client.GetStream(), string.Join("\r\n", ReadHead(upstream.GetStream())) + "\r\n" + answerHeader + "\r\n\r\n");
            upstream.GetStream().CopyTo(client.GetStream());
        }

        // "http://host/path?query" -> "/path?query"; an origin-form target stays as it is.
        private static string OriginForm(string target)
        {
            if (!target.Contains("://"))
                return target;
            int slash = target.IndexOf('/', target.IndexOf("://") + 3);
            return slash < 0 ? "/" : target.Substring(slash);
        }

        private static string[] ReadHead(Stream stream)
        {
            var head = new StringBuilder();
            int b, n;
            while ((b = stream.ReadByte()) >= 0 && head.Length < 65536)
            {
                head.Append((char)b);
                n = head.Length;
                if (n >= 4 && head[n - 1] == '\n' && head[n - 2] == '\r' && head[n - 3] == '\n' && head[n - 4] == '\r')
                    return head.ToString(0, n - 4).Split(new[] { "\r\n" }, StringSplitOptions.None);
            }
            throw new IOException("the head was cut short");
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) == 0)
                    throw new IOException("the connection closed early");
            return buffer;
        }

        private static string ReadZeroTerminated(Stream stream)
        {
            var text = new StringBuilder();
            for (int b; (b = stream.ReadByte()) != 0; text.Append((char)b))
                if (b < 0)
                    throw new IOException("the connection closed early");
            return text.ToString();
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static void Log(string line)
        {
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + line);
        }
    }
}
