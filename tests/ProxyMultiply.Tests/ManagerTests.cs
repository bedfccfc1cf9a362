using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Proxy_Multiply;
using Proxy_Multiply.Properties;
using Xunit;

namespace ProxyMultiply.Tests
{
    /// <summary>
    /// Issue 7: the main window starts and manages its list.
    /// </summary>
    public class ManagerTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "pm-manager-" + Guid.NewGuid().ToString("N"));

        public ManagerTests()
        {
            Directory.CreateDirectory(_dir);
            ListProxies.ClearProxyList();
            Settings.Default.ProxyList.Clear();
        }

        public void Dispose()
        {
            ListProxies.ClearProxyList();
            Settings.Default.Reload();
            Directory.Delete(_dir, true);
        }

        private static frmMain Open(params string[] args)
        {
            return new frmMain(new Form(), args);
        }

        private static string[] Addresses()
        {
            return ListProxies.Proxies.Select(p => p.Address).ToArray();
        }

        private static void Add(string address, string type = "", string status = "", int speed = 0)
        {
            ListProxies.TryAddProxy(new Proxy(address) { Type = type, Status = status, Speed = speed, LastChecked = type == "" ? DateTime.MinValue : DateTime.Now });
        }

        private string WriteFile(string name, params string[] lines)
        {
            string file = Path.Combine(_dir, name);
            File.WriteAllLines(file, lines);
            return file;
        }

        [Fact]
        public void StartupOpensTheWindowWithLastSessionsProxies()
        {
            Settings.Default.ProxyList.AddRange(new[] { "10.0.0.1:80", "10.0.0.2:8080" });
            using (frmStartup startup = new frmStartup(new string[0]))
            using (frmMain main = Application.OpenForms.OfType<frmMain>().Single(f => f.Field<Form>("CallingForm") == startup))
            {
                Assert.False(startup.Visible);
                Assert.True(main.Visible);
                Assert.Equal(new[] { "10.0.0.1:80", "10.0.0.2:8080" }, Addresses());
                Assert.Contains("Loaded 2 proxies from your last session.", main.Field<TextBox>("txtStatusLog").Text);
            }
        }

        [Fact]
        public void InputSwitchLoadsItsFileAndClearSkipsTheLastSession()
        {
            Settings.Default.ProxyList.Add("10.0.0.9:80");
            string input = WriteFile("in.txt", "1.2.3.4:80", "not a proxy", "5.6.7.8:3128");
            using (Open("/input=" + input))
                Assert.Equal(new[] { "1.2.3.4:80", "5.6.7.8:3128", "10.0.0.9:80" }, Addresses());
            ListProxies.ClearProxyList();
            // A CSV file, as the export writes it: its first column.
            string csv = WriteFile("in.csv", "\"Proxy\",\"Speed (milliseconds)\"", "\"1.2.3.4:80\",\"120\"", "\"5.6.7.8:3128\",\"0\"");
            using (Open("/clear", "/input=" + csv))
                Assert.Equal(new[] { "1.2.3.4:80", "5.6.7.8:3128" }, Addresses());
        }

        [Fact]
        public void ImportAddsEachValidNewProxyOfTextAndCsvFiles()
        {
            using (frmMain main = Open())
            {
                Assert.Equal(2, main.Call("ImportProxies", WriteFile("a.txt", "1.2.3.4:80", "junk", "1.2.3.4:80", "5.6.7.8:3128")));
                Assert.Equal(1, main.Call("ImportProxies", WriteFile("b.csv", "\"Proxy\",\"Speed (milliseconds)\"", "\"9.9.9.9:8080\",\"120\",\"HTTP\"")));
                Assert.Equal(new[] { "1.2.3.4:80", "5.6.7.8:3128", "9.9.9.9:8080" }, Addresses());
                Assert.Contains("Imported 1 proxies from b.csv.", main.Field<TextBox>("txtStatusLog").Text);
                Assert.Equal("3", main.Field<Label>("lblTotal").Text);
            }
        }

        private static void AddKinds()
        {
            Add("1.1.1.1:80", "HTTP", "HTTP: anonymous proxy ");
            Add("2.2.2.2:80", "HTTP", "HTTP: high anonymous elite proxy , Google enabled ");
            Add("3.3.3.3:1080", "SOCKS5", "SOCKS5: OK ");
            Add("4.4.4.4:80", "HTTP", "HTTP: transparent proxy ");
        }

        [Theory]
        [InlineData("All proxies", "1.1.1.1:80 2.2.2.2:80 3.3.3.3:1080 4.4.4.4:80")]
        [InlineData("Anonymous", "1.1.1.1:80")]
        [InlineData("Elite", "2.2.2.2:80")]
        [InlineData("Google", "2.2.2.2:80")]
        [InlineData("SOCKS", "3.3.3.3:1080")]
        [InlineData("Transparent", "4.4.4.4:80")]
        public void ExportWritesTheChosenKindAsText(string kind, string expected)
        {
            AddKinds();
            string file = Path.Combine(_dir, "out.txt");
            using (frmMain main = Open())
                main.Call("ExportProxies", kind, file);
            Assert.Equal(expected.Split(' '), File.ReadAllLines(file));
        }

        [Fact]
        public void ExportWritesCsvByExtensionAndEveryKindSeparately()
        {
            AddKinds();
            using (frmMain main = Open())
            {
                main.Call("ExportProxies", "Elite", Path.Combine(_dir, "out.csv"));
                main.Call("ExportProxies", "All kinds separately", Path.Combine(_dir, "all.txt"));
            }
            string[] csv = File.ReadAllLines(Path.Combine(_dir, "out.csv"));
            Assert.Equal("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"", csv[0]);
            Assert.StartsWith("\"2.2.2.2:80\",\"0\",\"HTTP\",", csv[1]);
            Assert.Equal(2, csv.Length);
            foreach (string kind in new[] { "Anonymous", "Elite", "Google", "SOCKS", "Transparent" })
                Assert.Single(File.ReadAllLines(Path.Combine(_dir, "all " + kind + ".txt")));
        }

        [Fact]
        public void CopyAndEachDeleteActOnTheirProxies()
        {
            Add("1.1.1.1:80", "HTTP", "HTTP: anonymous proxy , Google enabled ");
            Add("2.2.2.2:80", "HTTP", "HTTP: high anonymous elite proxy ");
            Add("3.3.3.3:80");
            Add("4.4.4.4:80", "N/A", "HTTP: unknown anonymity ");
            Add("5.5.5.5:1080", "SOCKS5", "SOCKS5: OK ");
            using (frmMain main = Open())
            {
                ListViewFlickerFree list = main.Field<ListViewFlickerFree>("lvProxies");
                main.Show();
                main.Call("UpdateTotalProxyCount");
                list.SelectedIndices.Add(1);
                main.Call("CopySelectedProxies");
                Assert.Equal("2.2.2.2:80", Clipboard.GetText().Trim());
                main.Call("selectedProxiesOnlyToolStripMenuItem_Click", null, EventArgs.Empty);
                Assert.Equal(new[] { "1.1.1.1:80", "3.3.3.3:80", "4.4.4.4:80", "5.5.5.5:1080" }, Addresses());
                main.Call("baddeaduntestedProxiesOnlyToolStripMenuItem_Click", null, EventArgs.Empty);
                Assert.Equal(new[] { "1.1.1.1:80", "5.5.5.5:1080" }, Addresses());
                main.Call("nonGoogleEnabledProxiesToolStripMenuItem_Click", null, EventArgs.Empty);
                Assert.Equal(new[] { "1.1.1.1:80" }, Addresses());
                Assert.Equal("1", main.Field<Label>("lblTotal").Text);
            }
        }

        [Fact]
        public void ColumnClickSortsAndAClickAgainReverses()
        {
            Add("1.1.1.1:80", "HTTP", "x", 300);
            Add("2.2.2.2:80");
            Add("3.3.3.3:80", "HTTP", "x", 100);
            using (frmMain main = Open())
            {
                main.Call("lvProxies_ColumnClick", null, new ColumnClickEventArgs(1));
                Assert.Equal(new[] { "1.1.1.1:80", "3.3.3.3:80", "2.2.2.2:80" }, Addresses());
                main.Call("lvProxies_ColumnClick", null, new ColumnClickEventArgs(1));
                Assert.Equal(new[] { "3.3.3.3:80", "1.1.1.1:80", "2.2.2.2:80" }, Addresses());
            }
        }

        [Fact]
        public void ProxyTypeMenuChecksOnlyTheChosenAnonymityItem()
        {
            string[] items = { "anonProxiesOnly", "eliteProxiesOnly", "transparentProxiesOnlyToolStripMenuItem" };
            using (frmMain main = Open())
            {
                main.Show();
                Func<string, string> choose = item =>
                {
                    main.Field<ToolStripMenuItem>(item).PerformClick();
                    main.Call("toolStripMenuAutomation_MouseDown", null, new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0));
                    main.Field<ContextMenuStrip>("contextMenuStripGetProxies").Close();
                    return string.Join(" ", items.Where(i => main.Field<ToolStripMenuItem>(i).Checked));
                };
                Assert.Equal("eliteProxiesOnly", choose("eliteProxiesOnly"));
                Assert.Equal("transparentProxiesOnlyToolStripMenuItem", choose("transparentProxiesOnlyToolStripMenuItem"));
                Assert.Equal("anonProxiesOnly", choose("anonProxiesOnly"));
            }
        }

        [Fact]
        public void SearchLightsUpTheMatchingRows()
        {
            Add("10.0.0.1:80");
            Add("10.0.0.2:8080");
            Add("192.168.0.10:3128");
            using (frmMain main = Open())
            {
                Func<string, int, string> lit = (text, type) =>
                {
                    main.Field<TextBox>("txtSearch").Text = text;
                    main.Field<ComboBox>("cbSearchType").SelectedIndex = type;
                    return string.Join(" ", Enumerable.Range(0, 3).Where(i =>
                    {
                        RetrieveVirtualItemEventArgs e = new RetrieveVirtualItemEventArgs(i);
                        main.Call("lvProxies_RetrieveVirtualItem", null, e);
                        return e.Item.BackColor == Color.LightGreen;
                    }));
                };
                Assert.Equal("0 2", lit("0.1", 0));
                Assert.Equal("0 1", lit("10.", 1));
                Assert.Equal("1", lit(":8080", 2));
                Assert.Equal("", lit("", 0));
            }
        }

        [Fact]
        public void ListPortsReadsThePortListsAndRejectsBadPorts()
        {
            Settings.Default.PortList = "80,8080";
            Settings.Default.PortListBlacklist = "3128";
            ListPorts.Ports.Clear();
            ListPorts.PortsBlacklist.Clear();
            ListPorts.LoadPorts();
            Assert.Equal(new ushort[] { 80, 8080 }, ListPorts.Ports);
            Assert.Equal(new ushort[] { 3128 }, ListPorts.PortsBlacklist);
            Settings.Default.PortList = "80,99999";
            Assert.ThrowsAny<OverflowException>(() => ListPorts.LoadPorts());
            ListPorts.Ports.Clear();
            ListPorts.PortsBlacklist.Clear();
        }

        [Fact]
        public void UrlManagerDatabaseSurvivesTheSettingsString()
        {
            Dictionary<string, UrlResult> db = new Dictionary<string, UrlResult> { { "http://a/list", new UrlResult(3, 1) }, { "http://b/?q=x|y", new UrlResult(0, 2) } };
            Dictionary<string, UrlResult> back = ModuleHandler.StringToDict(ModuleHandler.DictToString(db));
            Assert.Equal(db.Keys, back.Keys);
            Assert.Equal(db.Values.Select(r => r.Good + "/" + r.Bad), back.Values.Select(r => r.Good + "/" + r.Bad));
            UrlResult old = ModuleHandler.StringToDict("5|http://c/" + Environment.NewLine + "x|y|http://d/")["http://c/"];
            Assert.Equal("5/0", old.Good + "/" + old.Bad);
            Assert.Equal(0u, ModuleHandler.StringToDict("x|y|http://d/")["http://d/"].Good);
        }

        [Theory]
        [InlineData(-1, "never")]
        [InlineData(30, "under a minute ago")]
        [InlineData(90, "a minute ago")]
        [InlineData(600, "10 minutes ago")]
        [InlineData(3600, "an hour ago")]
        [InlineData(5 * 3600, "5 hours ago")]
        [InlineData(30 * 3600, "yesterday")]
        [InlineData(5 * 86400, "5 days ago")]
        [InlineData(45 * 86400, "one month ago")]
        [InlineData(95 * 86400, "3 months ago")]
        [InlineData(400 * 86400, "one year ago")]
        [InlineData(800 * 86400, "2 years ago")]
        public void RelativeDateNamesEachBand(int secondsAgo, string expected)
        {
            Assert.Equal(expected, RelativeDate.GetRelativeTime(secondsAgo < 0 ? DateTime.MinValue : DateTime.Now.AddSeconds(-secondsAgo)));
        }

        [Fact]
        public void FirefoxProxyIsMergedIntoUserJs()
        {
            string profile = Path.Combine(_dir, "Mozilla", "Firefox", "Profiles", "p");
            Directory.CreateDirectory(profile);
            string userJs = Path.Combine(profile, "user.js");
            // LF line ends, another pref, and no proxy host or port yet.
            File.WriteAllText(userJs, "user_pref(\"browser.startup.page\", 0);\nuser_pref(\"network.proxy.share_proxy_settings\", false);\nuser_pref(\"network.proxy.socks_remote_dns\", true);\n");
            string config = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir);
            Add("1.2.3.4:8080");
            using (Timer ok = new Timer { Interval = 50 })
            using (frmMain main = Open())
            try
            {
                ok.Tick += (s, e) =>
                {
                    Form box = Application.OpenForms.Cast<Form>().LastOrDefault(f => f != main && f.AcceptButton != null);
                    if (box != null)
                        box.BeginInvoke(new MethodInvoker(((Button)box.AcceptButton).PerformClick));
                };
                ok.Start();
                main.Show();
                main.Call("UpdateTotalProxyCount");
                main.Field<ListViewFlickerFree>("lvProxies").SelectedIndices.Add(0);
                main.Call("useProxyInMozillaFirefoxToolStripMenuItem_Click", null, EventArgs.Empty);
            }
            finally
            {
                Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config);
            }
            Assert.Equal(new[] { "user_pref(\"browser.startup.page\", 0);", "user_pref(\"network.proxy.share_proxy_settings\", true);",
                "user_pref(\"network.proxy.socks_remote_dns\", true);", "user_pref(\"network.proxy.type\", 1);",
                "user_pref(\"network.proxy.http_port\", 8080);", "user_pref(\"network.proxy.http\", \"1.2.3.4\");",
                "user_pref(\"network.proxy.socks_port\", 8080);", "user_pref(\"network.proxy.socks\", \"1.2.3.4\");",
                "user_pref(\"network.proxy.ftp_port\", 8080);", "user_pref(\"network.proxy.ftp\", \"1.2.3.4\");",
                "user_pref(\"network.proxy.ssl_port\", 8080);", "user_pref(\"network.proxy.ssl\", \"1.2.3.4\");" }, File.ReadAllLines(userJs));
        }

        [Fact]
        public void CryptoDecryptGivesBackWhatEncryptMade()
        {
            string key = new string('k', 32), text = "more than the 32 bytes of one block";
            string sealedText = Crypto.Encrypt(key, text);
            Assert.Equal(text, Crypto.Decrypt(key, Convert.FromBase64String(sealedText.Substring(0, 44)), sealedText.Substring(44)));
        }

        [Fact]
        public void GeoIpLooksUpAKnownAddress()
        {
            using (Open())
            {
                Country country = frmMain.CountryLookup.getCountry("8.8.8.8");
                Assert.Equal("US", country.getCode());
                Assert.Equal("United States", country.getName());
                Assert.Null(frmMain.CountryLookup.getCountry("10.1.2.3").getCode());
                Assert.Null(frmMain.CountryLookup.getLocation("8.8.8.8"));
            }
        }
    }
}
