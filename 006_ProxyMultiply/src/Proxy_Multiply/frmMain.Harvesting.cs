using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    public partial class frmMain
    {
        #region Harvesting

        // An IPv4 address: four numbers from 0 to 255.
        private const string IpPattern = @"\b(?:(?:25[0-5]|2[0-4]\d|1?\d?\d)\.){3}(?:25[0-5]|2[0-4]\d|1?\d?\d)";
        private static readonly Regex RegexProxy = new Regex(IpPattern + @":\d{1,5}\b");
        private static readonly Regex RegexIpOnly = new Regex(IpPattern + @"(?::\d{1,5})?\b");

        // The engines searched for pages that list a proxy's address.
        private static readonly string[] SearchEngines = { "http://www.bing.com/search?q=", "http://search.aol.com/aol/search?q=" };

        private static readonly string[] UserAgents =
        {
            "Mozilla/5.0 (Windows NT 6.1; WOW64; rv:24.0) Gecko/20100101 Firefox/24.0",
            "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/30.0.1599.101 Safari/537.36",
            "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; Trident/6.0)",
            "Mozilla/5.0 (Macintosh; Intel Mac OS X 10_8_5) AppleWebKit/536.30.1 (KHTML, like Gecko) Version/6.0.5 Safari/536.30.1"
        };
        private static readonly Random UserAgentRandom = new Random();

        private int _numberOfFetchingThreads;
        private readonly ManualResetEvent _doneFetching = new ManualResetEvent(false);

        private static string GetRandomUserAgent()
        {
            lock (UserAgents)
                return UserAgents[UserAgentRandom.Next(UserAgents.Length)];
        }

        /// <summary>
        /// The first harvest: crawls the leech URLs, the URL Manager's good ones first.
        /// </summary>
        private void bgWorkerFetching_DoWork(object sender, DoWorkEventArgs e)
        {
            NumBeforeFetching = ListProxies.Proxies.Count;
            List<string> urls = (_utilizeUrlManager ? _mHandler.GetGoodUrlsSorted() : new List<string>())
                .Concat(Properties.Settings.Default.FetchURLs.Cast<string>()).Distinct().ToList();
            lock (typeof(ListSearchURLs))
            {
                ListSearchURLs.URLsAlreadyCrawled.Clear();
                ListSearchURLs.URLsAlreadyCrawled.UnionWith(urls);
            }
            AddStatusText("Fetching proxies from " + AddCommas(urls.Count) + " URLs...");
            CrawlUrls(urls);
        }

        /// <summary>
        /// Tests the first harvest (always under automation; with ScrapeOnly only when
        /// TestProxiesAfterHarvest is on); the test's completion goes on searching for more.
        /// </summary>
        private void bgWorkerFetching_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            AddStatusText("All crawler threads finished! Fetched a total of " + AddCommas(ListProxies.Proxies.Count - NumBeforeFetching) + " proxies from the URLs.");
            UpdateTotalProxyCount();
            bool automation = Properties.Settings.Default.AutomationEnabled && AutomationStatus == AutomationEnum.Scraping;
            if (!_AbortFetching && (automation || !Properties.Settings.Default.ScrapeOnly || Properties.Settings.Default.TestProxiesAfterHarvest))
            {
                if (automation)
                {
                    AutomationStatus = AutomationEnum.TestingProxies;
                    _initialScrape = false;
                }
                // The crawl is over: the test's completion enables the buttons, and sets this
                // false again only to fetch more.
                _AbortFetching = true;
                TestAllProxies();
                // TestAllProxies sets _AbortTesting false once a test is under way.
                if (!_AbortTesting)
                    return;
            }
            EndHarvest();
        }

        /// <summary>
        /// Searches the web for the address of the next proxy not yet used for searching; the
        /// search runs on bgThreadManager, whose completion comes back here.
        /// </summary>
        private void GetMoreProxies()
        {
            if (bgThreadManager.IsBusy)
                return;
            Proxy basis = null;
            if (!_AbortFetching && !Properties.Settings.Default.ScrapeOnly && !ListviewExceedsMaxSize())
            {
                lock (typeof(ListProxies))
                    basis = ListProxies.Proxies.FirstOrDefault(p => !p.UsedForSearching);
                if (basis == null)
                    AddStatusText("There are no more proxies to search the web with.");
            }
            if (basis == null)
            {
                EndHarvest();
                return;
            }
            basis.UsedForSearching = true;
            DisableButtons();
            AddStatusText("Searching the web for more proxies using " + basis.Address + " as a search basis...");
            bgThreadManager.RunWorkerAsync(basis.Address);
        }

        private void bgThreadManager_DoWork(object sender, DoWorkEventArgs e)
        {
            string proxy = (string)e.Argument;
            NumBeforeFetching = ListProxies.Proxies.Count;
            List<string> found = new List<string>();
            foreach (string engine in SearchEngines)
                found.AddRange(GetSearchURLs(engine + Uri.EscapeDataString(proxy), engine));
            if (_utilizeSearchBooster)
            {
                _mHandler.SetSearchThreadCount((ushort)Properties.Settings.Default.Threads);
                found.AddRange(_mHandler.GetSearchResults(proxy));
            }
            // Only result pages that are new and not blacklisted; the engines' own pages are no results.
            HashSet<string> newUrls = new HashSet<string>();
            lock (typeof(ListSearchURLs))
            {
                foreach (string url in found)
                {
                    if (url.StartsWith("http", StringComparison.OrdinalIgnoreCase) && !url.Contains("bing.com") && !url.Contains("aol.com") &&
                        !ListProxies.BlacklistURLs.Any(b => b.Contains("*") ? new Wildcard(b, RegexOptions.IgnoreCase).IsMatch(url) : url.Equals(b, StringComparison.OrdinalIgnoreCase)) &&
                        ListSearchURLs.URLsAlreadyCrawled.Add(url))
                        newUrls.Add(url);
                }
            }
            if (_AbortFetching || newUrls.Count == 0)
                return;
            RunOnUi(() => ViewSearchURLs(newUrls));
            AddStatusText("Crawling " + AddCommas(newUrls.Count) + " new URLs found by searching for " + proxy + "...");
            CrawlUrls(newUrls);
        }

        /// <summary>
        /// Queues the URLs and crawls them with up to Threads threads of FetchProxyFromUrls,
        /// returning when the last one has finished.
        /// </summary>
        private void CrawlUrls(ICollection<string> urls)
        {
            RunOnUi(() => ResetProgressBar(urls.Count));
            foreach (string url in urls)
                ListSearchURLs.URLsToCrawl.Add(url);
            int threads = Math.Max(1, Math.Min(Properties.Settings.Default.Threads, urls.Count));
            _doneFetching.Reset();
            _numberOfFetchingThreads = threads;
            for (int i = 0; i < threads; i++)
                new Thread(FetchProxyFromUrls) { IsBackground = true }.Start();
            _doneFetching.WaitOne();
        }

        /// <summary>
        /// The harvest is over: idle again, automation waits for its next round.
        /// </summary>
        private void EndHarvest()
        {
            _AbortFetching = true;
            _initialScrape = false;
            if (AutomationStatus != AutomationEnum.Idle && _AbortTesting)
                AutomationStatus = AutomationEnum.Idle;
            EnableButtons();
        }

        private void RunOnUi(MethodInvoker action)
        {
            if (InvokeRequired)
                BeginInvoke(action);
            else
                action();
        }

        /// <summary>
        /// Stops the harvest (and the test that belongs to it); the running threads end after
        /// their current page.
        /// </summary>
        private void stopToolStripMenuItem_Click(object sender, EventArgs e)
        {
            _AbortFetching = true;
            _AbortTesting = true;
            tmrWebBrowser.Stop();
            if (wbProxies.IsBusy)
                wbProxies.Stop();
            stopToolStripMenuItem.Enabled = false;
            AddStatusText("Stopping, waiting for the running threads to finish...");
        }

        #endregion
    }
}
