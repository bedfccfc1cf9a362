// Stands in for the HTTP client of the xNet library, which NuGet does not serve here: one GET,
// made through a proxy, with the members Proxy_Checker (007) calls.
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace xNet
{
    public class HttpException : Exception
    {
        public HttpException(string message, Exception inner = null) : base(message, inner) { }
    }

    public class HttpRequest : IDisposable
    {
        private readonly TcpClient client = new TcpClient();

        public string UserAgent { get; set; }
        public ProxyClient Proxy { get; set; }
        /// <summary>Milliseconds allowed to connect, and then for each read or write.</summary>
        public int ConnectTimeout { get; set; } = 60000;

        /// <summary>Sends a GET for url through Proxy and returns the body of a 2xx answer; any
        /// other outcome throws HttpException.</summary>
        public string Get(string url)
        {
            try
            {
                var uri = new Uri(url);
                if (!client.ConnectAsync(Proxy?.Host ?? uri.Host, Proxy?.Port ?? uri.Port).Wait(ConnectTimeout))
                    throw new HttpException("Connecting timed out");
                client.ReceiveTimeout = client.SendTimeout = ConnectTimeout;
                Stream stream = client.GetStream();
                Proxy?.Connect(stream, uri.Host, uri.Port);
                string target = Proxy is HttpProxyClient ? uri.AbsoluteUri : uri.PathAndQuery;
                byte[] request = Encoding.ASCII.GetBytes("GET " + target + " HTTP/1.1\r\nHost: " + uri.Authority
                    + "\r\nUser-Agent: " + UserAgent + "\r\nConnection: close\r\n\r\n");
                stream.Write(request, 0, request.Length);
                string answer = new StreamReader(stream).ReadToEnd();
                Match head = Regex.Match(answer, "^HTTP/1\\.[01] 2\\d\\d[^\\n]*\\n(?:[^\\n]+\\n)*?\\r?\\n");
                if (!head.Success)
                    throw new HttpException("The request failed: " + answer.Split('\n')[0]);
                return answer.Substring(head.Length);
            }
            catch (HttpException) { throw; }
            catch (Exception e)
            {
                throw new HttpException(e.GetBaseException().Message, e);
            }
        }

        public void Dispose()
        {
            client.Close();
        }
    }
}
