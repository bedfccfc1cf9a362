using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Proxy_Multiply.Properties;

namespace Proxy_Multiply
{
    public partial class frmMain
    {
        #region Testing

        private static readonly Regex digitsOnly = new Regex("[^0-9]");
        private ManualResetEvent _doneGettingIP = new ManualResetEvent(false);
        private long _numberOfTestingThreads;
        private readonly object _DeadProxyLocker = new object();

        /// <summary>
        /// Tests the proxies selected in the list, as TestAllProxies does the whole list.
        /// </summary>
        private void TestSelectedProxies()
        {
            List<Proxy> list = GetSelectedProxies();
            if (list.Count == 0)
            {
                AddStatusText("No proxies selected to test!");
                return;
            }

            //if the abort testing switch has not been thrown, do not continue to test the proxies
            if (_AbortTesting == false)
                return;

            LoadGeoIp();
            _AbortTesting = false;
            DisableButtons();

            BackgroundWorker bwTest = new BackgroundWorker();
            bwTest.DoWork += new DoWorkEventHandler(bgTestProxies_DoWork);
            bwTest.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgTestProxies_RunWorkerCompleted);
            bwTest.RunWorkerAsync(list);
        }

        private void lvContextTest_Click(object sender, EventArgs e)
        {
            TestSelectedProxies();
        }

        #endregion

        #region SOCKS

        /// <summary>
        /// Asks the proxy (SOCKS4) to connect to the check server and fetches its page through it.
        /// </summary>
        private SOCKS_Response SOCKS4Connect(string address)
        {
            return SocksGet(address, "SOCKS4", (stream, target) =>
            {
                IPAddress ip = Dns.GetHostAddresses(target.Host).First(a => a.AddressFamily == AddressFamily.InterNetwork);
                // version 4, CONNECT, port, address, empty user id
                byte[] request = new byte[9];
                request[0] = 4;
                request[1] = 1;
                request[2] = (byte)(target.Port >> 8);
                request[3] = (byte)target.Port;
                ip.GetAddressBytes().CopyTo(request, 4);
                stream.Write(request, 0, request.Length);
                return ReadReply(stream, 8)[1] == 0x5A; // request granted
            });
        }

        /// <summary>
        /// Asks the proxy (SOCKS5, no authentication) to connect to the check server and fetches its page through it.
        /// </summary>
        private SOCKS_Response SOCKS5Connect(string address)
        {
            return SocksGet(address, "SOCKS5", (stream, target) =>
            {
                stream.Write(new byte[] { SOCKS5_VERSION_NUMBER, 1, SOCKS5_AUTH_METHOD_NO_AUTHENTICATION_REQUIRED }, 0, 3);
                if (ReadReply(stream, 2)[1] != SOCKS5_AUTH_METHOD_NO_AUTHENTICATION_REQUIRED)
                    return false;

                IPAddress ip;
                bool isIp = IPAddress.TryParse(target.Host, out ip) && ip.AddressFamily == AddressFamily.InterNetwork;
                List<byte> request = new List<byte> { SOCKS5_VERSION_NUMBER, SOCKS5_CMD_CONNECT, SOCKS5_RESERVED, isIp ? SOCKS5_ADDRTYPE_IPV4 : SOCKS5_ADDRTYPE_DOMAIN_NAME };
                if (isIp)
                    request.AddRange(ip.GetAddressBytes());
                else
                {
                    request.Add((byte)target.Host.Length);
                    request.AddRange(Encoding.ASCII.GetBytes(target.Host));
                }
                request.Add((byte)(target.Port >> 8));
                request.Add((byte)target.Port);
                stream.Write(request.ToArray(), 0, request.Count);

                byte[] reply = ReadReply(stream, 4);
                if (reply[1] != SOCKS5_CMD_REPLY_SUCCEEDED)
                    return false;
                // skip the bound address and port
                ReadReply(stream, reply[3] == SOCKS5_ADDRTYPE_IPV4 ? 6 : reply[3] == SOCKS5_ADDRTYPE_IPV6 ? 18 : ReadReply(stream, 1)[0] + 2);
                return true;
            });
        }

        /// <summary>
        /// Connects to the proxy within HTTP_Timeout, lets handshake ask it for the check server, then makes a GET
        /// through it; the proxy works when the page answers 200.
        /// </summary>
        private static SOCKS_Response SocksGet(string address, string name, Func<NetworkStream, Uri, bool> handshake)
        {
            SOCKS_Response result = new SOCKS_Response();
            Uri target = new Uri(Resources.HTTP_CheckUrl1);
            int timeout = Settings.Default.HTTP_Timeout * 1000;
            Stopwatch watch = Stopwatch.StartNew();
            using (TcpClient client = new TcpClient())
            {
                IAsyncResult connecting = client.BeginConnect(address.Split(':')[0], int.Parse(address.Split(':')[1], CultureInfo.InvariantCulture), null, null);
                if (!connecting.AsyncWaitHandle.WaitOne(timeout))
                    return result;
                client.EndConnect(connecting);
                client.ReceiveTimeout = client.SendTimeout = timeout;
                NetworkStream stream = client.GetStream();
                if (!handshake(stream, target))
                    return result;

                byte[] get = Encoding.ASCII.GetBytes("GET " + target.PathAndQuery + " HTTP/1.0\r\nHost: " + target.Authority +
                                                     "\r\nUser-Agent: " + GetRandomUserAgent() + "\r\n\r\n");
                stream.Write(get, 0, get.Length);
                string status = new StreamReader(stream, Encoding.ASCII).ReadLine();
                if (status != null && status.StartsWith("HTTP/", StringComparison.Ordinal) && status.Split(' ')[1] == "200")
                {
                    result.IsWorking = true;
                    result.Response = name + ": OK!";
                    result.Speed = (int)Math.Ceiling(watch.Elapsed.TotalMilliseconds);
                }
            }
            return result;
        }

        private static byte[] ReadReply(Stream stream, int count)
        {
            byte[] reply = new BinaryReader(stream).ReadBytes(count);
            if (reply.Length < count)
                throw new IOException("The proxy closed the connection.");
            return reply;
        }

        #endregion
    }
}
