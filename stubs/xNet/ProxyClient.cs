// Stands in for the proxy clients of the xNet library, which NuGet does not serve here: "host:port"
// parsing and the opening handshake of HTTP, SOCKS4 and SOCKS5 proxies.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace xNet
{
    public abstract class ProxyClient
    {
        public string Host { get; private set; }
        public int Port { get; private set; }

        protected static T FromText<T>(string proxy) where T : ProxyClient, new()
        {
            int colon = proxy.LastIndexOf(':');
            if (colon < 1)
                throw new FormatException("Not host:port: " + proxy);
            T client = new T();
            client.Host = proxy.Substring(0, colon);
            client.Port = int.Parse(proxy.Substring(colon + 1));
            return client;
        }

        /// <summary>Asks the proxy, over its open stream, for a tunnel to host:port.</summary>
        internal abstract void Connect(Stream stream, string host, int port);

        protected static byte[] Read(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) == 0)
                    throw new HttpException("The proxy closed the connection");
            return buffer;
        }
    }

    public class HttpProxyClient : ProxyClient
    {
        public static HttpProxyClient Parse(string proxy) { return FromText<HttpProxyClient>(proxy); }

        // An HTTP proxy is sent the absolute-URI request itself; no tunnel is opened first.
        internal override void Connect(Stream stream, string host, int port) { }
    }

    public class Socks4ProxyClient : ProxyClient
    {
        public static Socks4ProxyClient Parse(string proxy) { return FromText<Socks4ProxyClient>(proxy); }

        // Version 4, CONNECT, port, IPv4 address, empty user id; reply code 90 grants it.
        internal override void Connect(Stream stream, string host, int port)
        {
            IPAddress address = Array.Find(Dns.GetHostAddresses(host), a => a.AddressFamily == AddressFamily.InterNetwork);
            var request = new byte[] { 4, 1, (byte)(port >> 8), (byte)port, 0, 0, 0, 0, 0 };
            address.GetAddressBytes().CopyTo(request, 4);
            stream.Write(request, 0, request.Length);
            if (Read(stream, 8)[1] != 90)
                throw new HttpException("The SOCKS4 proxy refused the connection");
        }
    }

    public class Socks5ProxyClient : ProxyClient
    {
        public static Socks5ProxyClient Parse(string proxy) { return FromText<Socks5ProxyClient>(proxy); }

        // Greeting offering no authentication, then CONNECT to the host by name and port.
        internal override void Connect(Stream stream, string host, int port)
        {
            stream.Write(new byte[] { 5, 1, 0 }, 0, 3);
            byte[] method = Read(stream, 2);
            if (method[0] != 5 || method[1] != 0)
                throw new HttpException("The SOCKS5 proxy refused the greeting");
            byte[] name = Encoding.ASCII.GetBytes(host);
            var request = new byte[7 + name.Length];
            request[0] = 5; request[1] = 1; request[3] = 3; request[4] = (byte)name.Length;
            name.CopyTo(request, 5);
            request[5 + name.Length] = (byte)(port >> 8);
            request[6 + name.Length] = (byte)port;
            stream.Write(request, 0, request.Length);
            // Reply: version, code, reserved, address type, then the bound address and port.
            byte[] reply = Read(stream, 5);
            if (reply[1] != 0)
                throw new HttpException("The SOCKS5 proxy refused the connection");
            Read(stream, (reply[3] == 1 ? 3 : reply[3] == 4 ? 15 : reply[4]) + 2);
        }
    }
}
