using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Windows.Forms;
using Proxy_Multiply;
using Proxy_Multiply.Properties;
using WebStandIn;
using Xunit;

namespace ProxyMultiply.Tests
{
    /// <summary>
    /// Issue 10: the plug-in modules, loaded by ModuleHandler from the DLLs beside the exe.
    /// </summary>
    public class ModuleTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "pm-modules-" + Guid.NewGuid().ToString("N"));
        private readonly object[] _stored;

        public ModuleTests()
        {
            Directory.CreateDirectory(_dir);
            Settings.Default.Reload();
            _stored = new object[] { Settings.Default.UrlManagerDb, Settings.Default.UrlManagerDate, Settings.Default.UrlManagerPruneTime, Settings.Default.UrlManagerKeepThreshold };
            Settings.Default.UrlManagerDb = "";
            Settings.Default.UrlManagerDate = DateTime.Now;
            Settings.Default.UrlManagerKeepThreshold = 50;
            Settings.Default.FetchURLs.Clear();
        }

        public void Dispose()
        {
            // SerializeUrlSettings saves: put back what was stored before.
            Settings.Default.Reload();
            Settings.Default.UrlManagerDb = (string)_stored[0];
            Settings.Default.UrlManagerDate = (DateTime)_stored[1];
            Settings.Default.UrlManagerPruneTime = (ushort)_stored[2];
            Settings.Default.UrlManagerKeepThreshold = (ushort)_stored[3];
            Settings.Default.Save();
            foreach (Form window in Application.OpenForms.Cast<Form>().ToList())
                window.Dispose();
            Directory.Delete(_dir, true);
        }

        private static string Text(ListView list)
        {
            return string.Join(" ", list.Items.Cast<ListViewItem>().SelectMany(i => i.SubItems.Cast<ListViewItem.ListViewSubItem>()).Select(s => s.Text));
        }

        [Fact]
        public void ResultsAreCountedPerLeechUrlSortedByTheThresholdAndKeptAcrossARestart()
        {
            ModuleHandler handler = new ModuleHandler();
            handler.AddGoodProxyResult(new Proxy("1.1.1.1:80") { LeechUrl = "http://a/list", LeechUrl_Parent = "http://a/" });
            handler.AddGoodProxyResult(new Proxy("1.1.1.2:80") { LeechUrl = "http://a/" });
            handler.AddGoodProxyResult(new Proxy("2.2.2.1:80") { LeechUrl = "http://b/" });
            handler.AddBadProxyResult(new Proxy("2.2.2.2:80") { LeechUrl = "http://b/" });
            handler.AddBadProxyResult(new Proxy("3.3.3.3:80") { LeechUrl = "http://c/" });
            handler.SerializeUrlSettings();
            Settings.Default.Reload();
            Assert.Contains("2|0|http://a/", Settings.Default.UrlManagerDb);

            ModuleHandler restarted = new ModuleHandler();
            Assert.Equal(new[] { "http://a/", "http://a/list", "http://b/" }, restarted.GetGoodUrlsSorted());
            Assert.Equal(new[] { "http://c/" }, restarted.GetBadUrls());
            restarted.urlManagerSettings.prune_threshold = 60;
            Assert.Equal(new[] { "http://b/", "http://c/" }, restarted.GetBadUrls());
        }

        [Theory]
        [InlineData(10, "http://a/", "0|0|http://a/")]
        [InlineData(1, "http://a/ http://c/ http://c/", "2|0|http://a/ 0|3|http://c/")]
        public void MaintenancePrunesBadLeechUrlsOnceThePruneTimeHasPassed(int days, string fetchUrls, string db)
        {
            Settings.Default.FetchURLs.AddRange(new[] { "http://a/", "http://c/", "http://c/" });
            Settings.Default.UrlManagerDb = "2|0|http://a/" + Environment.NewLine + "0|3|http://c/";
            Settings.Default.UrlManagerDate = DateTime.Now.AddDays(-days);
            Settings.Default.UrlManagerPruneTime = 7;
            using (frmMain main = new frmMain(new Form(), new string[0]))
            {
                UrlManagerSettings urlSettings = main.Field<ModuleHandler>("_mHandler").urlManagerSettings;
                Assert.Equal(fetchUrls, string.Join(" ", Settings.Default.FetchURLs.Cast<string>()));
                Assert.Equal(db, ModuleHandler.DictToString(urlSettings.database).Replace(Environment.NewLine, " ").Trim());
                Assert.Equal(days > 7, urlSettings.reset_date.Date == DateTime.Today);
            }
        }

        [Fact]
        public void AddOnsMenuListsBothModulesAndShowsTheUrlDatabase()
        {
            Settings.Default.UrlManagerDb = "1|1|http://b/";
            using (frmMain main = new frmMain(new Form(), new string[0]))
            {
                main.Field<ToolStripMenuItem>("addonsToolStripMenuItem").PerformClick();
                Form addons = Application.OpenForms.Cast<Form>().Single(f => f.Text == "Add-Ons");
                Assert.Matches(@"^Proxy Booster \(URL Manager\) [\d.]+ Loaded Search Booster [\d.]+ Loaded$", Text(addons.Controls.OfType<ListView>().Single()));
                addons.Controls.OfType<Button>().Single().PerformClick();
                Form database = Application.OpenForms.Cast<Form>().Single(f => f.Text.StartsWith("URL Database"));
                Assert.Equal("http://b/ 1 1 50%", Text(database.Controls.OfType<ListView>().Single()));
            }
        }

        [Fact]
        public void SearchBoosterAnswersTheLinksOfTheSearchPages()
        {
            File.WriteAllText(Path.Combine(_dir, "list.txt"), "1.2.3.4:8080");
            File.WriteAllText(Path.Combine(_dir, "other.txt"), "5.6.7.8:80");
            IWebProxy original = WebRequest.DefaultWebProxy;
            using (StandIn standIn = new StandIn(_dir))
            {
                int port = standIn.Web(0);
                // The proxy relays the engines' requests to the stand-in's search page.
                WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", standIn.HttpProxy(0, "elite"));
                try
                {
                    ModuleHandler handler = new ModuleHandler();
                    handler.SetSearchThreadCount(3);
                    Assert.Equal(new[] { "http://127.0.0.1:" + port + "/list.txt" }, handler.GetSearchResults("1.2.3.4:8080"));
                }
                finally
                {
                    WebRequest.DefaultWebProxy = original;
                }
            }
        }

        [Fact]
        public void WithoutModuleDllsNothingIsLoadedAndTheAnswersAreEmpty()
        {
            // A copy of the exe alone in a folder: its handler finds no module beside it.
            string exe = Path.Combine(_dir, Path.GetFileName(typeof(ModuleHandler).Assembly.Location));
            File.Copy(typeof(ModuleHandler).Assembly.Location, exe);
            Assembly copy = Assembly.LoadFile(exe);
            Assert.NotSame(typeof(ModuleHandler).Assembly, copy);
            dynamic handler = Activator.CreateInstance(copy.GetType(typeof(ModuleHandler).FullName));
            Assert.False(handler.ContainsModule("Proxy Booster (URL Manager)"));
            Assert.False(handler.ContainsModule("Search Booster"));
            Assert.Empty(handler.GetGoodUrlsSorted());
            Assert.Empty(handler.GetBadUrls());
            Assert.Empty(handler.GetSearchResults("1.2.3.4:8080"));
        }
    }
}
