/*
 * Scrape downloads a page into the shared Html property, undoes several kinds of encoding inside
 * it, and then tries a fixed sequence of patterns to extract ip:port pairs, which Proxy.Dump
 * appends to Form1.SBuilder one per line. FindProxies is the entry point and hands off to the
 * first parser whose pattern matches, so the order of checks decides which parser handles a page.
 * Most parsers read Html directly and pair two separately collected lists of addresses and ports
 * by index, so they depend on FindProxies having just loaded that page. Results are counted in
 * static success and failure lists shared by every instance, plus a per-instance NoSuccess
 * counter. Any exception raised while parsing is caught in FindProxies, which cuts the builder
 * back to where this url started.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace IPProxyScraper
{
    class Scrape
    {
        /// <summary>
        /// Counts the urls that failed for this instance; only FindProxies increments it and only
        /// ResetStatistic sets it back to zero.
        /// </summary>
        public int NoSuccess { get; private set; }
        /// <summary>
        /// These lists are static, so every Scrape instance appends to the same two lists, and
        /// ResetStatistic on any instance clears them for all.
        /// </summary>
        public static List<string> NoSuccessWebsites = new List<string>();
        public static List<string> SuccessWebsites = new List<string>();
        /// <summary>
        /// Match timeout for the regexes constructed with it; the regexes built without it use the
        /// process default. A timeout throws during matching inside FindProxies' try block and
        /// marks the url as failed.
        /// </summary>
        private  readonly TimeSpan _timeOut = TimeSpan.FromSeconds(1);

        /// <summary>
        /// Clears both static url lists and this instance's counter, but leaves the proxies already
        /// written to Form1.SBuilder in place.
        /// </summary>
        public void ResetStatistic()
        {
            NoSuccessWebsites.Clear();
            SuccessWebsites.Clear();
            NoSuccess = 0;
        }

        /// <summary>
        /// Holds only static helpers; both overloads write one "ip:port" line plus '\n' into
        /// Form1.SBuilder.
        /// </summary>
        private struct Proxy
        {
            public static void Dump(string proxy)
            {
                var parts = proxy.Split(':');
                Form1.SBuilder.AppendFormat("{0}:{1}\n", parts[0], parts[1]);
            }

            public static void Dump(string ip, string port )
            {
                if (port.StartsWith(":"))
                {
                    port = port.Substring(1);
                }
                Form1.SBuilder.AppendFormat("{0}:{1}\n", ip, port);
            }
        }

        /// <summary>
        /// Holds the body of the last successful GetHtml. The decoding steps in FindProxies rewrite
        /// it in place before any filter reads it. A failed request leaves the previous page's text
        /// here.
        /// </summary>
        private string Html { get; set; }

        /// <summary>
        /// Returns true only when a 200 response body has been read into Html. Any other status,
        /// and any exception (network failure, an invalid url, or an error status that GetResponse
        /// raises as WebException), returns false without touching Html.
        /// </summary>
        private bool GetHtml( string url )
        {
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(url);
                // Sends the current user's default network credentials if the server asks for
                // authentication.
                request.Credentials = CredentialCache.DefaultCredentials;

                // Some websites block us by Mozilla useragent now...
                if (url.Contains("ip-adress.com")
                    || url.Contains("westdollar.narod.ru")
                    || url.Contains("bestproxy.narod.ru")
                    || url.Contains("rammstein.narod.ru"))
                {
                    request.UserAgent = "Googlebot/2.1";
                }

                // The using block disposes the response on every path, including the early return
                // and the false result for a non-OK status.
                using (var response = (HttpWebResponse)request.GetResponse()) // using
                {
                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        var stream = response.GetResponseStream();
                        StreamReader streamReader;

                        // If we do not dispose the StreamReader, connections will be reused
                        // and cause our app to lock up or just cause it to not run correctly.
                        if (string.IsNullOrEmpty(response.CharacterSet))
                        {
                            // Without a declared charset, StreamReader falls back to UTF-8 and
                            // detects a byte order mark if one is present.
                            streamReader = new StreamReader(stream);
                        }
                        else
                        {
                            // Encoding.GetEncoding throws ArgumentException for an unknown charset
                            // name; the catch below turns that into a false result.
                            streamReader = new StreamReader(stream, Encoding.GetEncoding(response.CharacterSet));
                        }

                        Html = streamReader.ReadToEnd();

                        // Both are closed before returning, so the connection is released right
                        // away instead of waiting for finalization.
                        response.Close(); // close
                        streamReader.Close(); // close

                        return true;
                    }
                }
                // Reached for success codes other than 200 that GetResponse does not raise as
                // exceptions.
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// These three wrappers are thin calls into HttpUtility and Convert, used by FindProxies
        /// and the filters to rewrite Html.
        /// </summary>
        string UrlDecoder( string encodedData )
        {
            return HttpUtility.UrlDecode(encodedData);
        }

        string Base64Decoder( string encodedData )
        {
            // Convert.FromBase64String throws FormatException on invalid input, which propagates
            // to FindProxies' catch and fails the whole url.
            var base64Bytes = Convert.FromBase64String(encodedData);
            // The bytes are turned into text with Encoding.Default, so the result depends on the
            // platform's default encoding.
            return Encoding.Default.GetString(base64Bytes);
        }

        string HtmlDecoder( string encodedData )
        {
            return  HttpUtility.HtmlDecode(encodedData);
        }

        public  void FindProxies(string url)
        {
            // The builder's length before this url is recorded so the catch can truncate exactly
            // this url's partial output.
            var start = Form1.SBuilder.Length;
            try
            {
                if (!GetHtml(url))
                {
                    NoSuccess += 1;
                    NoSuccessWebsites.Add(url);
                    return;
                }

                // Matches a quoted run of ten or more %XX escapes. The quotes are stripped, and
                // every occurrence of the bare run in Html is replaced by its url-decoded text.
                var rEncoded = new Regex("('|\")(%\\w{2}){10,}('|\")", RegexOptions.None, _timeOut);
                var matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    foreach (Match m in matches)
                    {
                        var decoded = m.ToString().Replace("'", string.Empty).Replace("\"", string.Empty);
                        Html = Html.Replace(decoded, UrlDecoder(decoded));
                    }
                }

                // Because .* is greedy and does not cross newlines, the match runs from
                // "Base64.decode(" to the last quote on that line. Stripping the quotes and
                // parentheses must leave pure base64; otherwise Base64Decoder throws and the url
                // fails.
                rEncoded = new Regex("Base64.decode\\(('|\").*('|\")", RegexOptions.None, _timeOut);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    foreach (Match m in matches)
                    {
                        string decoded = m.ToString().Replace("Base64.decode", string.Empty).Replace("\"", string.Empty).Replace("'", string.Empty).Replace("(", string.Empty).Replace(")", string.Empty);
                        Html = Html.Replace(decoded, Base64Decoder(decoded));
                    }
                }

                // HTML decode
                rEncoded = new Regex("((&#\\w{2};?)+|(&\\w{2,};?)+)");
                // If any entity-like text appears, the whole page is HTML-decoded once. This regex
                // has no explicit timeout.
                if (rEncoded.IsMatch(Html))
                {
                    Html = HtmlDecoder(Html);
                }

                // From here on, the first check that finds matches hands off to its parser and
                // returns. Content-based formats are tried first, then branches keyed on the url,
                // and last the generic patterns.
                rEncoded = new Regex("proxy&host=(\\d{1,3}\\.){3}\\d{1,3}&port=\\d{1,5}", RegexOptions.IgnorePatternWhitespace);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    XroxyFilter(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                // Matches calls shaped like (2,'10','20','30','40',8080); which carry a one-digit
                // selector, four quoted octets and a port.
                rEncoded = new Regex("\\(\\d(\\,\\'\\d{1,3}\\'){4}\\,\\d{1,5}\\);", RegexOptions.IgnorePatternWhitespace);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    AnonymouseinetFilter(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                // Matches table links ending in "List'>" or "list'>" followed by digits;
                // ProxyListyFilter reads the ports from these matches and the addresses from the
                // page.
                rEncoded = new Regex("<td><a\\shref='.*(L|l)ist'>\\d+", RegexOptions.IgnorePatternWhitespace);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    ProxyListyFilter(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                // The url-keyed branches below are reached only when none of the three content
                // checks above found anything.
                if (url.Contains("proxy-list.co.uk"))
                {
                    rEncoded = new Regex("rel=\"nofollow\">(\\d{1,3}\\.){3}\\d{1,3}</a>", RegexOptions.None, _timeOut);
                    matches = rEncoded.Matches(Html);
                    if (matches.Count > 0)
                    {
                        ProxyListDotcoDotuk(matches);
                        SuccessWebsites.Add(url);
                        return;
                    }
                }

                if (url.Contains("antipalivo.ru"))
                {
                    rEncoded = new Regex("decode\\(\"(\\d+,?)+\"\\)");
                    matches = rEncoded.Matches(Html);
                    if (matches.Count > 0)
                    {
                        // This branch, like the UltraProxies and SpysRu branches, returns without
                        // adding the url to SuccessWebsites.
                        AntiPalivoFilter(matches);
                        return;
                    }
                }

                if (url.Contains("nntime.com"))
                {
                    // Looks for nine or ten consecutive single-character "x=d;" assignments;
                    // NnTimeFilter repeats this match itself.
                    rEncoded = new Regex("(\\w=\\d;){9,10}", RegexOptions.None, _timeOut );
                    var match = rEncoded.Match(Html);
                    if (match.Length > 0 && url.Contains("nntime.com"))
                    {
                        NnTimeFilter();
                        SuccessWebsites.Add(url);
                        return;
                    }
                }

                if (url.Contains("ultraproxies.com"))
                {
                    rEncoded = new Regex(">\\d{2}-(\\d{2}-?)+<");
                    matches = rEncoded.Matches(Html);
                    if (matches.Count > 0)
                    {
                        UltraProxiesDecoder(matches);
                        return;
                    }
                }

                if (url.Contains("spys.ru"))
                {
                    rEncoded = new Regex("javascript\">(\\w{4,}=\\d+)+.*<");
                    var match = rEncoded.Match(Html);
                    if (match.Success)
                    {
                        SpysRuFilter(match);
                        return;
                    }
                }

                if (url.Contains("gatherproxy.com/"))
                {
                    rEncoded = new Regex("PROXY_IP\":\"(\\d{1,3}\\.){3}\\d{1,3}", RegexOptions.None, _timeOut);
                    matches = rEncoded.Matches(Html);
                    if (matches.Count > 0)
                    {
                        GatherProxyFilter(matches);
                        SuccessWebsites.Add(url);
                        return;
                    }
                }

                if (url.Contains("proxynova"))
                {
                    rEncoded = new Regex("decode\\(\"\\w+\"", RegexOptions.None, _timeOut);
                    matches = rEncoded.Matches(Html);
                    if (matches.Count > 0)
                    {
                        ProxyNovaFilter(matches);
                        SuccessWebsites.Add(url);
                        return;
                    }
                }

                if (url.Contains("freeproxylists.com"))
                {
                    // A 'dataID' value names a sub-page that FreeProxyListsFilter downloads. When
                    // no dataID is found, only "load_" pages are parsed directly from the Html
                    // already loaded.
                    rEncoded = new Regex("'dataID',\\s'.+'");
                    var match = rEncoded.Match(Html);
                    if (match.Success)
                    {
                        FreeProxyListsFilter(match);
                        SuccessWebsites.Add(url);
                        return;
                    }
                     if (url.Contains("http://www.freeproxylists.com/load_"))
                     {
                         FreeProxyListsFilter();
                         SuccessWebsites.Add(url);
                         return;
                     }
                }

                if (url.Contains("checkedproxylists.com")) 
                {
                    if (url.Contains("checkedproxylists.com/proxylist"))
                    {
                        // The lazy .+? stops at the closing quote. The match is passed on even if
                        // it failed; CheckedProxyListsFilter throws on an empty match, which fails
                        // the url.
                        rEncoded = new Regex("'dataID',\\s'.+?'");
                        var match = rEncoded.Match(Html);
                        CheckedProxyListsFilter(match, url);
                        SuccessWebsites.Add(url);
                        return;
                    }

                    if (url.Contains("checkedproxylists.com"))
                    {
                        // Every other checkedproxylists url is handled here through its 'shortID'
                        // value.
                        rEncoded = new Regex("'shortID',\\s'.+?'");
                        var match = rEncoded.Match(Html);
                        CheckedProxyListsFilter(match);
                        SuccessWebsites.Add(url);
                        return;
                    }
                }

                if (url.Contains("cool-proxy.net"))
                {
                    // Success is recorded even when nothing matched, because CoolProxyFilter then
                    // simply writes nothing.
                    rEncoded = new Regex("Base64.decode\\(\".+?\"");
                    matches = rEncoded.Matches(Html);
                    CoolProxyFilter(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                #region Generic methods, used when all the above attempts fails

                // Can catch generic structures such as, ipnumbers inside <TD> tags like:
                // <TR>
                // 	  <TD>##.##.##.##</TD>
                // 	  <TD>####</TD>
                // 	</TR>
                rEncoded = new Regex("(\\d{1,3}\\.){3}\\d{1,3}(<(TD|td|li|LI|/TD|/td|/li|/LI)>)+?\\d{2,5}", RegexOptions.None, _timeOut);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    DefaultInlineProxies(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

// WWW-proxy-com.1d-4.com assumes the there are proxies for idcloak.com. 
// idcloak.com for their part state the proxies are invalid and should be excluded. Its propably a DDOS pledge.
                rEncoded = new Regex("(\\d{1,3}\\.){3}\\d{1,3}:\\d{1,5}", RegexOptions.None, _timeOut);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0 && !url.Contains("idcloak.com"))
                {
                    DefaultClearTextProxies(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                rEncoded = new Regex("\\d{1,5}</td><td>(\\d{1,3}\\.){3}\\d{1,3}", RegexOptions.None, _timeOut);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    ReversedInlineProxies(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                rEncoded = new Regex("\\d{1,3}\\.\\d{1,3}\\.\\d{1,3}\\.\\d{1,3}:\\[\\d{1,5}\\]",RegexOptions.None, _timeOut);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    AdvancedReversePortIp(matches);
                    SuccessWebsites.Add(url);
                    return;
                }

                // An address inside a tag, then one character (which may be a newline),
                // whitespace, a tag and the port, so a pair split across lines can still match. No
                // timeout is set on this regex.
                rEncoded = new Regex("<.+?>(\\d{1,3}\\.){3}\\d{1,3}<.+>(.|\\n)\\s*<.+?>\\d{1,5}", RegexOptions.None);
                matches = rEncoded.Matches(Html);
                if (matches.Count > 0)
                {
                    DefaultNewLineProxies(matches, url);
                    return;
                }
                // Throwing rather than returning sends the url through the catch, so it is counted
                // as failed like any parser error.
                throw new Exception("No proxies found");
                #endregion
            }
            catch (Exception)
            {
                // Drops only the lines this url added before it failed.
                Form1.SBuilder.Length = start;
                NoSuccess += 1;
                NoSuccessWebsites.Add(url);
            }
        }

        void DefaultNewLineProxies(MatchCollection ms, string url)
        {
            var list = new List<string>();
            foreach (var m in ms)
            {
                if ((!m.ToString().Contains("host")) && (!m.ToString().Contains("Host")) && (!m.ToString().Contains("HOST")))
                {
                    var rInlineTags = new Regex("<.+?>");
                    var ms1 = rInlineTags.Matches(m.ToString());
                    var tmp = m.ToString();
                    foreach (var m1 in ms1)
                    {
                        tmp = tmp.Replace(m1.ToString(), string.Empty);
                    }
                    var rSpace = new Regex("\\s+");
                    var mtmp = rSpace.Match(tmp);
                    // Replace swaps every occurrence of the first whitespace run, not only the
                    // first one. If the text has no whitespace, the empty oldValue makes
                    // String.Replace throw ArgumentException.
                    list.Add(tmp.Replace(mtmp.ToString(), ":"));
                }
            }
            if (list.Count > 0)
            {
                foreach (var s in list)
                {
                    // Only strings that still contain a dotted address are written; the rest are
                    // dropped quietly.
                    var rIp = new Regex("(\\d{1,3}\\.){3}\\d{1,3}");
                    var m = rIp.Match(s);
                    if (m.Success)
                    {
                        Proxy.Dump(s);
                    }
                }
                SuccessWebsites.Add(url);
                return;
            }
            // Reached when every match contained "host", so the caller's catch counts the url as
            // failed.
            throw new FormatException("Default newline matches did not succeed");
        }

        void DefaultInlineProxies(MatchCollection ms)
        {
            foreach (Match t in ms)
            {
                var rix = new Regex("(<.+?>)+", RegexOptions.None, _timeOut);
                var mix = rix.Match(t.ToString());
                var s = t.ToString().Replace(mix.ToString(), ":");
                Proxy.Dump(s);
            }
        }

        void DefaultClearTextProxies(MatchCollection ms)
        {
            foreach (var m in ms)
            {
                Proxy.Dump(m.ToString());
            }
        }

        void ReversedInlineProxies(MatchCollection ms)
        {
            foreach (var m in ms)
            {
                string[] spl = m.ToString().Replace("</td><td>", ":").Split(':');
                string port = spl[0];
                string ip = spl[1];
                Proxy.Dump(ip, port);
            }
        }

        void AdvancedReversePortIp(MatchCollection ms)
        {
            foreach (var m in ms)
            {
                Proxy.Dump(m.ToString().Replace("[", string.Empty).Replace("]", string.Empty));
            }
        }

        void XroxyFilter(MatchCollection ms)
        {
            foreach (var m in ms)
            {
                Proxy.Dump(m.ToString().Replace("proxy&host=", string.Empty).Replace("&port=", ":"));
            }
        }

        /// <summary>
        /// The character at index 1, right after '(', selects how the four quoted octets are
        /// rotated; the parts after splitting on commas are the selector, four octets and the port
        /// with ");" attached.
        /// </summary>
        void AnonymouseinetFilter(MatchCollection ms)
        {
            foreach (var m in ms)
            {
                var tmp = m.ToString().Split(',');
                var token = m.ToString()[1].ToString();
                var ip1 = tmp[1].Replace("'", string.Empty);
                var ip2 = tmp[2].Replace("'", string.Empty);
                var ip3 = tmp[3].Replace("'", string.Empty);
                var ip4 = tmp[4].Replace("'", string.Empty);
                var port = tmp[5].Replace(");", string.Empty);
                // Example: (2,'a','b','c','d',80); writes "d.a.b.c:80". A selector of 0 or 5 to 9
                // matches no case, so that match writes nothing.
                switch (Convert.ToInt32(token))
                {
                    case 1:
                    {
                        Proxy.Dump(ip1 + "." + ip2 + "." + ip3 + "." + ip4 + ":" + port);
                        break;
                    }
                    case 2:
                    {
                        Proxy.Dump(ip4 + "." + ip1 + "." + ip2 + "." + ip3 + ":" + port);
                        break;
                    }
                    case 3:
                    {
                        Proxy.Dump(ip3 + "." + ip4 + "." + ip1 + "." + ip2 + ":" + port);
                        break;
                    }
                    case 4:
                    {
                        Proxy.Dump(ip2 + "." + ip3 + "." + ip4 + "." + ip1 + ":" + port);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Collects every address on the page except the one found after "verdana size=2&gt;", and
        /// takes the ports from the digits after the last '&gt;' of each link match. The two lists
        /// are paired by index, so a page with fewer ports than addresses raises
        /// ArgumentOutOfRangeException, and FindProxies discards this url's output.
        /// </summary>
        void ProxyListyFilter(MatchCollection ms)
        {
            var rProxiesIps = new Regex("(\\d{1,3}\\.){3}\\d{1,3}", RegexOptions.None, _timeOut);
            var proxyIps = rProxiesIps.Matches(Html);
            var proxyCleanIps = new List<string>();
            var ports = new List<string>();
            var rProxyIp = new Regex("verdana\\ssize=2>(\\d{1,3}\\.){3}\\d{1,3}(:\\d{1,5})?", RegexOptions.IgnorePatternWhitespace);
            var proxy = rProxyIp.Match(Html);
            var s = proxy.ToString().Replace("verdana size=2>", string.Empty);
            foreach (var p in proxyIps)
            {
                if (p.ToString() != s)
                {
                    proxyCleanIps.Add(p.ToString());
                }
            }
            foreach (var m in ms)
            {
                // Remove keeps the text from the last '>' onward, and that '>' becomes ':', e.g.
                // "...List'>8080" becomes ":8080"; Dump later strips the colon.
                ports.Add(m.ToString().Remove(0, m.ToString().LastIndexOf('>')).Replace(">", ":"));
            }

            for (int i = 0; i < proxyCleanIps.Count; i++)
            {
                Proxy.Dump(proxyCleanIps[i], ports[i]);
            }
        }

        /// <summary>
        /// Addresses come from the nofollow links and ports from the port_td cells, paired by
        /// position in page order.
        /// </summary>
        void ProxyListDotcoDotuk(MatchCollection ms)
        {
            var ip = new List<string>();
            foreach (var m in ms)
            {
                ip.Add(m.ToString().Replace("rel=\"nofollow\">", string.Empty).Replace("</a>", string.Empty));
            }

            var rPorts = new Regex("class=\"port_td\">\\d{1,5}</td>", RegexOptions.None, _timeOut);
            var ps = rPorts.Matches(Html);
            var port = new List<string>();
            foreach (Match m in ps)
            {
                port.Add(m.ToString().Replace("class=\"port_td\">", string.Empty).Replace("</td>", string.Empty));
            }
            for (var i = 0; i < ip.Count; i++)
            {
                Proxy.Dump(ip[i], port[i]);
            }
        }

        /// <summary>
        /// Addresses and ports come from separate PROXY_IP and PROXY_PORT matches paired by index;
        /// the loop runs over the port count.
        /// </summary>
        void GatherProxyFilter(MatchCollection ms)
        {
            var ips = new List<string>();

            foreach (var m in ms)
            {
                ips.Add(m.ToString().Replace("PROXY_IP\":\"", string.Empty));
            }
            var rPorts = new Regex("PROXY_PORT\":\"\\d{1,5}", RegexOptions.None, _timeOut);
            var ms1 = rPorts.Matches(Html);
            var port = new List<string>();
            foreach (Match m in ms1)
            {
                port.Add(m.ToString().Replace("PROXY_PORT\":\"", string.Empty).Insert(0, ":"));
            }
            for (var i = 0; i < port.Count; i++)
            {
                Proxy.Dump(ips[i], port[i]);
            }
        }

        /// <summary>
        /// Each decode("...") argument is a comma-separated list of numbers; each number minus 1
        /// becomes one character. For example, "57,49" gives '8' (56) and '0' (48), so the port is
        /// "80".
        /// </summary>
        void AntiPalivoFilter(MatchCollection ms)
        {
            var encoded = new List<string>();
            var decoded = new List<string>();
            var ips = new List<string>();
            foreach (var m in ms)
            {
                encoded.Add(m.ToString().Replace("decode(", string.Empty).Replace("\"", string.Empty).Replace(")", string.Empty));
            }
            foreach (var s in encoded)
            {
                var tmp = s.Split(',');
                var port = string.Empty;
                for (var i = 0; i < tmp.Length; i++)
                {
                    port = port + Convert.ToChar(Convert.ToInt32(tmp[i]) - 1);
                }
                decoded.Add(port);
            }
            // Every dotted address on the page is paired by index with the decoded ports, so their
            // order and count must line up.
            var rip = new Regex("(\\d{1,3}\\.){3}\\d{1,3}");
            var m1 = rip.Matches(Html);
            foreach (var m in m1)
            {
                ips.Add(m.ToString());
            }
            for (var i = 0; i < ips.Count; i++)
            {
                Proxy.Dump(ips[i], decoded[i]);
            }
        }

        /// <summary>
        /// The page assigns digits to single-character variables and writes each port as
        /// write(":"+a+b...). The letters are replaced by their digits, e.g. with a=8 and b=0,
        /// write(":"+a+b) becomes "ab" and then "80".
        /// </summary>
        void NnTimeFilter()
        {
            var ports = new List<string>();
            var ips = new List<string>();
            var rNntime = new Regex("(\\w=\\d;){9,10}", RegexOptions.None, _timeOut);
            var mNntime = rNntime.Match(Html);
            // Split varibles ex. o=1;
            var variables = mNntime.ToString().Split(';');

            char portVar0, portVar1, portVar2, portVar3, portVar4, portVar5, portVar6, portVar7, portVar8, portVar9, digit0, digit1, digit2, digit3, digit4, digit5, digit6, digit7, digit8, digit9;
            // The match holds 9 or 10 "x=d;" assignments, so splitting on ';' leaves a trailing
            // empty entry. With nine assignments, index 9 is that empty entry, and the second
            // branch skips the tenth variable.
            switch (variables[9] != string.Empty && variables[9] != null)
            {
                // 10 variables - it might not occur!
                case true:
                {
                    // Each entry has the form "x=d", so [0] is the variable character and [2] its
                    // digit.
                    portVar0 = variables[0][0];
                    digit0 = variables[0][2];
                    portVar1 = variables[1][0];
                    digit1 = variables[1][2];
                    portVar2 = variables[2][0];
                    digit2 = variables[2][2];
                    portVar3 = variables[3][0];
                    digit3 = variables[3][2];
                    portVar4 = variables[4][0];
                    digit4 = variables[4][2];
                    portVar5 = variables[5][0];
                    digit5 = variables[5][2];
                    portVar6 = variables[6][0];
                    digit6 = variables[6][2];
                    portVar7 = variables[7][0];
                    digit7 = variables[7][2];
                    portVar8 = variables[8][0];
                    digit8 = variables[8][2];
                    portVar9 = variables[9][0];
                    digit9 = variables[9][2];

                    var rWord = new Regex("write\\(((\":\")?\\+\\w){1,5}\\)", RegexOptions.None, _timeOut);
                    var match = rWord.Matches(Html);
                    foreach (var m in match)
                    {
                        // Removing the write(":" prefix, the ')' and every '+' leaves only the
                        // variable characters, e.g. "ab".
                        var pre_port = m.ToString().Replace("write(\":\"", string.Empty).Replace(")", string.Empty).Replace("+", string.Empty);
                        var port = pre_port.Replace(portVar9.ToString(), digit9.ToString()).Replace(portVar8.ToString(), digit8.ToString()).Replace(portVar7.ToString(), digit7.ToString()).Replace(portVar6.ToString(), digit6.ToString()).Replace(portVar5.ToString(), digit5.ToString()).Replace(portVar4.ToString(), digit4.ToString()).Replace(portVar3.ToString(), digit3.ToString()).Replace(portVar2.ToString(), digit2.ToString()).Replace(portVar1.ToString(), digit1.ToString()).Replace(portVar0.ToString(), digit0.ToString());
                        ports.Add(port);
                    }
                    break;
                }
                // The guard checks that index 9 is the empty trailing entry, meaning exactly nine
                // assignments were matched.
                case false when (variables[8] != null && variables[9] == ""):
                {
                    portVar0 = variables[0][0];
                    digit0 = variables[0][2];
                    portVar1 = variables[1][0];
                    digit1 = variables[1][2];
                    portVar2 = variables[2][0];
                    digit2 = variables[2][2];
                    portVar3 = variables[3][0];
                    digit3 = variables[3][2];
                    portVar4 = variables[4][0];
                    digit4 = variables[4][2];
                    portVar5 = variables[5][0];
                    digit5 = variables[5][2];
                    portVar6 = variables[6][0];
                    digit6 = variables[6][2];
                    portVar7 = variables[7][0];
                    digit7 = variables[7][2];
                    portVar8 = variables[8][0];
                    digit8 = variables[8][2];
                    var rWord = new Regex("write\\(((\":\")?\\+\\w){1,5}\\)", RegexOptions.None, _timeOut);
                    var match = rWord.Matches(Html);
                    foreach (var m in match)
                    {
                        var pre_port = m.ToString().Replace("write(\":\"", string.Empty).Replace(")", string.Empty).Replace("+", string.Empty);
                        var port = pre_port.Replace(portVar8.ToString(), digit8.ToString()).Replace(portVar7.ToString(), digit7.ToString()).Replace(portVar6.ToString(), digit6.ToString()).Replace(portVar5.ToString(), digit5.ToString()).Replace(portVar4.ToString(), digit4.ToString()).Replace(portVar3.ToString(), digit3.ToString()).Replace(portVar2.ToString(), digit2.ToString()).Replace(portVar1.ToString(), digit1.ToString()).Replace(portVar0.ToString(), digit0.ToString());
                        ports.Add(port);
                    }
                    break;
                }
            }
            // With no write(...) calls on the page, the method writes nothing, and FindProxies
            // still records the url as a success.
            if (ports.Count < 1)
            {
                return;
            }

            var rIp = new Regex("<td>(\\d{1,3}\\.){3}\\d{1,3}<", RegexOptions.None, _timeOut);
            var ip = rIp.Matches(Html);
            foreach (var m in ip)
            {
                ips.Add(m.ToString().Replace("<td>", string.Empty).Replace("<", string.Empty));
            }

            // Addresses and ports are paired by position, so the page must list them in the same
            // order and ports must have at least as many entries as there are addresses.
            for (var i = 0; i < ips.Count; i++)
            {
                Proxy.Dump(ips[i], ports[i]);
            }
        }

        /// <summary>
        /// Each "&gt;NN-NN-...&lt;" cell is split on '-', and each number minus 17 becomes one
        /// character, e.g. "&gt;66-67&lt;" gives 49 → '1' and 50 → '2', so the port is "12".
        /// </summary>
        void UltraProxiesDecoder(MatchCollection ms)
        {
            var ip = new List<string>();
            var ports = new List<string>();
            foreach (var m in ms)
            {
                var num = m.ToString().Replace(">", string.Empty).Replace("<", string.Empty).Split('-');
                var port = string.Empty;
                for (var i = 0; i < num.Length; i++)
                {
                    port = port + Convert.ToChar(Convert.ToInt32(num[i]) - 17);
                }
                ports.Add(port);
            }
            // Addresses are matched together with their trailing colon and paired by index with
            // the decoded ports; the loop runs over the port count.
            var rIps = new Regex("(\\d{1,3}\\.){3}\\d{1,3}:", RegexOptions.None, _timeOut);
            var m1 = rIps.Matches(Html);
            if (ports.Count <= 0)
            {
                return;
            }
            foreach (var m in m1)
            {
                ip.Add(m.ToString());
            }
            for (var i = 0; i < ports.Count; i++)
            {
                Proxy.Dump(ip[i], ports[i]);
            }
        }

        /// <summary>
        /// The matched script is a list of "name=value" assignments. The first ten values must be
        /// plain integers and form primalNumbers. Every name goes into d, and a value containing
        /// '^' is cut to its first two characters.
        /// </summary>
        void SpysRuFilter(Match match)
        {
            var ports = new List<string>();
            var ips = new List<string>();
            var primalNumbers = new List<int>();
            var prefixed2Primal = new List<string>();
            var d = new Dictionary<string, string>();
            var javascriptSource = match.ToString().Replace("javascript\">", string.Empty).Replace("<", string.Empty).Replace(" ", string.Empty);
            var rawSource = javascriptSource.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            for (var l = 0; l < rawSource.Length; l++)
            {
                var element = rawSource[l].Split('=');
                if (l < 10)
                {
                    primalNumbers.Add(Convert.ToInt32(element[1]));
                    prefixed2Primal.Add(element[0]);
                }
                if (l < rawSource.Length)
                {
                    if (element[1].Contains('^'))
                    {
                        // Dictionary.Add throws ArgumentException on a repeated name, which fails
                        // the url in FindProxies.
                        d.Add(element[0], element[1].Substring(0, 2));
                        continue;
                    }
                    d.Add(element[0], element[1]);
                }
            }
            // Each port expression is a chain like (x^y)+(z^w). Every term looks up both names in
            // d and XORs the two resolved numbers, and the results are appended as decimal text.
            var rPorts = new Regex("(\\+?\\(\\w+\\^\\w+\\))+");
            var ms = rPorts.Matches(Html);
            foreach (var m in ms)
            {
                var terms = m.ToString().Replace("(", string.Empty).Replace(")", string.Empty).Split(new[] { '+' }, StringSplitOptions.RemoveEmptyEntries);
                var port = string.Empty;
                foreach (var j in terms)
                {
                    var operands = j.Split('^');
                    if (d.ContainsKey(operands[0]) && d.ContainsKey(operands[1]))
                    {
                        var key1 = d[operands[0]];
                        var key2 = d[operands[1]];
                        int a;
                        if (key1.Contains('^'))
                        {
                            // A value such as "3^" resolves to 3 ^ primalNumbers[3], so the number
                            // before '^' must be an index from 0 to 9.
                            var m1 = Convert.ToInt32(key1.Replace("^", string.Empty));
                            a = m1 ^ primalNumbers[m1];
                        }
                        else
                        {
                            a = Convert.ToInt32(key1);
                        }
                        int b;
                        if (key2.Contains('^'))
                        {
                            var q1 = Convert.ToInt32(key2.Replace("^", string.Empty));
                            b = q1 ^ primalNumbers[q1];
                        }
                        else
                        {
                            b = Convert.ToInt32(key2);
                        }
                        // Example: a=5 and b=1 give 4, appended as "4". Terms whose names are
                        // missing from d are skipped without adding anything.
                        var ch = a ^ b;
                        port += ch.ToString();
                    }
                }
                ports.Add(port);
            }
            // Addresses follow the "spy14>" marker and are paired by index with the ports built
            // above.
            var rIp = new Regex("spy14>(\\d{1,3}\\.?){4}");
            var ip = rIp.Matches(Html);
            foreach (var m in ip)
            {
                ips.Add(m.ToString().Replace("spy14>", string.Empty));
            }
            for (var j = 0; j < ips.Count; j++)
            {
                Proxy.Dump(ips[j], ports[j]);
            }
        }

        void ProxyNovaFilter(MatchCollection ms)
        {
            var ips = new List<string>();
            var ports = new List<string>();
            foreach (var result in ms)
            {
                // The argument of decode("...") is a digit string in which some digits have been
                // replaced by letters.
                var encodedIp = result.ToString().Replace("decode(", string.Empty).Replace("\"", string.Empty);
                // http://www.proxynova.com/proxy-server-list/ decodes the ip addresses for each proxy, thus replacing letters.
                var replacementsArray = "qrtpmbvcag".ToCharArray();
                // The character at position j in the array is replaced by the digit j everywhere
                // it appears in the encoded string.
                for (var j = 0; j < replacementsArray.Length; j++)
                {
                    var r = new Regex(replacementsArray[j].ToString());
                    var m = r.Matches(encodedIp);
                    foreach (var m2 in m)
                    {
                        encodedIp = encodedIp.Replace(m2.ToString(), j.ToString());
                    }
                }
                var binaryIp = Convert.ToUInt32(encodedIp);
                string[] sBinaryIp = { (binaryIp >> 24) + ".", ((binaryIp >> 16) & 0xFF) + ".", ((binaryIp >> 8) & 0xFF) + ".", "" + (binaryIp & 0xFF) };
                ips.Add(string.Format("{0}{1}{2}{3}", sBinaryIp[0], sBinaryIp[1], sBinaryIp[2], sBinaryIp[3]));
            }
            // Get ports...
            var rPorts = new Regex("\\d{2,5}(</a>)?\\s+</span>");
            var rPorts2 = new Regex("\\d{2,}");
            var mPorts = rPorts.Matches(Html);
            foreach (Match m in mPorts)
            {
                var m2 = rPorts2.Match(m.ToString());
                ports.Add(m2.ToString());
            }
            for (var i = 0; i < ports.Count; i++)
            {
                Proxy.Dump(ips[i], ports[i]);
            }
        }

        /// <summary>
        /// Without a match, the already loaded "load_" page is parsed directly. With a match, the
        /// dataID path is downloaded first, which replaces Html.
        /// </summary>
        void FreeProxyListsFilter(Match m = null)
        {
            if (m == null)
            {
                var input = HtmlDecoder(Html);
                var rProxies = new Regex("<td>(\\d{1,3}\\.?){4}</td><td>\\d{1,5}", RegexOptions.None, _timeOut);
                var ms = rProxies.Matches(input);
                if (ms.Count > 0)
                {
                    foreach (var m2 in ms)
                    {
                        Proxy.Dump(m2.ToString().Replace("<td>", string.Empty).Replace("</td>", ":"));
                    }
                }
            }
            else
            {
                var url2Decode = m.ToString().Replace("'dataID', ", string.Empty).Replace("'", string.Empty);
                if (!GetHtml("http://www.freeproxylists.com" + url2Decode))
                {
                    // The exception reaches FindProxies' catch, which drops this url's output and
                    // counts it as failed.
                    throw new Exception("No sourcecode for: " + "http://www.freeproxylists.com/" + url2Decode);
                }
                var input = HtmlDecoder(Html);
                var rProxies = new Regex("<td>(\\d{1,3}\\.?){4}</td><td>\\d{1,5}", RegexOptions.None, _timeOut);
                var ms = rProxies.Matches(input);
                foreach (var m2 in ms)
                {
                    Proxy.Dump(m2.ToString().Replace("<td>", string.Empty).Replace("</td>", ":"));
                }
            }
        }

        /// <summary>
        /// An unsuccessful Match has an empty value, so this check also rejects a failed match. A
        /// non-empty url selects the dataID sub-page and its tabular layout; otherwise the shortID
        /// sub-page and plain ip:port text are used.
        /// </summary>
        void CheckedProxyListsFilter(Match m, string url = null)
        {
            if (string.IsNullOrEmpty(m.ToString()))
            {
                throw new Exception("CheckedProxyListsFilter match is empty");
            }
            if (!string.IsNullOrEmpty(url))
            {
                // The value is stripped of the prefix and all quotes and then trimmed, leaving the
                // sub-page path that is appended to the site root.
                var d = m.ToString().Replace("dataID', ", string.Empty).Replace("'", string.Empty).Trim();
                // The download replaces Html. If it fails, nothing is written, but the caller
                // still records the url as a success.
                if (GetHtml(string.Format("{0}/{1}", "http://www.checkedproxylists.com/", d)))
                {
                    var html = HtmlDecoder(Html);
                    var rProxies = new Regex("(\\d{1,3}\\.?){4}<.+?>\\d{1,5}");
                    var ms = rProxies.Matches(html);
                    foreach (Match m2 in ms)
                    {
                        // The first tag-like span in each match is replaced by ':' to separate the
                        // address from the port.
                        rProxies = new Regex("<.+?>");
                        var m3 = rProxies.Match(m2.ToString());
                        Proxy.Dump(m2.ToString().Replace(m3.ToString(), ":"));
                    }
                }
            }
            else
            {
                var d = m.ToString().Replace("'shortID', ", string.Empty).Replace("'", string.Empty);
                if (GetHtml(string.Format("{0}/{1}", "http://www.checkedproxylists.com/", d)))
                {
                    var html = HtmlDecoder(Html);
                    var rProxies = new Regex("(\\d{1,3}\\.?){4}:\\d{1,5}");
                    var ms = rProxies.Matches(html);
                    foreach (var m2 in ms)
                    {
                        Proxy.Dump(m2.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// FindProxies has already swapped valid Base64.decode payloads in Html for their decoded
        /// text, so the strings taken here are what that rewrite left in place. They are paired by
        /// index with the port cells.
        /// </summary>
        void CoolProxyFilter(MatchCollection ms)
        {
            var payloads = new List<string>();
            foreach (var m in ms)
            {
                payloads.Add(m.ToString().Replace("Base64.decode(", string.Empty).Replace("\"", string.Empty));
            }
            var rPort = new Regex("<td>\\d{1,5}</td>");
            var ports = new List<string>();
            var mp = rPort.Matches(Html);
            foreach (var m in mp)
            {
                // "<td>8080</td>" loses its '/' to become "<td>8080<td>", and removing "<td>"
                // leaves "8080".
                ports.Add(m.ToString().Replace("/", string.Empty).Replace("<td>", string.Empty));
            }
            for (var i = 0; i < payloads.Count; i++)
            {
                Proxy.Dump(payloads[i], ports[i]);
            }
        }
    }
}
