using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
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
    /// Issue 9: testing proxies against the stand-in's SOCKS4/SOCKS5 ports and dead ports, and the automation after it.
    /// (HTTP proxies can't pass here: the judge marker the code looks for is hidden. E-mail goes to the host the code
    /// names and FTP needs a server, so neither is tested.)
    /// </summary>
    public class TestingTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "pm-testing-" + Guid.NewGuid().ToString("N"));
        private readonly string _cwd = Environment.CurrentDirectory;
        private readonly StandIn _standIn;
        private readonly TcpListener _both = new TcpListener(IPAddress.Loopback, 0);
        private readonly string _socks4, _socks5, _socks45, _dead;
        private readonly int _web;
        private frmMain _main;

        public TestingTests()
        {
            Directory.CreateDirectory(_dir);
            _standIn = new StandIn(_dir);
            _web = _standIn.Web(0);
            int socks4 = _standIn.Socks4(0), socks5 = _standIn.Socks5(0);
            _both.Start();
            Task.Run(() => Relay(socks4, socks5));
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            _dead = "127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            _socks4 = "127.0.0.1:" + socks4;
            _socks5 = "127.0.0.1:" + socks5;
            _socks45 = "127.0.0.1:" + ((IPEndPoint)_both.LocalEndpoint).Port;
            ListProxies.ClearProxyList();
            Settings.Default.Reset();
            Settings.Default.HTTP_TestFor = false;
            Settings.Default.HTTP_Timeout = 3;
            Settings.Default.SaveDeadProxies = true;
            Settings.Default.DeadProxyFilePath = Path.Combine(_dir, "dead.txt");
        }

        public void Dispose()
        {
            if (_main != null)
                _main.Dispose();
            _standIn.Dispose();
            _both.Stop();
            ListProxies.ClearProxyList();
            Settings.Default.Reset();
            Environment.CurrentDirectory = _cwd;
            Directory.Delete(_dir, true);
        }

        // A proxy that speaks both SOCKS versions: each connection goes on to the stand-in's port for the version its first byte names.
        private void Relay(int socks4, int socks5)
        {
            try
            {
                while (true)
                {
                    TcpClient client = _both.AcceptTcpClient(), upstream;
                    int version = client.GetStream().ReadByte();
                    upstream = new TcpClient("127.0.0.1", version == 4 ? socks4 : socks5);
                    upstream.GetStream().WriteByte((byte)version);
                    client.GetStream().CopyToAsync(upstream.GetStream());
                    upstream.GetStream().CopyToAsync(client.GetStream()).ContinueWith(t => { client.Close(); upstream.Close(); });
                }
            }
            catch (Exception) { }
        }

        private void Open(params string[] args)
        {
            _main = Window.OpenShown(new[] { "/clear" }.Concat(args).ToArray());
        }

        /// <summary>Runs a handler of frmMain and waits until the testing session is over.</summary>
        private void Run(string handler)
        {
            _main.Call(handler, null, EventArgs.Empty);
            _main.Until(() => _main.Field<bool>("_AbortTesting"));
        }

        private static void Add(params string[] addresses)
        {
            foreach (string address in addresses)
                ListProxies.TryAddProxy(address);
        }

        private static Proxy Get(string address)
        {
            return ListProxies.Proxies.SingleOrDefault(p => p.Address == address);
        }

        private static string Types(params string[] addresses)
        {
            return string.Join(" ", addresses.Select(a => Get(a) == null ? "-" : Get(a).Type));
        }

        private string[] DeadFile()
        {
            return File.Exists(Settings.Default.DeadProxyFilePath) ? File.ReadAllLines(Settings.Default.DeadProxyFilePath) : new string[0];
        }

        [Fact]
        public void TestingAllFillsTheColumnsAndFilesTheDeadOne()
        {
            Open();
            Add(_socks4, _socks5, _dead);
            Run("testAllProxiesToolStripMenuItem_Click");
            Assert.Equal("SOCKS4: OK! |SOCKS5: OK!|", string.Join("|", new[] { _socks4, _socks5, _dead }.Select(a => Get(a).Status)));
            Assert.Equal("SOCKS4 SOCKS5 N/A", Types(_socks4, _socks5, _dead));
            Assert.True(Get(_socks4).Speed > 0 && Get(_socks5).Speed > 0 && Get(_dead).Speed == 0);
            Assert.True(ListProxies.Proxies.All(p => DateTime.Now - p.LastChecked < TimeSpan.FromMinutes(1)));
            Assert.Equal(new[] { _dead }, DeadFile());
            _main.Until(() => _main.Field<Label>("lblWorking").Text == "2" && _main.Field<Label>("lblSocks").Text == "2");
        }

        [Fact]
        public void TestingSelectedTestsOnlyTheSelectedRows()
        {
            Open();
            Add(_socks4, _socks5, _dead);
            _main.Call("UpdateTotalProxyCount");
            _main.Field<ListViewFlickerFree>("lvProxies").SelectedIndices.Add(1);
            Run("lvContextTest_Click");
            Assert.Equal(" SOCKS5 ", Types(_socks4, _socks5, _dead));
        }

        [Fact]
        public void TestingUntestedSkipsTheTestedOnes()
        {
            Open();
            Add(_socks4, _socks5);
            Get(_socks4).LastChecked = DateTime.Today;
            Run("testUntestedProxiesToolStripMenuItem_Click");
            Assert.Equal(DateTime.Today, Get(_socks4).LastChecked);
            Assert.Equal(" SOCKS5", Types(_socks4, _socks5));
        }

        [Fact]
        public void CountryFilterDropsABlacklistedCountry()
        {
            Settings.Default.EnableCountryFilter = true;
            Settings.Default.CountryBlacklist.Add("United States");
            Open();
            Add("8.8.8.8:1080", _socks5);
            Run("testAllProxiesToolStripMenuItem_Click");
            Assert.Equal("- SOCKS5", Types("8.8.8.8:1080", _socks5));
        }

        [Fact]
        public void GetProxiesSwitchHarvestsAfterTheLastSessionAndOutputAndExitSwitchesWriteAndClose()
        {
            string output = Path.Combine(_dir, "out.csv"), leech = "http://127.0.0.1:" + _web + "/", log = Path.Combine(_dir, "command-line-log.txt");
            File.WriteAllText(Path.Combine(_dir, "list.txt"), _socks5 + " " + _dead);
            File.WriteAllText(Path.Combine(_dir, "bl.txt"), _socks4);
            Settings.Default.FetchURLs.AddRange(new[] { leech + "list.txt", leech + "bl.txt" });
            Settings.Default.BlacklistURLs.Add(leech + "bl.txt");
            Settings.Default.ProxyList.Add(_socks45);
            Settings.Default.AutoDeleteDeadProxies = true;
            Environment.CurrentDirectory = _dir;
            // The harvest's test deletes the dead proxy from the shown list, then the window writes the list and closes.
            _main = Window.OpenShown("/getproxies", "/output=" + output, "/exit");
            _main.Until(() => _main.IsDisposed);
            string[] lines = File.ReadAllLines(output);
            Assert.Equal("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Status\",\"Last Checked\"", lines[0]);
            Assert.Equal(new[] { _socks45, _socks5 }, lines.Skip(1).Select(l => l.Split(',')[0].Trim('"')));
            Assert.StartsWith("\"" + _socks5 + "\",\"" + Get(_socks5).Speed + "\",\"SOCKS5\",\"\",\"SOCKS5: OK!\",", lines[2]);
            Assert.Matches("/exit(.|\n)*Loaded 1 proxies from your last session(.|\n)*Fetching proxies from 2 URLs(.|\n)*Fetched a total of 2 proxies", File.ReadAllText(log));
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void AutomationRoundWritesTheFileAndRunsTheProgram(bool txt)
        {
            string args = Path.Combine(_dir, "args");
            File.WriteAllText(Path.Combine(_dir, "run.sh"), "echo \"$@\" > \"" + args + ".new\" && mv \"" + args + ".new\" \"" + args + "\"\n");
            Settings.Default.AutomationEnabled = Settings.Default.AutomationWriteToFile = Settings.Default.AutomationExecuteFile = true;
            Settings.Default.FileScriptPassProxiesAsArgs = true;
            Settings.Default.OutputToTxtFile = txt;
            Settings.Default.AutomationDelay = 1;
            Settings.Default.AutomationThreshold = 0;
            Settings.Default.AutomationFile = Path.Combine(_dir, "auto.txt");
            Settings.Default.AutomationFileOverwrite = false;
            Settings.Default.AutomationFilePath = "/bin/sh";
            Settings.Default.AutomationFileArgs = Path.Combine(_dir, "run.sh");
            Open();
            Add(_socks5, _dead);
            Run("tmrAutomation_Tick");
            _main.Until(() => File.Exists(args) && _main.Field<TextBox>("txtStatusLog").Text.Contains("File executed post-automation successfully."));
            Assert.Equal("-" + _socks5 + " -" + _dead, File.ReadAllText(args).Trim());
            string[] lines = File.ReadAllLines(Path.Combine(_dir, txt ? "auto.txt" : "auto.csv"));
            if (txt)
                Assert.Equal(new[] { _socks5 }, lines);
            else
                Assert.Equal(new[] { "\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Status\",\"Last Checked\"", "\"" + _socks5 + "\",\"" + Get(_socks5).Speed + "\",\"SOCKS5\",\"\",\"SOCKS5: OK!\",\"" + Get(_socks5).LastChecked + "\"" }, lines);
            // A second round appends to the file: neither the headers nor the same proxy again.
            File.Delete(args);
            Run("tmrAutomation_Tick");
            _main.Until(() => File.Exists(args));
            Assert.Equal(lines, File.ReadAllLines(Path.Combine(_dir, txt ? "auto.txt" : "auto.csv")));
        }

        [Fact]
        public void CityFileThatIsNotGzipGivesAnError()
        {
            WebRequest.RegisterPrefix("http://geolite.maxmind.com/", new ToStandIn { Port = _web });
            string error = GeoCity.GetGeoIpFile();
            File.Delete(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "GeoIPCity.dat.gz"));
            Assert.StartsWith("Error decompressing GeoIP file:", error);
        }

        // The city file's host is unreachable here: its request goes to the stand-in, whose judge page is no gzip.
        private sealed class ToStandIn : IWebRequestCreate
        {
            public int Port;
            public WebRequest Create(Uri uri) { return WebRequest.CreateDefault(new Uri("http://127.0.0.1:" + Port + uri.AbsolutePath)); }
        }

        [Theory]
        [InlineData(true, true, "SOCKS4 SOCKS5 SOCKS4/5 N/A")]
        [InlineData(false, false, "N/A SOCKS5 SOCKS5 N/A")]
        public void TypeNamesTheTestsThatPassed(bool http, bool socks4, string types)
        {
            Settings.Default.HTTP_TestFor = http;
            Settings.Default.SOCKS_TestFor4 = socks4;
            Open();
            Add(_socks4, _socks5, _socks45, _dead);
            Run("testAllProxiesToolStripMenuItem_Click");
            Assert.Equal(types, Types(_socks4, _socks5, _socks45, _dead));
        }

        [Theory]
        [InlineData(true, true, false, "- -", 2)]
        [InlineData(false, true, true, "SOCKS5 -", 1)]
        public void AutoDeleteRulesRemoveAndFileTheirProxies(bool checkGoogle, bool deleteGoogleDisabled, bool deleteDead, string types, int filed)
        {
            Settings.Default.HTTP_CheckGoogle = checkGoogle;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = deleteGoogleDisabled;
            Settings.Default.AutoDeleteDeadProxies = deleteDead;
            Open();
            Add(_socks5, _dead);
            Run("testAllProxiesToolStripMenuItem_Click");
            Assert.Equal(types, Types(_socks5, _dead));
            Assert.Equal(new[] { _socks5, _dead }.Skip(2 - filed), DeadFile().OrderBy(a => a == _dead));
        }
    }
}
