using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace IPProxyScraper.Tests
{
    // Each test serves its own pages (path -> html; other paths get 404) on 127.0.0.1.
    public class ScrapeTests : IDisposable
    {
        readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        readonly Dictionary<string, string> _pages = new Dictionary<string, string>();

        public ScrapeTests()
        {
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose() => _listener.Stop();

        string Url(string path) => "http://127.0.0.1:" + ((IPEndPoint)_listener.LocalEndpoint).Port + path;

        void Serve()
        {
            try
            {
                while (true)
                {
                    using (var client = _listener.AcceptTcpClient())
                    using (var stream = client.GetStream())
                    {
                        var reader = new StreamReader(stream);
                        var path = reader.ReadLine().Split(' ')[1];
                        while (reader.ReadLine() != "") { }
                        var found = _pages.TryGetValue(path, out var html);
                        var body = Encoding.UTF8.GetBytes(html ?? "");
                        var head = Encoding.ASCII.GetBytes((found ? "HTTP/1.1 200 OK" : "HTTP/1.1 404 Not Found")
                            + "\r\nContent-Type: text/html\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
                        stream.Write(head, 0, head.Length);
                        stream.Write(body, 0, body.Length);
                    }
                }
            }
            catch (Exception) { }
        }

        [Fact]
        public void WindowShowsProxiesAndOutcome()
        {
            _pages["/a.html"] = "<p>1.2.3.4:80</p>";
            _pages["/b.html"] = "<tr><td>5.6.7.8</td><td>3128</td></tr>";
            _pages["/none.html"] = "<p>no proxies today</p>";
            string a = Url("/a.html"), none = Url("/none.html"), dead = Url("/dead.html"), b = Url("/b.html");
            using (var form = new Form1())
            {
                form.Show();
                // The page without proxies fails alone; a's lines stay.
                form.UrlsBox.Text = a + "\r\n" + none + "\r\n" + dead + "\r\n" + b;
                form.ScrapeButton.PerformClick();
                var until = DateTime.Now.AddMinutes(2);
                while (!form.ScrapeButton.Enabled && DateTime.Now < until)
                {
                    Application.DoEvents();
                    Thread.Sleep(20);
                }
                Assert.Equal(new[] { "1.2.3.4:80", "5.6.7.8:3128" }, form.ProxiesBox.Lines);
                Assert.Equal(new[] { "NoSuccess: 2", "SuccessWebsites:", a, b, "NoSuccessWebsites:", none, dead }, form.OutcomeBox.Lines);
            }
        }

        [Theory]
        [InlineData("/plain.html", "<p>1.2.3.4:8080 5.6.7.8:3128</p>", "1.2.3.4:8080\n5.6.7.8:3128\n")]
        [InlineData("/cells.html", "<tr><td>1.2.3.4</td><td>8080</td></tr>", "1.2.3.4:8080\n")]
        [InlineData("/reversed.html", "<tr><td>8080</td><td>1.2.3.4</td></tr>", "1.2.3.4:8080\n")]
        [InlineData("/urlencoded.html", "<script>document.write(unescape('%31%2E%32%2E%33%2E%34%3A%38%30%38%30'))</script>", "1.2.3.4:8080\n")]
        [InlineData("/base64.html", "<script>document.write(Base64.decode(\"MS4yLjMuNDo4MDgw\"))</script>", "1.2.3.4:8080\n")]
        [InlineData("/rotated.html", "(1,'1','2','3','4',81);(2,'2','3','4','1',82);(3,'3','4','1','2',83);(4,'4','1','2','3',84);", "1.2.3.4:81\n1.2.3.4:82\n1.2.3.4:83\n1.2.3.4:84\n")]
        [InlineData("/nntime.com/1.html", "<script>a=1;b=2;c=3;d=4;e=5;f=6;g=7;h=8;i=9;</script><tr><td>1.2.3.4<script>document.write(\":\"+h+a+i+c)</script></td></tr>", "1.2.3.4:8193\n")]
        [InlineData("/none.html", "<p>no proxies today</p>", "")]
        public void PageLayoutsGiveProxies(string path, string html, string expected)
        {
            _pages[path] = html;
            var url = Url(path);
            var scrape = new Scrape();
            Form1.SBuilder.Clear().Append("1.1.1.1:1\n");
            scrape.ResetStatistic();
            scrape.FindProxies(url);
            var failed = expected == "";
            // A failed page leaves the earlier line in the buffer.
            Assert.Equal("1.1.1.1:1\n" + expected, Form1.SBuilder.ToString());
            Assert.Equal(failed ? 1 : 0, scrape.NoSuccess);
            Assert.Equal(new[] { url }, failed ? Scrape.NoSuccessWebsites : Scrape.SuccessWebsites);
            Assert.Empty(failed ? Scrape.SuccessWebsites : Scrape.NoSuccessWebsites);
        }
    }
}
