using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Proxy_Multiply;
using Proxy_Multiply.Properties;
using WebStandIn;
using Xunit;

namespace ProxyMultiply.Tests
{
    /// <summary>
    /// Issue 8: harvesting from the leech URLs, searching for more, Stop, and the rules they rest on.
    /// </summary>
    public class HarvestTests : IDisposable
    {
        // The search engines' hosts are unreachable here: searches for this test's addresses (198.51.100.* and
        // the local proxy's) go to the stand-in's /search instead.
        private sealed class ToStandInSearch : IWebRequestCreate
        {
            public static int Port;
            public WebRequest Create(Uri uri) { return WebRequest.CreateDefault(new Uri("http://127.0.0.1:" + Port + "/search" + uri.Query)); }
        }

        static HarvestTests()
        {
            foreach (string address in new[] { "198.51.100.", "127.0.0.1" })
            {
                WebRequest.RegisterPrefix("http://www.bing.com/search?q=" + address, new ToStandInSearch());
                WebRequest.RegisterPrefix("http://search.aol.com/aol/search?q=" + address, new ToStandInSearch());
            }
        }

        private readonly string _pages = Path.Combine(Path.GetTempPath(), "pm-harvest-" + Guid.NewGuid().ToString("N"));
        private readonly StandIn _standIn;
        private readonly int _port;
        private frmMain _main;

        public HarvestTests()
        {
            Directory.CreateDirectory(_pages);
            _standIn = new StandIn(_pages);
            ToStandInSearch.Port = _port = _standIn.Web(0);
            ListProxies.ClearProxyList();
            Settings.Default.FetchURLs.Clear();
            Settings.Default.ScrapeOnly = true;
        }

        public void Dispose()
        {
            foreach (Form form in Application.OpenForms.OfType<frmSearchURLView>().ToList())
                form.Dispose();
            if (_main != null)
                _main.Dispose();
            _standIn.Dispose();
            ListProxies.ClearProxyList();
            // Configure saved the settings: back to the defaults.
            Settings.Default.Reset();
            Directory.Delete(_pages, true);
        }

        private string Page(string name, string text)
        {
            File.WriteAllText(Path.Combine(_pages, name), text);
            return "http://127.0.0.1:" + _port + "/" + name;
        }

        private void Open()
        {
            _main = Window.OpenShown("/clear");
        }

        /// <summary>Clicks Start and waits until the harvest is over (Start enabled again).</summary>
        private void Start()
        {
            _main.Field<ToolStripMenuItem>("startToolStripMenuItem").PerformClick();
            _main.Until(() => _main.Field<ToolStripMenuItem>("startToolStripMenuItem").Enabled);
        }

        private static string[] Addresses()
        {
            return ListProxies.Proxies.Select(p => p.Address).OrderBy(a => a).ToArray();
        }

