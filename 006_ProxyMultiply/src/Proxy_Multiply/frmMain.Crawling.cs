/*
 * Gathers proxy addresses by crawling queued web pages on several threads, and runs the form's
 * harvest, save and reload cycle. Each crawler thread takes URLs from a shared queue and skips
 * blacklisted ones. It fetches each page with a timed asynchronous request and may follow the
 * page's links one level deep. It pulls ip:port strings either from HTML table cells or with a
 * regular expression, filters them by port and adds them to the shared proxy list. The last thread
 * to finish signals a shared event, and the thread-manager completion handler then decides whether
 * to test, automate or harvest again. Closing the form stops the work, optionally resets system
 * and browser-profile proxy settings, and stores the list in the application settings, which
 * loading reads back.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using System.Net;
using System.Management;
using System.Globalization;
using System.Security.AccessControl;

namespace Proxy_Multiply
{
    /// <summary>
    /// Main frmMain class
    /// </summary>
    public partial class frmMain : Form
    {
        #region "Main"

        /// <summary>
        /// Crawls the queued URLs and adds every proxy found to the proxy list.
        /// </summary>
        public void FetchProxyFromUrls()
        {
            // Runs on each crawler thread. The loop ends when the shared queue is empty or either
            // abort flag is set. After the loop the thread empties whatever is left in the queue,
            // so other threads find nothing more. The thread that brings _numberOfFetchingThreads
            // to zero sets _doneFetching.
            string Url = string.Empty;
            while (ListSearchURLs.URLsToCrawl.TryTake(out Url))
            {
                // Checked before any work, so an abort requested during a fetch stops this thread
                // at the next URL. The URL already taken is dropped without advancing the progress
                // bar.
                if (_AbortFetching || _InternalAbortScraping)
                    break;
                bool crawlUrlIsBlacklisted = false;
                // Counts the proxies kept for this queued URL, including those found on pages it
                // links to, so LimitProxiesPerUrlNumber caps the whole group. With a limit of 50,
                // the link-following loops stop once the 50th new proxy has been added for this
                // URL.
                ushort proxiesFromThisUrl = 0;

                // make sure the url being crawled isn't blacklisted
                foreach (string s in ListProxies.BlacklistURLs)
                {
                    // wildcard
                    if (s.Contains("*"))
                    {
                        // Entries with an asterisk are matched as case-insensitive patterns, and
                        // any other entry must equal the URL exactly, ignoring case. A blacklisted
                        // URL is skipped entirely, including its progress-bar step.
                        Wildcard wildcard = new Wildcard(s, RegexOptions.IgnoreCase);
                        if (wildcard.IsMatch(Url))
                        {
                            crawlUrlIsBlacklisted = true;
                            break;
                        }
                    }
                    else if (Url.Equals(s, StringComparison.OrdinalIgnoreCase))
                    {
                        crawlUrlIsBlacklisted = true;
                        break;
                    }
                }
                
                // Everything below runs only for URLs that are not blacklisted; a blacklisted one
                // falls straight through to the next TryTake.
                if (!crawlUrlIsBlacklisted)
                {
                    // dictionary that will hold all proxies found at this url, when "uia" is true we also are saving the referring url as the value.
                    Dictionary<string, string> matches = new Dictionary<string, string>();

                    string response = string.Empty;

                    try
                    {
                        // make request
                        var request = (HttpWebRequest)WebRequest.Create(Url);

                        // Each fetch uses a random user agent and no proxy, so crawling connects
                        // directly instead of through the machine's default proxy.
                        request.UserAgent = GetRandomUserAgent();
                        request.Proxy = null;
                        request.Accept = "application/xml,application/xhtml+xml,text/html;q=0.9,text/plain;q=0.8,image/png,*/*;q=0.5";
                        // CrawlTimeout is in seconds; a setting of 10 gives a 10000 ms request
                        // timeout, and the same figure bounds the wait on doneRequesting below.
                        request.Timeout = Properties.Settings.Default.CrawlTimeout * 1000;
                        request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
                        request.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");

                        // RespCallbackWithData fills the state object and signals doneRequesting,
                        // while this thread blocks on that signal. The code treats ProxyIsGood as
                        // the success flag and reads s_Response as the page body.
                        using (RequestState state = new RequestState())
                        {
                            state.request = request;
                            state.request.BeginGetResponse(new AsyncCallback(RespCallbackWithData), state);
                            // If no signal arrives within CrawlTimeout seconds, the request is
                            // aborted and the progress bar still advances once. The URL is then
                            // given up without scanning.
                            if (!state.doneRequesting.WaitOne(Properties.Settings.Default.CrawlTimeout * 1000))
                            {
                                // From a crawler thread the progress update is queued to the UI
                                // thread with BeginInvoke, so the crawler does not wait for the
                                // UI.
                                if (InvokeRequired)
                                    BeginInvoke((MethodInvoker)(() => AdvanceProgressBar()));
                                else
                                    AdvanceProgressBar();
                                if (state.request != null)
                                    state.request.Abort();
                                // continue moves to the next URL; the using block still disposes
                                // the state object on the way out.
                                continue;
                            }
                            // A completed request that the callback did not mark good is handled
                            // like a timeout: the progress bar advances and the URL is skipped.
                            if (state.ProxyIsGood)
                                response = state.s_Response;
                            else
                            {
                                if (InvokeRequired)
                                    BeginInvoke((MethodInvoker)(() => AdvanceProgressBar()));
                                else
                                    AdvanceProgressBar();
                                continue;
                            }
                        }
                    }
                    catch
                    {
                        // Any exception while building or sending the request, such as a malformed
                        // URL, advances the progress bar and moves on to the next URL.
                        if (InvokeRequired)
                            BeginInvoke((MethodInvoker)(() => AdvanceProgressBar()));
                        else
                            AdvanceProgressBar();
                        continue;
                    }
                    // Checked again after the network wait, which can last up to CrawlTimeout
                    // seconds.
                    if (_AbortFetching || _InternalAbortScraping)
                        break;
                    
                    // Because && binds tighter than ||, any XML response skips link following,
                    // not only Bing responses. The proxy scan of this page and the progress-bar
                    // update below still run.
                    if (Properties.Settings.Default.CrawlRecursive && !string.IsNullOrEmpty(response) &&
                        !(Url.Contains("bing.com") && response.Contains("No results found") || response.StartsWith("<?xml")))
                    {
                        // Links are followed only one level deep: links found on the linked pages
                        // are neither queued nor fetched, only their page text is scanned for
                        // proxies.
                        List<string> links = LinkFinder.FindLinksFromWebpage(response, false);
                        try
                        {
                            foreach (string newLink in links)
                            {
                                // Following stops once this URL's group has reached its proxy
                                // limit.
                                if (Properties.Settings.Default.LimitProxiesPerUrl && proxiesFromThisUrl >= Properties.Settings.Default.LimitProxiesPerUrlNumber)
                                    break;
                                // Script pseudo-links and in-page anchors are never fetched.
                                if (newLink.StartsWith("javascript") || newLink.StartsWith("#"))
                                    continue;
                                string linkUrl = newLink;
                                if (!newLink.StartsWith("http") && !newLink.StartsWith("www"))
                                {
                                    Uri uri = new Uri(Url);
                                    Uri absoluteURI;
                                    // A malformed link is skipped, not the rest of the page's links.
                                    if (!Uri.TryCreate(uri, newLink, out absoluteURI))
                                        continue;
                                    linkUrl = absoluteURI.ToString();
                                }
                                // HTML-escaped ampersands are restored before the link is recorded
                                // and requested, so "a?x=1&amp;y=2" becomes "a?x=1&y=2".
                                linkUrl = linkUrl.Replace("&amp;", "&");
                                // A link the request cannot be built from is skipped the same way.
                                Uri linkUri;
                                // A link starting with "www" has no scheme and fails this
                                // absolute-URI check, so it is skipped here too.
                                if (!Uri.TryCreate(linkUrl, UriKind.Absolute, out linkUri))
                                    continue;
                                bool isNewUrl = false;
                                // The crawled set is shared by all crawler threads. The lock makes
                                // the add and its result one step, and only the caller whose Add
                                // returns true fetches the link. A link already added by any
                                // thread or earlier page is not requested again.
                                lock (typeof(ListSearchURLs))
                                {
                                    isNewUrl = (ListSearchURLs.URLsAlreadyCrawled.Add(linkUrl));
                                }
                                if (isNewUrl)
                                {
                                    // make request
                                    var request = (HttpWebRequest)WebRequest.Create(linkUrl);

                                    // standard request options
                                    request.Proxy = null;
                                    // Unlike the request for the queued URL, this one sets no
                                    // Accept-Encoding header or automatic decompression.
                                    request.Method = "GET";
                                    request.ContentType = "application/x-www-form-urlencoded";
                                    request.Accept = "application/xml,application/xhtml+xml,text/html;q=0.9,text/plain;q=0.8,image/png,*/*;q=0.5";
                                    request.UserAgent = GetRandomUserAgent();
                                    request.Timeout = Properties.Settings.Default.CrawlTimeout * 1000;

                                    string linkResponse = string.Empty;

                                    // request html from page, read response
                                    using (RequestState state = new RequestState())
                                    {
                                        state.request = request;

                                        // send request
                                        state.request.BeginGetResponse(new AsyncCallback(RespCallbackWithData), state);
                                        // A linked page that times out or fails is skipped
                                        // silently; only queued URLs advance the progress bar.
                                        if (!state.doneRequesting.WaitOne(Properties.Settings.Default.CrawlTimeout * 1000))
                                        {
                                            if (state.request != null)
                                                state.request.Abort();
                                            continue;
                                        }
                                        // analyze request results
                                        if (state.ProxyIsGood)
                                            linkResponse = state.s_Response;
                                        else
                                            continue;
                                    }

                                    // An empty body yields nothing, and the next link is tried.
                                    if (!string.IsNullOrEmpty(linkResponse))
                                    {
                                        // its a proxylist that has proxies inside html table rows
                                        // atm there are 4 different implementations of proxylist tables (inside html) that we are supporting:
                                        // - hidemyass.com
                                        // - cool-proxy.net
                                        // - xroxy.com
                                        // - NNTime.com
                                        if (linkUrl.Contains("hidemyass.com") || linkUrl.Contains("cool-proxy.net") || linkUrl.Contains("xroxy.com") || linkUrl.Contains("nntime"))
                                        {
                                            // IP holds the last address seen in a cell until a
                                            // following cell supplies its port.
                                            string IP = null;
                                            List<string> tableProxies = new List<string>();

                                            // Splitting on closing td tags gives roughly one table
                                            // cell per piece, and tags are then stripped from each
                                            // piece before it is tested.
                                            foreach (string curLine in linkResponse.Split(new string[] { "</td>" }, StringSplitOptions.RemoveEmptyEntries))
                                            {
                                                if (Properties.Settings.Default.LimitProxiesPerUrl && proxiesFromThisUrl >= Properties.Settings.Default.LimitProxiesPerUrlNumber)
                                                    break;
                                                string line = HtmlRemoval.StripTagsCharArray(curLine).Trim();
                                                if (!string.IsNullOrEmpty(IP) && Regex.IsMatch(line, "[0-9]{1,5}"))
                                                {
                                                    string port = Regex.Match(line, "[0-9]{1,5}").Value;
                                                    IP = IP + ":" + port;
                                                    // The joined string is checked again with
                                                    // RegexIpOnly and only the matched part is kept. A
                                                    // candidate that fails is dropped, and the pending
                                                    // address is cleared either way.
                                                    if (RegexIpOnly.IsMatch(IP))
                                                        tableProxies.Add(RegexIpOnly.Match(IP).Value);
                                                    IP = null;
                                                }
                                                if (RegexIpOnly.IsMatch(line))
                                                {
                                                    IP = RegexIpOnly.Match(line).Value;
                                                }
                                            }
                                            // Addresses are filtered by port and deduplicated
                                            // before counting, so rejected or repeated ones do not
                                            // use up this URL's limit.
                                            foreach (string s in tableProxies)
                                            {
                                                if (ProxyPassesPortFilterRequirements(s))
                                                {
                                                    if (!matches.ContainsKey(s))
                                                    {
                                                        // Table rows from a linked page are stored with an
                                                        // empty value, so they are later recorded as found
                                                        // at the queued URL. Regex matches below keep the
                                                        // linked page as their source.
                                                        matches.Add(s, string.Empty);
                                                        if (Properties.Settings.Default.LimitProxiesPerUrl)
                                                        {
                                                            proxiesFromThisUrl++;
                                                            if (proxiesFromThisUrl >= Properties.Settings.Default.LimitProxiesPerUrlNumber)
                                                                break;
                                                        }
                                                    }
                                                }
                                            }
                                            // Table-style pages skip the regex scan, and continue
                                            // moves to the next link.
                                            continue;
                                        }
                                        // Any other page is scanned with RegexProxy. Matches are
                                        // keyed by their text, so an address found on several
                                        // pages of this group is kept once, with the first page
                                        // that had it.
                                        MatchCollection mc = RegexProxy.Matches(linkResponse);
                                        foreach (Match m in mc)
                                        {
                                            if (ProxyPassesPortFilterRequirements(m.Value))
                                            {
                                                if (_AbortFetching || _InternalAbortScraping)
                                                    break;
                                                if (!matches.ContainsKey(m.Value))
                                                {
                                                    // The linked page is stored as the value, marking
                                                    // the proxy as found one level away from the queued
                                                    // URL.
                                                    matches.Add(m.Value, linkUrl);
                                                    if (Properties.Settings.Default.LimitProxiesPerUrl)
                                                    {
                                                        proxiesFromThisUrl++;
                                                        if (proxiesFromThisUrl >= Properties.Settings.Default.LimitProxiesPerUrlNumber)
                                                            break;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                    // Checked again because following links can take several request timeouts.
                    if (_AbortFetching || _InternalAbortScraping)
                        break;
                    // we are scanning an url that is a proxylist with actual proxies inside it's html
                    if (!string.IsNullOrEmpty(response))
                    {
                        // its a proxylist that has proxies inside html table rows
                        // atm there are 4 different implementations of proxylist tables (inside html) that we are supporting:
                        // - hidemyass.com
                        // - cool-proxy.net
                        // - xroxy.com
                        // - NNTime.com
                        if (Url.Contains("hidemyass.com") || Url.Contains("cool-proxy.net") || Url.Contains("xroxy.com") || Url.Contains("nntime"))
                        {
                            // The same cell-pairing scan as for linked pages, applied to the
                            // queued page itself.
                            string IP = null;
                            List<string> tableProxies = new List<string>();

                            foreach (string curLine in response.Split(new string[] { "</td>" }, StringSplitOptions.RemoveEmptyEntries))
                            {
                                string line = HtmlRemoval.StripTagsCharArray(curLine).Trim();
                                if (!string.IsNullOrEmpty(IP) && Regex.IsMatch(line, "[0-9]{1,5}"))
                                {
                                    string port = Regex.Match(line, "[0-9]{1,5}").Value;
                                    IP = IP + ":" + port;
                                    if (RegexIpOnly.IsMatch(IP))
                                        tableProxies.Add(RegexIpOnly.Match(IP).Value);
                                    IP = null;
                                }
                                if (RegexIpOnly.IsMatch(line))
                                {
                                    IP = RegexIpOnly.Match(line).Value;
                                }
                            }
                            foreach (string s in tableProxies)
                            {
                                // The same port filter and per-URL limit apply to the queued
                                // page's table rows.
                                if (ProxyPassesPortFilterRequirements(s))
                                {
                                    if (_AbortFetching || _InternalAbortScraping)
                                        break;
                                    if (!matches.ContainsKey(s))
                                    {
                                        matches.Add(s, string.Empty);
                                        if (Properties.Settings.Default.LimitProxiesPerUrl)
                                        {
                                            proxiesFromThisUrl++;
                                            if (proxiesFromThisUrl >= Properties.Settings.Default.LimitProxiesPerUrlNumber)
                                                break;
                                        }
                                    }
                                }
                            }
                        }
                        // normal implementation, a bunch of lines with ip:port formats
                        else
                        {
                            // Matches on the queued page get an empty value, which later means the
                            // queued URL itself is their source.
                            MatchCollection mc = RegexProxy.Matches(response);
                            foreach (Match m in mc)
                            {
                                if (ProxyPassesPortFilterRequirements(m.Value))
                                {
                                    if (_AbortFetching || _InternalAbortScraping)
                                        break;
                                    if (!matches.ContainsKey(m.Value))
                                    {
                                        matches.Add(m.Value, string.Empty);
                                        if (Properties.Settings.Default.LimitProxiesPerUrl)
                                        {
                                            proxiesFromThisUrl++;
                                            if (proxiesFromThisUrl >= Properties.Settings.Default.LimitProxiesPerUrlNumber)
                                                break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // An abort here drops every proxy gathered for this URL, because none has been
                    // added to the shared list yet.
                    if (_AbortFetching || _InternalAbortScraping)
                        break;
                    foreach (string match in matches.Keys)
                    {
                        if (_AbortFetching || _InternalAbortScraping)
                            break;
                        if (_utilizeUrlManager)
                        {
                            Proxy proxy = new Proxy(match);
                            if (matches[match].Equals(string.Empty))
                                proxy.LeechUrl = Url;
                            else
                            {
                                proxy.LeechUrl = matches[match];
                                proxy.LeechUrl_Parent = Url;
                            }
                            ListProxies.TryAddProxy(proxy);
                        }
                        else
                            ListProxies.TryAddProxy(match);
                    }
                    // update progresss bar
                    if (InvokeRequired)
                    {
                        // BeginInvoke throws if the form's handle is gone, for example while
                        // closing. The exception is ignored so the thread still reaches its exit
                        // bookkeeping after the loop.
                        try
                        {
                            BeginInvoke((MethodInvoker)(() => AdvanceProgressBar()));
                        }
                        catch
                        {
                        }
                    }
                    else
                        AdvanceProgressBar();
                }
            } // end foreach Url loop
            // finished already, drain the queue if there is anything left
            while (ListSearchURLs.URLsToCrawl.TryTake(out Url));

            // finished fetching this url, exit thread
            if (Interlocked.Decrement(ref _numberOfFetchingThreads) == 0)
                _doneFetching.Set();
        }
        public bool ProxyPassesPortFilterRequirements(string proxy)
        {
            if (!Properties.Settings.Default.AcceptAllPorts)
            {
                if (Properties.Settings.Default.PortWhitelist)
                {
                    ushort port;
                    try
                    {
                        // A missing colon, non-numeric text or a value above 65535 makes the index
                        // or Parse throw, and the proxy is rejected.
                        port = ushort.Parse(proxy.Split(':')[1], CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        return false;
                    }
                    if (!ListPorts.Ports.Contains(port))
                        return false;
                    return true;
                }
                if (Properties.Settings.Default.PortBlacklist)
                {
                    ushort port;
                    try
                    {
                        // Same parsing; under the blacklist an unparseable port is rejected too,
                        // even though it is not listed.
                        port = ushort.Parse(proxy.Split(':')[1], CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        return false;
                    }
                    if (ListPorts.PortsBlacklist.Contains(port))
                        return false;
                    return true;
                }
            }
            return true;
        }
        // c# hex string to byte array implementation
        public static byte[] FromHex(string hex)
        {
            // Dashes are removed first, so dash-separated pairs are accepted: "0A-FF" becomes
            // "0AFF" and yields the bytes 10 and 255. An odd-length string drops its last digit,
            // and a pair that is not hex throws FormatException.
            hex = hex.Replace("-", "");
            byte[] raw = new byte[hex.Length / 2];
            for (int i = 0; i < raw.Length; i++)
            {
                raw[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            }
            return raw;
        }
        
        /// <summary>
        /// Saves the populated proxy list and any relevant settings.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Setting both abort flags first lets crawler and tester threads stop at their next
            // check while closing continues.
            _AbortFetching = true;
            _AbortTesting = true;
            if (_utilizeUrlManager)
                _mHandler.SerializeUrlSettings();
            // need to clear proxy before existing app
            if (_SetActiveProxy)
            {
                // Asked only when this session set the system-wide proxy.
                if (MessageBox.Show("Would you like to clear the active proxy before closing Proxy Multiply? If you do not clear it and the proxy dies, you will be unable to access the internet using Internet Explorer or Google Chrome.", "Clear proxy?",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    ProxySettings.SetProxy("");
            }
            if (_SetActiveProxyMozilla)
            {
                if (MessageBox.Show("Would you like to clear the active Mozilla proxy before closing Proxy Multiply? If you do not clear it and the proxy dies, you will be unable to access the internet using Mozilla Firefox.", "Clear proxy?",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    // Each subdirectory of the roaming application-data profiles folder is treated
                    // as one browser profile.
                    String mozillaProfilesPath = Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Mozilla\\Firefox\\Profiles");
                    if (Directory.Exists(mozillaProfilesPath))
                    {
                        try
                        {
                            // An existing user.js is rewritten in place with its proxy-type lines
                            // set to 0. A profile without user.js gets a new file holding only
                            // that line. The first exception stops the loop and shows the error,
                            // so later profiles are left unchanged.
                            String[] directories = Directory.GetDirectories(mozillaProfilesPath);
                            foreach (String s in directories)
                            {
                                if (File.Exists(Path.Combine(s, "user.js")))
                                {
                                    String content = null;
                                    using (TextReader tr = new StreamReader(Path.Combine(s, "user.js")))
                                        content = tr.ReadToEnd();
                                    if (content == null)
                                        throw new Exception();
                                    // The file is read fully and its reader closed before this
                                    // writer reopens it without append, which empties it.
                                    using (TextWriter tw = new StreamWriter(Path.Combine(s, "user.js"), false))
                                    {
                                        String newContent = String.Empty;
                                        // Splitting on any line break with empty entries removed
                                        // drops blank lines. Each kept line is written back with
                                        // Environment.NewLine, so "a\n\nb" becomes "a" and "b" on
                                        // consecutive lines.
                                        String[] lines = content.Split(new String[] { "\r", "\n", "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                                        for (int i = 0; i < lines.Length; i++)
                                        {
                                            String line = lines[i];
                                            if (!String.IsNullOrEmpty(line) && line.Contains("network.proxy.type"))
                                                newContent += "user_pref(\"network.proxy.type\", 0);" + Environment.NewLine;
                                            else
                                                newContent += line + Environment.NewLine;
                                        }
                                        tw.Write(newContent);
                                    }
                                    // continue skips the creation step below, which only runs for
                                    // profiles that have no user.js.
                                    continue;
                                }
                                using (TextWriter tw = new StreamWriter(Path.Combine(s, "user.js"), false))
                                    tw.WriteLine("user_pref(\"network.proxy.type\", 0);");
                            }
                        }
                        catch (Exception x)
                        {
                            MessageBox.Show("Sorry, there was an error trying to update your Mozilla proxy.\r\n\r\n" + x.ToString(),
                                "Error", MessageBoxButtons.OK,
                                MessageBoxIcon.Error);
                        }
                    }
                    else
                        MessageBox.Show("Sorry, we were unable to find a Mozilla installation.", "Unable to find directory", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            // save proxies before closing
            Properties.Settings.Default.ProxyList.Clear();
            // With SkipLoadingOldProxies set, the stored list stays empty, since it was cleared
            // just above.
            if (!Properties.Settings.Default.SkipLoadingOldProxies)
            {
                // loop is designed to be inclusive upon exit, clone the list so our enumeration of Proxy Objects doesn't cause an exception
                List<Proxy> curProxies = new List<Proxy>();
                try
                {
                    // Copying under the lock gives a snapshot, so crawler threads still adding
                    // proxies during closing cannot break the enumeration below.
                    lock (typeof(ListProxies))
                        curProxies = new List<Proxy>(ListProxies.Proxies);
                }
                catch
                {
                }
                lock (typeof(ListProxies))
                {
                    foreach (Proxy p in curProxies)
                    {
                        try
                        {
                            // Only each proxy's Address string is stored; LoadAppSettings passes
                            // these strings back to TryAddProxy at the next start.
                            Properties.Settings.Default.ProxyList.Add(p.Address);
                        }
                        catch
                        {
                        }
                    }
                }
            }
               
            // Any error from closing CountryLookup is ignored, so settings are still saved.
            if (CountryLookup != null)
                try
                {
                    CountryLookup.close();
                }
                catch
                {
                }
            // save application settings and close the app
            SaveAppSettings();
            // CallingForm is closed last, after settings have been saved.
            CallingForm.Close();
        }
        
        /// <summary>
        /// Save application settings.
        /// </summary>
        private void SaveAppSettings()
        {
            // Persists every value changed on Properties.Settings.Default, including the proxy
            // list filled on closing.
            Properties.Settings.Default.Save();
        }
        
        /// <summary>
        /// Load application settings.
        /// </summary>
        private void LoadAppSettings()
        {
            // The window title is produced from this hex string with FromHex and ASCII decoding.
            String titleHex = "50726f7879204d756c7469706c79202d204a72696d20536f667477617265";
            Text = Encoding.ASCII.GetString(FromHex(titleHex));
            ListProxies.LoadSavedStringLists();

            // When NextUpdate has been set and is now or later, a message decrypted by
            // MyHelper.Decrypt is shown. The application then exits before any other setting or
            // saved proxy is loaded.
            if (Properties.Settings.Default.NextUpdate != DateTime.MinValue && Properties.Settings.Default.NextUpdate >= DateTime.Now)
            {
                string A = "6lE+gUMpkXEc8XOWxT5YiQ==";
                string B = "9qLU3zmqWTUvs7joweF/Myx7HgVGUVdF1so2eyNc/qHLihYU0Ze+PqrqASyge0KK";
                MessageBox.Show(MyHelper.Decrypt(B), MyHelper.Decrypt(A), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                Application.Exit();
                return;
            }
            // Keeps the startup value of AutoDeleteDeadProxies in _originalDeadProxyDeleteValue.
            _originalDeadProxyDeleteValue = Properties.Settings.Default.AutoDeleteDeadProxies;

            if (!Properties.Settings.Default.HTTP_CheckAgainstUrl_Url.ToLower().StartsWith("http://") &&
                !Properties.Settings.Default.HTTP_CheckAgainstUrl_Url.ToLower().StartsWith("https://"))
            {
                Properties.Settings.Default.HTTP_CheckAgainstUrl_Url = "http://" +
                                                                       Properties.Settings.Default.HTTP_CheckAgainstUrl_Url;
                Properties.Settings.Default.Save();
            }

            // load saved proxy list
            if (!_CommandLineSkipLoadingOldProxies && !Properties.Settings.Default.SkipLoadingOldProxies)
            {
                // fill proxy list from last session
                foreach (string s in Properties.Settings.Default.ProxyList)
                {
                    // Each saved string goes through TryAddProxy. The status message then reports
                    // the list's total count, not how many strings were accepted.
                    ListProxies.TryAddProxy(s);
                }

                AddStatusText("Loaded " + AddCommas(ListProxies.Proxies.Count) + " proxies from your last session.");
            }

        }
        
        /// <summary>
        /// Scans URLs and attempts to add all found valid proxies to the listview.
        /// </summary>
        private void FetchProxies()
        {
            // Clears the stop flags for a new run. Clearing _ListViewFull makes
            // ListviewExceedsMaxSize check the count again.
            _AbortFetching = false;
            _ListViewFull = false;
            _InternalAbortScraping = false;
            // A full scrape runs when the list is empty, on the first scan of the session, or when
            // ScrapeOnly is set. Otherwise a full list leads to testing under automation, and
            // anything else asks GetMoreProxies for more.
            if (ListProxies.Proxies.Count == 0 || _FirstTimeScanning || Properties.Settings.Default.ScrapeOnly)
            {
                _FirstTimeScanning = false;
                _initialScrape = true;

                // The scraping work runs on a new BackgroundWorker. It is started before the
                // buttons are disabled and before the browser URL list is rebuilt.
                BackgroundWorker bgWorkerFetching = new BackgroundWorker();
                bgWorkerFetching.DoWork += new DoWorkEventHandler(bgWorkerFetching_DoWork);
                bgWorkerFetching.RunWorkerCompleted +=
                    new RunWorkerCompletedEventHandler(bgWorkerFetching_RunWorkerCompleted);
                bgWorkerFetching.RunWorkerAsync();
                DisableButtons();
                // _ToCrawlWbUrls is rebuilt from ListProxies.WbUrls; only its first entry is
                // navigated to here.
                _ToCrawlWbUrls.Clear();
                foreach (string Url in ListProxies.WbUrls)
                {
                    _ToCrawlWbUrls.Add(Url);
                }
                // stop whatever we are currently working on with the web browser, seems if another webrequest is in flight the wb.Navigate wont read the requested URL and just reads the old response.
                if (wbProxies.IsBusy)
                    wbProxies.Stop();
                // Browser-based finding starts only when it is enabled and there is at least one
                // URL.
                if (Properties.Settings.Default.EnableWbProxyFinding && _ToCrawlWbUrls.Count > 0)
                    wbProxies.Navigate(_ToCrawlWbUrls[0]);
                if (_Debugging)
                    SynchronizeWithServer();
            }
            // check to see if list already holds the configured maximum number of proxies, before prompting to harvest again
            else if (ListviewExceedsMaxSize())
            {
                // With the list full, a scraping automation run moves on to testing; outside
                // automation nothing more happens here.
                if (AutomationStatus == AutomationEnum.Scraping)
                { // check to see if automation is enabled
                    AutomationStatus = AutomationEnum.TestingProxies;
                    TestAllProxies();
                }
            }
            else
            {
                DisableButtons();
                GetMoreProxies();
            }
        }
        private void startToolStripMenuItem_Click(object sender, EventArgs e)
        {
            FetchProxies();
        }
        /// <summary>
        /// Returns true once the list is full, and keeps returning true without counting until
        /// FetchProxies clears _ListViewFull. On first reaching the limit it also stops fetching,
        /// resets the menu items, fills the progress bar and logs a message. With LimitListSizeNum
        /// 1000, a list of 1000 proxies counts as full.
        /// </summary>
        private bool ListviewExceedsMaxSize()
        {
            if (_ListViewFull)
                return true;
            if (Properties.Settings.Default.LimitListSize && ListProxies.Proxies.Count >= Properties.Settings.Default.LimitListSizeNum)
            {
                _ListViewFull = true;
                _AbortFetching = true;
                stopToolStripMenuItem.Enabled = false;
                startToolStripMenuItem.Enabled = true;
                progressBar.Style = ProgressBarStyle.Blocks;
                progressBar.Value = progressBar.Maximum;
                AddStatusText("The list of proxies has reached the configured maximum size (" + Properties.Settings.Default.LimitListSizeNum + " proxies). Please clear the list to continue.");
                return true;
            }
            return false;
        }

        /// <summary>
        /// This function is called after all threads from the bgThreadManager have completed or the harvest is aborted. Allows the start of automation if automation is enabled, triggers proxy testing, or restarts the  harvesting of proxies.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgThreadManager_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // After the list filled up, a scraping automation run switches to testing. Unless
            // TestProxiesAfterHarvest is set, the handler ends here.
            if (_ListViewFull)
            {
                if (Properties.Settings.Default.AutomationEnabled && AutomationStatus == AutomationEnum.Scraping)
                { // check to see if automation is enabled
                    AutomationStatus = AutomationEnum.TestingProxies;
                    TestAllProxies();
                }
                if (!Properties.Settings.Default.TestProxiesAfterHarvest)
                    return;
            }
            // Under automation in the scraping state, fetching is stopped. Control then falls
            // through to the messages and to the automation check below, which starts testing.
            if (Properties.Settings.Default.AutomationEnabled && AutomationStatus == AutomationEnum.Scraping)
            { // check to see if automation is enabled
                _AbortFetching = true;
            }
            else if (Properties.Settings.Default.TestProxiesAfterHarvest)
            {
                // start testing proxies now (before it begins testing remember to reset everything due to how GetMoreProxies does some things)
                // GetMoreProxies normally checks to see if _AbortFetching is set to true first, it is not
                _testingProxiesAfterHarvest = true;
                // With NumBeforeFetching 200 and 350 proxies now, the log reports 150 fetched.
                if (ListProxies.Proxies.Count > NumBeforeFetching)
                    AddStatusText("All crawler threads finished! Fetched a total of " + (ListProxies.Proxies.Count - NumBeforeFetching) + " proxies from the URLs.");
                else
                    AddStatusText("All crawler threads finished!");
                // Returning when _AbortFetching is already set keeps a user-requested stop from
                // starting a test run; a full list set it itself and is tested all the same.
                if (_AbortFetching && !_ListViewFull)
                    return;
                // _AbortFetching is set before testing so harvesting does not continue alongside
                // it.
                _AbortFetching = true;
                TestAllProxies();
                return;
            }
            // Without an abort, the log says more proxies are being sought, matching the
            // GetMoreProxies call at the end.
            if (!_AbortFetching)
            {
                if (ListProxies.Proxies.Count > NumBeforeFetching)
                    AddStatusText("Fetched a total of " + (ListProxies.Proxies.Count - NumBeforeFetching) + " proxies from the URLs, looking for more...");
                else
                    AddStatusText("Finished scraping new proxies, looking for more...");
            }
            else
            {
                if (ListProxies.Proxies.Count > NumBeforeFetching)
                    AddStatusText("All crawler threads finished! Fetched a total of " + (ListProxies.Proxies.Count - NumBeforeFetching) + " proxies from the URLs.");
                else
                    AddStatusText("All crawler threads finished!");
            }
            if (Properties.Settings.Default.AutomationEnabled && AutomationStatus == AutomationEnum.Scraping)
            { // check to see if automation is enabled
                AutomationStatus = AutomationEnum.TestingProxies;
                TestAllProxies();
                return;
            }
            // Reached only when no scraping automation run is active and TestProxiesAfterHarvest
            // is off; harvesting continues with another round.
            GetMoreProxies();
        }
        /// <summary>
        /// True when RegexProxy finds a match in the string.
        /// </summary>
        private bool IsValidProxy(string proxy)
        {
            return RegexProxy.IsMatch(proxy);
        }

        /// <summary>
        /// The set is copied into a list before being handed to the viewer. An open viewer gets the
        /// URLs added and is shown if hidden, while a missing or disposed one is created again.
        /// </summary>
        private void ViewSearchURLs(HashSet<string> urls)
        {
            List<string> tempURLs = new List<string>();
            foreach (string url in urls)
            {
                tempURLs.Add(url);
            }
            if (searchURLs == null || searchURLs.IsDisposed)
            {
                searchURLs = new frmSearchURLView(tempURLs);
                searchURLs.Show();
            }
            else
            {
                searchURLs.AddURLs(tempURLs);
                if (!searchURLs.Visible) searchURLs.Show();
            }
        }
        /// <summary>
        /// Each message gets a short-time stamp. From a worker thread, the append and the scroll
        /// are queued as two BeginInvoke calls, which run on the UI thread in that order.
        /// </summary>
        private void AddStatusText(string text)
        {
            if (InvokeRequired)
            {
                BeginInvoke((MethodInvoker)(() => txtStatusLog.AppendText("[" + DateTime.Now.ToShortTimeString() + "] " + text + Environment.NewLine)));
                BeginInvoke((MethodInvoker)(() => AdjustStatusTextPosition()));
            }
            else
            {
                txtStatusLog.AppendText("[" + DateTime.Now.ToShortTimeString() + "] " + text + Environment.NewLine);
                AdjustStatusTextPosition();
            }
        }
        private void AdjustStatusTextPosition()
        {
            // Moving the caret to the end and scrolling to it keeps the latest line visible.
            txtStatusLog.SelectionStart = txtStatusLog.Text.Length;
            txtStatusLog.ScrollToCaret();
            txtStatusLog.Refresh();
        }
        /// <summary>
        /// Fetches a results page synchronously and returns the links on it. Any failure, such as a
        /// timeout or a bad URL, yields an empty list instead of an exception.
        /// </summary>
        private List<string> GetSearchURLs(string requestUrl, string referer)
        {
            try
            {
                // create a web request
                var request = (HttpWebRequest)WebRequest.Create(requestUrl);

                // set basic request properties
                request.Method = "GET";
                request.ContentType = "application/x-www-form-urlencoded";
                request.Accept = "text/html, application/xhtml+xml, */*";
                request.UserAgent = GetRandomUserAgent();
                request.Headers.Add("Cache-Control", "no-cache");
                request.Headers.Add("Accept-Language", "en-US");
                request.Headers.Add("Accept-Charset", "ISO-8859-1,utf-8;q=0.7,*;q=0.3\r\n");
                request.Proxy = null;
                
                // read response
                string response;
                using (var r = request.GetResponse())
                using (var s = r.GetResponseStream())
                using (var sr = new StreamReader(s, Encoding.UTF8))
                    response = sr.ReadToEnd();

                // Requests to one particular host pass true to FindLinksFromWebpage; every other
                // host passes false.
                if (requestUrl.Contains("aol.com"))
                    return LinkFinder.FindLinksFromWebpage(response, true);
                return LinkFinder.FindLinksFromWebpage(response, false);
            }
            catch (Exception)
            {
                return new List<string>();
            }

        }
        /// <summary>
        /// Leaves an empty continuous bar with the new maximum and clears its tooltip; Value is
        /// zeroed before Maximum is set.
        /// </summary>
        private void ResetProgressBar(int maximum)
        {
            progressBar.Style = ProgressBarStyle.Continuous;
            progressBar.Minimum = 0;
            progressBar.Value = 0;
            progressBar.Maximum = maximum;
            toolTip.SetToolTip(progressBar, string.Empty);
        }
        #endregion
    }
}