        [Fact]
        public void FirstHarvestCrawlsTheLeechPagesWithTheirRules()
        {
            Page("p2.html", "2.0.0.1:8080");
            Settings.Default.FetchURLs.AddRange(new[] {
                Page("p1.html", "1.0.0.1:8080 1.0.0.2:3128 1.0.0.3:8080 <a href='p2.html'>more</a>"),
                Page("p3.txt", "3.0.0.1:8080 3.0.0.2:8080 3.0.0.3:8080 3.0.0.4:8080"),
                Page("bl.txt", "9.0.0.1:8080") });
            Settings.Default.BlacklistURLs.Add("*/BL.txt");
            Settings.Default.CrawlRecursive = Settings.Default.LimitProxiesPerUrl = Settings.Default.PortWhitelist = true;
            Settings.Default.LimitProxiesPerUrlNumber = 3;
            Settings.Default.AcceptAllPorts = false;
            Settings.Default.PortList = "8080,3128";
            Open();
            // Configure, where the port list is cut down to 8080 and saved: this harvest already keeps to it.
            System.Windows.Forms.Timer configure = new System.Windows.Forms.Timer { Interval = 50 };
            configure.Tick += (s, e) =>
            {
                frmSettings settings = Application.OpenForms.OfType<frmSettings>().FirstOrDefault();
                if (settings == null)
                    return;
                configure.Stop();
                ((Dictionary<string, Control>)typeof(frmSettings).GetField("_editors", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(settings))["PortList"].Text = "8080";
                ((Button)settings.AcceptButton).PerformClick();
            };
            configure.Start();
            _main.Field<ToolStripMenuItem>("settingsToolStripMenuItem").PerformClick();
            configure.Dispose();
            Assert.Equal(new ushort[] { 8080 }, ListPorts.Ports);
            Start();
            Assert.Equal(new[] { "1.0.0.1:8080", "1.0.0.3:8080", "2.0.0.1:8080", "3.0.0.1:8080", "3.0.0.2:8080", "3.0.0.3:8080" }, Addresses());
            Assert.Contains("Fetched a total of 6 proxies from the URLs.", _main.Field<TextBox>("txtStatusLog").Text);
        }

        [Fact]
        public void GetMoreProxiesCrawlsTheLinksASearchPageReturns()
        {
            string local = "127.0.0.1:" + _standIn.Socks5(0);
            Settings.Default.FetchURLs.Add(Page("leech.txt", local));
            Page("s1.html", local + " was seen with 198.51.100.2:8080");
            Settings.Default.ScrapeOnly = Settings.Default.ScrapeProxiesAfterInitialScrape = false;
            Open();
            Start(); // the first harvest and its clean-up test, which the working local proxy passes; then Start is free again
            Start(); // searches for the local proxy, then for 198.51.100.2:8080, then runs out
            Assert.Equal(new[] { local, "198.51.100.2:8080" }, Addresses());
            Assert.Equal("1 URLs found for proxy fetching", _main.Field<frmSearchURLView>("searchURLs").Text);
            Assert.Contains("There are no more proxies to search the web with.", _main.Field<TextBox>("txtStatusLog").Text);
        }

        [Fact]
        public void StopEndsTheHarvestBeforeItsPageIsUsed()
        {
            TcpListener held = new TcpListener(IPAddress.Loopback, 0);
            held.Start();
            ManualResetEventSlim release = new ManualResetEventSlim();
            Task.Run(() =>
            {
                using (TcpClient client = held.AcceptTcpClient())
                {
                    NetworkStream stream = client.GetStream();
                    stream.Read(new byte[4096], 0, 4096);
                    release.Wait();
                    byte[] page = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK\r\n\r\n7.0.0.1:8080");
                    stream.Write(page, 0, page.Length);
                }
            });
            try
            {
                Settings.Default.FetchURLs.Add("http://127.0.0.1:" + ((IPEndPoint)held.LocalEndpoint).Port + "/held");
                Open();
                _main.Field<ToolStripMenuItem>("startToolStripMenuItem").PerformClick();
                _main.Field<ToolStripMenuItem>("stopToolStripMenuItem").PerformClick();
                release.Set();
                _main.Until(() => _main.Field<ToolStripMenuItem>("startToolStripMenuItem").Enabled);
                Assert.Empty(ListProxies.Proxies);
                Assert.False(_main.Field<ToolStripMenuItem>("stopToolStripMenuItem").Enabled);
            }
            finally
            {
                held.Stop();
            }
        }

        [Theory]
        [InlineData("*/list*.txt", "http://a.example/LIST-1.TXT", true)]
        [InlineData("http://a?c.example/", "http://abc.example/", true)]
        [InlineData("http://a?c.example/", "http://abbc.example/", false)]
        [InlineData("http://a.c/*", "http://abc/x", false)]
        public void WildcardMatchesStarsAndQuestionMarks(string pattern, string url, bool match)
        {
            Assert.Equal(match, new Wildcard(pattern, RegexOptions.IgnoreCase).IsMatch(url));
        }

        [Fact]
        public void LinkFinderReadsPlainAndAolLinksAndHtmlRemovalStripsTags()
        {
            Assert.Equal(new[] { "http://a/1", "b.html", "c.html" },
                LinkFinder.FindLinksFromWebpage("<a href=\"http://a/1\">1</a><A class=x HREF='b.html'>2</A><a href=c.html>3</a>", false));
            Assert.Equal(new[] { "http://example.com/list" }, LinkFinder.FindLinksFromWebpage(
                "<a href=\"https://r.search.aol.com/_ylt=X/RV=2/RO=10/RU=http%3a%2f%2fexample.com%2flist/RK=2/RS=y\">r</a><a href=\"http://help.aol.com/\">h</a>", true));
            Assert.Equal("1.2.3.4 8080", HtmlRemoval.StripTagsCharArray("<td class=\"ip\"><b>1.2.3.4</b> 8080</td>"));
        }

        [Theory]
        [InlineData("ip 1.2.3.4 here", "1.2.3.4")]
        [InlineData("10.0.0.1:80:3128", "10.0.0.1:80")]
        [InlineData("255.255.255.255:65535", "255.255.255.255:65535")]
        [InlineData("256.1.1.1 and 1.2.3", "")]
        public void RegexIpOnlyTakesAnAddressWithAnOptionalPort(string text, string expected)
        {
            Regex regex = (Regex)typeof(frmMain).GetField("RegexIpOnly", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            Assert.Equal(expected, regex.Match(text).Value);
        }
    }
}
