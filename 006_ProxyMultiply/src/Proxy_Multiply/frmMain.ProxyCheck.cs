/*
 * Runs the proxy-testing worker loop for the main form. Each worker takes proxies from
 * ListProxies.ProxiesToTest until it is empty. It can geolocate each proxy and filter it by
 * country or US state, then probe it over HTTP (plain or anonymity test, optional custom URL
 * check, optional Google check) and over SOCKS4 and SOCKS5. Every proxy is then either removed or
 * has its type, status, speed and check time stored. Several threads run CheckProxy together and
 * share _numberOfTestingThreads, and the thread that brings it to zero sets _doneTestingProxies.
 * In debugging mode, results are also pulled from and pushed to a remote list through
 * SynchronizeWithServer, SendDataToWebServer and RemoveProxyFromWebServer.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Proxy_Multiply.Properties;
using System.Management;
using System.Runtime.Serialization.Json;

namespace Proxy_Multiply
{
    public partial class frmMain : Form
    {
        /// <summary>
        /// Body of one testing thread. It loops until TryTake finds nothing left, so no proxy is
        /// tested by two threads. Each thread decrements _numberOfTestingThreads once on the way
        /// out, either after the loop or in the outer catch. The zero reached by that counter marks
        /// the end of all workers only if it started at the number of running workers.
        /// </summary>
        private void CheckProxy()
        {
            try
            {
                Proxy proxy = null;
                // TryTake removes one queued proxy per pass and returns false once nothing is
                // left, which ends the loop.
                while (ListProxies.ProxiesToTest.TryTake(out proxy))
                {
                    // This per-proxy catch swallows any error, so one bad proxy cannot stop the
                    // thread; that proxy simply keeps its previous stored data.
                    try
                    {
                        // A proxy that was removed from the main list after it was queued is
                        // dropped without testing.
                        if (!ListProxies.Proxies.Contains(proxy))
                            continue;
                        // While aborting, threads leave as long as more than two are counted. Once
                        // the count is two or fewer, the remaining threads stay and drain the
                        // queue by taking items without doing any network work.
                        if (_AbortTesting && Interlocked.Read(ref _numberOfTestingThreads) > 2)
                            break;
                        if (_AbortTesting)
                            continue; //a lot of threads are suspended, let them just do nothing, exit, and allow this thread to end


                        #region IgnoreRetest

                        // Example: with IgnoreRetestDelay 30, a proxy last checked 12 minutes ago
                        // gives 12 <= 30 and is skipped untouched, while one checked 45 minutes
                        // ago is retested. TotalMinutes is fractional, so 30.5 minutes already
                        // falls outside the window.
                        if (Settings.Default.IgnoreRetest && DateTime.Now.Subtract(proxy.LastChecked).TotalMinutes <=
                            Settings.Default.IgnoreRetestDelay)
                        {
                            continue;
                        }

                        #endregion

                        // Collects the country and US-state filter decisions; the proxy is removed
                        // only after both filters have run.
                        bool filteredOut = false;

                        if (Settings.Default.EnableCountryFilter)
                        {
                            // Lookup and filtering run only when one of the two country lists in
                            // settings has entries, so with both empty nothing is filtered by
                            // country even with the filter enabled.
                            if (Settings.Default.CountryBlacklist.Count > 0 ||
                                Settings.Default.CountryWhitelist.Count > 0)
                            {
                                // Geolocation is done only while Country is empty, so a proxy that
                                // already has a country keeps it. Split(':')[0] takes the host
                                // part of either "host:port" or "host:port:user:pass".
                                if (String.IsNullOrEmpty(proxy.Country))
                                    if (!_UseCityGeoLocation)
                                    {
                                        try
                                        {
                                            // The country-only lookup gives just a name; Region
                                            // and City are left as they were.
                                            Country c =
                                                CountryLookup.getCountry(proxy.Address.Split(':')[0]);
                                            string country = c.getName();
                                            // A null name becomes an empty string, so Country
                                            // stays empty and the lookup block further down may
                                            // try again.
                                            proxy.Country = (country == null ? String.Empty : country);
                                        }
                                        catch
                                        {
                                            // Any lookup failure records "Unknown", which the
                                            // filters then compare like any other country name.
                                            proxy.Country = "Unknown";
                                        }
                                    }
                                    else //GeoIP City detection
                                    {
                                        try
                                        {
                                            // The city lookup fills Country, Region and City in
                                            // one call, turning each null part into an empty
                                            // string.
                                            Location l = CountryLookup.getLocation(proxy.Address.Split(':')[0]);
                                            string country = l.countryName == null ? String.Empty : l.countryName;
                                            string region = l.regionName == null ? String.Empty : l.regionName;
                                            string city = l.city == null ? String.Empty : l.city;
                                            proxy.Country = country;
                                            proxy.Region = region;
                                            proxy.City = city;
                                        }
                                        catch
                                        {
                                            // On failure only Country is set; Region and City keep
                                            // their earlier values.
                                            proxy.Country = "Unknown";
                                        }
                                    }

                                // Blacklist mode removes listed countries. Whitelist mode removes
                                // every country not listed, so "Unknown" or an empty name is
                                // removed unless the whitelist contains it.
                                if (Settings.Default.FilterCountriesByBlacklist)
                                {
                                    if (ListProxies.BlacklistCountries.Contains(proxy.Country)) filteredOut = true;
                                }
                                else
                                {
                                    if (!ListProxies.WhitelistCountries.Contains(proxy.Country)) filteredOut = true;
                                }
                            }
                        }


                        // Runs when Country is still empty and CheckCountry or CheckCityAndRegion
                        // is set, for example when the country filter is off or a lookup returned
                        // an empty name. Unlike the filter block, it also records the country
                        // code, but only in debugging mode.
                        if (String.IsNullOrEmpty(proxy.Country))
                            if (Settings.Default.CheckCountry || Settings.Default.CheckCityAndRegion)
                            {
                                if (!_UseCityGeoLocation)
                                {
                                    try
                                    {
                                        Country c = CountryLookup.getCountry(proxy.Address.Split(':')[0]);
                                        string country = c.getName();
                                        proxy.Country = (country == null ? String.Empty : country);
                                        if (_Debugging)
                                        {
                                            // In this file the code is used only by
                                            // SendDataToWebServer, which also runs only in
                                            // debugging mode.
                                            string country_code = c.getCode();
                                            proxy.Country_Code = (country_code == null ? String.Empty : country_code);
                                        }
                                    }
                                    catch
                                    {
                                        proxy.Country = "Unknown";
                                    }
                                }
                                else //GeoIP City detection
                                {
                                    try
                                    {
                                        Location l = CountryLookup.getLocation(proxy.Address.Split(':')[0]);
                                        string country = l.countryName == null ? String.Empty : l.countryName;
                                        string region = l.regionName == null ? String.Empty : l.regionName;
                                        string city = l.city == null ? String.Empty : l.city;
                                        string countryCode = l.countryCode == null ? String.Empty : l.countryCode;

                                        proxy.Country = country;
                                        proxy.Region = region;
                                        proxy.City = city;

                                        if (_Debugging)
                                        {
                                            proxy.Country_Code = countryCode;
                                        }
                                    }
                                    catch
                                    {
                                        proxy.Country = "Unknown";
                                    }
                                }
                            }

                        // Only the city lookup sets Region in this method, and an empty Region
                        // counts as a failed match. For example, with the list holding "Texas", a
                        // proxy with Region "Texas" passes, while one with "Ohio" or an empty
                        // Region is removed.
                        if (Settings.Default.UsStatesFilter && ListProxies.UsaFilterStates.Count > 0)
                        {
                            if (String.IsNullOrEmpty(proxy.Region))
                            {
                                filteredOut = true;
                            }
                            else if (!ListProxies.UsaFilterStates.Contains(proxy.Region))
                            {
                                filteredOut = true;
                            }
                        }


                        // Filtered proxies leave the list before any network test, so they cost no
                        // connection time and are not added to the dead-proxy records.
                        if (filteredOut)
                        {
                            ListProxies.RemoveProxy(proxy.Address);
                            continue;
                        }

                        // Gathers the status text fragments of each test. That text is later
                        // searched for keywords to decide auto-deletion, so the wording of each
                        // fragment matters.
                        StringBuilder s = new StringBuilder();
                        bool httpworks = false;
                        // Stays 0 unless an HTTP test succeeds, in which case it holds that test's
                        // elapsed milliseconds.
                        int proxySpeed = 0;
                        // Freshly constructed results stand in for a SOCKS test that is disabled
                        // or throws, so later checks read their initial state.
                        SOCKS_Response socks4 = new SOCKS_Response();
                        SOCKS_Response socks5 = new SOCKS_Response();

                        // Resets the recorded types so values from an earlier check do not carry
                        // over when a test now fails.
                        if (_Debugging)
                        {
                            proxy.HTTP_Type = enHTTPType.None;
                            proxy.SOCKS_Type = enSOCKSType.None;
                        }


                        #region HTTP

                        // Everything up to the end of the Google check sits inside this block, so
                        // with HTTP testing off httpworks stays false and only SOCKS decides the
                        // type.
                        if (Settings.Default.HTTP_TestFor)
                        {
                            // Without the anonymity option, one GET to HTTP_CheckUrl1 through the
                            // proxy decides whether HTTP works. With it, HTTP_CheckUrl4 is fetched
                            // and its reply is used to grade anonymity.
                            if (!Settings.Default.HTTP_CheckAnon)
                            {
                                string testUrl = Resources.HTTP_CheckUrl1;
                                try
                                {
                                    HttpWebRequest testReq = (HttpWebRequest) WebRequest.Create(testUrl);
                                    // The address is split on ':' each time; part 0 is the host
                                    // and part 1 the port, parsed with the invariant culture. A
                                    // missing or non-numeric port throws, the empty catch swallows
                                    // it, and httpworks stays false.
                                    testReq.Proxy = new WebProxy(proxy.Address.Split(':')[0],
                                        int.Parse(proxy.Address.Split(':')[1],
                                            CultureInfo.InvariantCulture));
                                    testReq.Method = "GET";
                                    // HTTP_Timeout is in seconds; for example 10 becomes 10000 ms,
                                    // used both as the request timeout and as the wait limit
                                    // below.
                                    testReq.Timeout = Settings.Default.HTTP_Timeout*1000;
                                    // Turns off the "100-continue" handshake, and asks for gzip
                                    // and deflate, which are decoded automatically.
                                    testReq.ServicePoint.Expect100Continue = false;
                                    testReq.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
                                    testReq.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");

                                    // Four parts mean "host:port:user:password", and the last two
                                    // become the proxy credentials.
                                    if (proxy.Address.Split(':').Length == 4)
                                        testReq.Proxy.Credentials = new NetworkCredential(proxy.Address.Split(':')[2],
                                            proxy.Address.Split(':')[3]);

                                    // RequestState carries the request, the reply text and the
                                    // ProxyIsGood flag between this thread and the callback, and
                                    // is disposed when the test ends.
                                    using (RequestState rs = new RequestState())
                                    {
                                        rs.request = testReq;
                                        DateTime start = DateTime.Now;

                                        // The request runs asynchronously while this thread blocks
                                        // on doneRequesting. HttpWebRequest.Timeout does not apply
                                        // to BeginGetResponse, so the wait with the same limit,
                                        // followed by Abort, is what bounds the test.
                                        testReq.BeginGetResponse(RespCallbackWithData, rs);
                                        if (!rs.doneRequesting.WaitOne(Settings.Default.HTTP_Timeout*1000))
                                        {
                                            if (rs.request != null)
                                                rs.request.Abort();
                                        }

                                        // The measured span covers the whole request including the
                                        // wait, so a proxy answering after about 850 ms gets a
                                        // speed of about 850.
                                        DateTime end = DateTime.Now;

                                        if (rs.ProxyIsGood)
                                        {
                                            string str = rs.s_Response;
                                            // Cleared here so that only a reply containing the
                                            // marker turns it on.
                                            httpworks = false;
                                            // The reply must contain a fixed marker text decoded
                                            // from the embedded Base64 literal; a reply that
                                            // arrives but lacks it does not count.
                                            if (str.Contains(Encoding.ASCII.GetString(Convert.FromBase64String("bem1Ij56UHJveHkgTXVsdGlwbHkhVW5kZXJyYXRlZF9Qcm94eV9Tb2Z0d2FyZTo8?="))))
                                            {
                                                httpworks = true;
                                                proxySpeed = (int)((end - start).TotalMilliseconds);
                                                // This fragment contains none of the deletion
                                                // keywords, so a plain working HTTP proxy is not
                                                // removed by the status check later.
                                                s.Append("HTTP: OK! ");
                                            }
                                        }
                                    }
                                }
                                catch
                                {
                                }
                            }
                            else
                            {
                                // Errors in this branch land in its catch, which records the proxy
                                // as of unknown anonymity.
                                try
                                {
                                    string testUrl = Resources.HTTP_CheckUrl4;
                                    HttpWebRequest testReq = (HttpWebRequest) WebRequest.Create(testUrl);

                                    testReq.Proxy = new WebProxy(proxy.Address.Split(':')[0],
                                        int.Parse(proxy.Address.Split(':')[1],
                                            CultureInfo.InvariantCulture));
                                    testReq.Method = "GET";
                                    testReq.Timeout = Settings.Default.HTTP_Timeout*1000;
                                    testReq.ServicePoint.Expect100Continue = false;
                                    testReq.AutomaticDecompression = DecompressionMethods.GZip |
                                                                     DecompressionMethods.Deflate;
                                    testReq.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");

                                    if (proxy.Address.Split(':').Length == 4)
                                        testReq.Proxy.Credentials = new NetworkCredential(proxy.Address.Split(':')[2],
                                            proxy.Address.Split(':')[3]);

                                    using (RequestState rs = new RequestState())
                                    {
                                        rs.request = testReq;
                                        DateTime start = DateTime.Now;

                                        testReq.BeginGetResponse(RespCallbackWithData, rs);
                                        if (!rs.doneRequesting.WaitOne(Settings.Default.HTTP_Timeout*1000))
                                        {
                                            if (rs.request != null)
                                                rs.request.Abort();
                                        }

                                        DateTime end = DateTime.Now;


                                        if (rs.ProxyIsGood)
                                        {
                                            string str = rs.s_Response;
                                            // Keeps only the text between "<pre>" and "</pre>"; 5
                                            // is the length of "<pre>". If "</pre>" is missing,
                                            // IndexOf returns -1, Substring throws, and the catch
                                            // below records unknown anonymity.
                                            str = str.Substring(str.IndexOf("<pre>") + 5);
                                            str = str.Substring(0, str.IndexOf("</pre>"));
                                            httpworks = false;
                                            if (str.Contains(Encoding.ASCII.GetString(Convert.FromBase64String("VEVTVDogUFJPWFkgTVVMVElQTFkhIFVOREVSUkFURURfUFJPWFlfU09GVFdBUkU="))))
                                            {
                                                httpworks = true;
                                                proxySpeed = (int) ((end - start).TotalMilliseconds);
                                                // Finding our own address in the echoed data means
                                                // the proxy passed it on. This test comes first, so
                                                // a reply with both our address and a forwarding
                                                // header is graded transparent. An empty MyIpAddress
                                                // skips this grade entirely.
                                                if (!String.IsNullOrEmpty(MyIpAddress) && str.Contains(MyIpAddress))
                                                {
                                                    s.Append("HTTP: transparent proxy ");

                                                    if (_Debugging)
                                                        proxy.HTTP_Type = enHTTPType.Transparent;

                                                    // Clearing httpworks keeps HTTP out of the type and
                                                    // skips the URL and Google checks; the "trans" in
                                                    // the status text also makes the deletion check
                                                    // remove the proxy.
                                                    if (Settings.Default.HTTP_AutoDeleteTrans)
                                                        httpworks = false;
                                                }
                                                else if (str.Contains("HTTP_X_FORWARDED_FOR") ||
                                                         str.Contains("HTTP_FORWARDED") ||
                                                         str.Contains("HTTP_CLIENT_IP") || str.Contains("HTTP_VIA") ||
                                                         str.Contains("HTTP_XROXY_CONNECTION") ||
                                                         str.Contains("HTTP_PROXY_CONNECTION"))
                                                {
                                                    // Reached when one of the listed proxy headers
                                                    // appears without our address. The word "anonymous"
                                                    // in this fragment is what the later "anon" deletion
                                                    // rule matches.
                                                    s.Append("HTTP: anonymous proxy ");

                                                    if (_Debugging)
                                                        proxy.HTTP_Type = enHTTPType.Anonymous;

                                                    if (Settings.Default.HTTP_AutoDeleteAnon)
                                                        httpworks = false;
                                                }
                                                else if (str.Contains("REMOTE_ADDR")) //highly anon
                                                {
                                                    // REMOTE_ADDR with no forwarding header and without
                                                    // our address is graded elite. The word "elite"
                                                    // exempts it from the anonymous deletion rule, even
                                                    // though the fragment also contains "anonymous".
                                                    s.Append("HTTP: high anonymous elite proxy ");

                                                    if (_Debugging)
                                                        proxy.HTTP_Type = enHTTPType.Elite;
                                                }
                                                else
                                                {
                                                    // A reply with none of the known names cannot be
                                                    // graded, so it is not counted as a working HTTP
                                                    // proxy.
                                                    s.Append("HTTP: unknown anonymity ");
                                                    httpworks = false;

                                                    if (_Debugging)
                                                        proxy.HTTP_Type = enHTTPType.Unknown;
                                                }
                                            }
                                        }
                                    }
                                }
                                catch
                                {
                                    // Also reached on a malformed address or a reply without
                                    // "</pre>".
                                    s.Append("HTTP: unknown anonymity ");
                                    httpworks = false;

                                    if (_Debugging)
                                        proxy.HTTP_Type = enHTTPType.Unknown;
                                }
                            }


                            #endregion

                            // Abort checks between stages skip the rest of the loop body, so the
                            // proxy's stored fields are left untouched.
                            if (_AbortTesting)
                                continue;

                            #region HTTP_CheckAgainstUrl

                            // Marks a proxy that failed the custom URL check, so the Google check
                            // is skipped for it.
                            bool badhttp = false;
                            if (httpworks)
                            {
                                // Fetches the trimmed configured URL through the proxy. The proxy
                                // fails unless the reply contains HTTP_CheckAgainstUrl_Content.
                                if (Settings.Default.HTTP_CheckAgainstUrl)
                                {
                                    try
                                    {
                                        string testUrl = Settings.Default.HTTP_CheckAgainstUrl_Url.Trim();
                                        HttpWebRequest testReq = (HttpWebRequest) WebRequest.Create(testUrl);
                                        testReq.Proxy = new WebProxy(proxy.Address.Split(':')[0],
                                            int.Parse(proxy.Address.Split(':')[1],
                                                CultureInfo.InvariantCulture));
                                        testReq.Method = "GET";
                                        testReq.Timeout = Settings.Default.HTTP_Timeout*1000;

                                        #region Set User-Agent

                                        // A random User-Agent is sent on this request and on the
                                        // Google request, but not on the first HTTP test.
                                        testReq.UserAgent = GetRandomUserAgent();

                                        #endregion

                                        testReq.ServicePoint.Expect100Continue = false;
                                        testReq.AutomaticDecompression = DecompressionMethods.GZip |
                                                                         DecompressionMethods.Deflate;
                                        testReq.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");


                                        if (proxy.Address.Split(':').Length == 4)
                                            testReq.Proxy.Credentials =
                                                new NetworkCredential(proxy.Address.Split(':')[2],
                                                    proxy.Address.Split(':')[3]);

                                        using (RequestState rs = new RequestState())
                                        {
                                            rs.request = testReq;


                                            testReq.BeginGetResponse(RespCallbackWithData, rs);
                                            // No time is measured here, so this check does not
                                            // change the speed.
                                            if (!rs.doneRequesting.WaitOne(Settings.Default.HTTP_Timeout*1000))
                                            {
                                                if (rs.request != null)
                                                    rs.request.Abort();
                                            }


                                            if (rs.ProxyIsGood)
                                            {
                                                string str = rs.s_Response;
                                                if (!str.Contains(Settings.Default.HTTP_CheckAgainstUrl_Content))
                                                {
                                                    // The status text appended earlier stays as it was,
                                                    // but clearing httpworks leaves HTTP out of the
                                                    // type.
                                                    badhttp = true;
                                                    httpworks = false;
                                                }
                                            }
                                            else
                                            {
                                                // A timeout, abort or failed callback fails the
                                                // proxy just as missing content does.
                                                badhttp = true;
                                                httpworks = false;
                                            }
                                        }
                                    }
                                    catch
                                    {
                                        badhttp = true;
                                        httpworks = false;
                                    }
                                }
                            }

                            #endregion

                            if (_AbortTesting)
                                continue;

                            #region HTTP_CheckGoogle

                            // Google is tried only for proxies that passed every earlier HTTP
                            // step.
                            if (!badhttp)
                            {
                                if (httpworks)
                                {
                                    if (Settings.Default.HTTP_CheckGoogle)
                                    {
                                        try
                                        {
                                            // Requests a fixed Google search URL;
                                            // RespCallbackWikipedia, not the data callback,
                                            // decides ProxyIsGood for this reply.
                                            HttpWebRequest testReq =
                                                (HttpWebRequest) WebRequest.Create(
                                                    "http://www.google.com/search?sourceid=chrome&ie=UTF-8&q=wikipedia");
                                            testReq.Proxy = new WebProxy(proxy.Address.Split(':')[0],
                                                int.Parse(proxy.Address.Split(':')[1],
                                                    CultureInfo.InvariantCulture));
                                            testReq.Method = "GET";
                                            testReq.Timeout = Settings.Default.HTTP_Timeout*1000;
                                            testReq.UserAgent = GetRandomUserAgent();
                                            testReq.ServicePoint.Expect100Continue = false;
                                            testReq.AutomaticDecompression = DecompressionMethods.GZip |
                                                                             DecompressionMethods.Deflate;
                                            testReq.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");

                                            if (proxy.Address.Split(':').Length == 4)
                                                testReq.Proxy.Credentials =
                                                    new NetworkCredential(proxy.Address.Split(':')[2],
                                                        proxy.Address.Split(':')[3]);

                                            using (RequestState rs = new RequestState())
                                            {
                                                rs.request = testReq;

                                                testReq.BeginGetResponse(RespCallbackWikipedia, rs);
                                                if (!rs.doneRequesting.WaitOne(Settings.Default.HTTP_Timeout*1000))
                                                {
                                                    if (rs.request != null)
                                                        rs.request.Abort();
                                                }


                                                if (rs.ProxyIsGood)
                                                {
                                                    // This method only ever sets the flag to true, never
                                                    // back to false.
                                                    proxy.Google_Verified = true;

                                                    // Drops a trailing space so the fragment joins
                                                    // cleanly; s cannot be empty here, because httpworks
                                                    // implies an HTTP fragment was appended. Example:
                                                    // "HTTP: OK! " becomes "HTTP: OK!, Google enabled ".
                                                    if (s[s.Length - 1].Equals(' '))
                                                    {
                                                        s.Remove(s.Length - 1, 1);
                                                    }

                                                    s.Append(", Google enabled ");
                                                }
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }
                            }
                        }

                        #endregion

                        if (_AbortTesting)
                            continue;

                        #region SOCKS4

                        // SOCKS4Connect takes the full address string and reports IsWorking, a
                        // Response text and a Speed; the text plus a space goes into the status.
                        if (Settings.Default.SOCKS_TestFor4)
                        {
                            try
                            {
                                socks4 = SOCKS4Connect(proxy.Address);
                                if (socks4.IsWorking)
                                    s.Append(socks4.Response + " ");
                            }
                            catch
                            {
                            }
                        }

                        #endregion

                        if (_AbortTesting)
                            continue;

                        #region SOCKS5

                        if (Settings.Default.SOCKS_TestFor5)
                        {
                            try
                            {
                                socks5 = SOCKS5Connect(proxy.Address);
                                // No trailing space follows the SOCKS5 text.
                                if (socks5.IsWorking)
                                    s.Append(socks5.Response);
                            }
                            catch
                            {
                            }
                        }

                        #endregion

                        #region AutoDeleteOptions

                        // Combines both SOCKS results into one of four recorded types.
                        if (_Debugging)
                        {
                            if (socks4.IsWorking && socks5.IsWorking)
                            {
                                proxy.SOCKS_Type = enSOCKSType.SOCKS45;
                            }
                            else if (socks4.IsWorking)
                            {
                                proxy.SOCKS_Type = enSOCKSType.SOCKS4;
                            }
                            else if (socks5.IsWorking)
                            {
                                proxy.SOCKS_Type = enSOCKSType.SOCKS5;
                            }
                            else
                            {
                                proxy.SOCKS_Type = enSOCKSType.None;
                            }
                        }

                        string status = s.ToString();
                        // && binds tighter than ||, so each rule pairs one keyword with one
                        // setting. "unknown anonymity" also contains "anon", so with
                        // HTTP_AutoDeleteAnon on, unknown proxies are removed too. The Google rule
                        // removes any proxy whose status lacks "Google", SOCKS-only ones included,
                        // whenever both Google settings are on.
                        if (status.Contains("unknown") && Settings.Default.HTTP_AutoDeleteUnknown ||
                            status.Contains("trans") && Settings.Default.HTTP_AutoDeleteTrans ||
                            status.Contains("anon") && !status.Contains("elite") && Settings.Default.HTTP_AutoDeleteAnon ||
                            (Settings.Default.HTTP_CheckGoogle && !status.Contains("Google")) &&
                            Settings.Default.HTTP_AutoDeleteGoogleDisabled)
                        {
                            //We want to also remove unwanted/bad proxies from our db so we more valid proxy checking speed
                            if (_utilizeUrlManager)
                                _mHandler.AddBadProxyResult(proxy);


                            // This removal ignores AutoDeleteDeadProxies; the proxy leaves the
                            // list whatever that setting says.
                            ListProxies.RemoveProxy(proxy.Address);

                            if (Settings.Default.SaveDeadProxies)
                            {
                                // With Monitor.Enter and lockTaken, the finally block releases the
                                // lock only if it was actually acquired.
                                bool lockTaken = false;
                                try
                                {
                                    Monitor.Enter(_DeadProxyLocker, ref lockTaken);
                                    _DeadProxies.Add(proxy.Address);
                                }
                                finally
                                {
                                    if (lockTaken)
                                        Monitor.Exit(_DeadProxyLocker);
                                }
                            }

                            // In debugging mode, a proxy that came from the server is also deleted
                            // there.
                            if (_Debugging && proxy.SyncdFromServer)
                                RemoveProxyFromWebServer(proxy.Address);

                            continue;
                        }

                        #endregion

                        #region Type

                        // Names the protocols that work. The seven listed cases cover every mix
                        // with at least one working protocol, so the else branch is reached only
                        // when HTTP, SOCKS4 and SOCKS5 all failed.
                        string proxyType = "N/A";
                        if (httpworks && !socks4.IsWorking && !socks5.IsWorking) proxyType = "HTTP";
                        else if (httpworks && socks4.IsWorking && !socks5.IsWorking) proxyType = "HTTP,SOCKS4";
                        else if (httpworks && !socks4.IsWorking && socks5.IsWorking) proxyType = "HTTP,SOCKS5";
                        else if (httpworks && socks4.IsWorking && socks5.IsWorking) proxyType = "HTTP,SOCKS4/5";

                        else if (!httpworks && socks4.IsWorking && !socks5.IsWorking) proxyType = "SOCKS4";
                        else if (!httpworks && socks4.IsWorking && socks5.IsWorking) proxyType = "SOCKS4/5";
                        else if (!httpworks && !socks4.IsWorking && socks5.IsWorking) proxyType = "SOCKS5";

                        else
                        {
                            // A dead proxy is recorded, deleted from the server and reported as
                            // bad before the decision whether to delete it.
                            if (Settings.Default.SaveDeadProxies)
                            {
                                bool lockTaken = false;
                                try
                                {
                                    Monitor.Enter(_DeadProxyLocker, ref lockTaken);
                                    _DeadProxies.Add(proxy.Address);
                                }
                                finally
                                {
                                    if (lockTaken)
                                        Monitor.Exit(_DeadProxyLocker);
                                }
                            }

                            if (_Debugging && proxy.SyncdFromServer)
                                RemoveProxyFromWebServer(proxy.Address);

                            if (_utilizeUrlManager)
                                _mHandler.AddBadProxyResult(proxy);

                            // Without AutoDeleteDeadProxies, the dead proxy stays in the list and
                            // falls through to be stored with type "N/A" and its status.
                            if (Settings.Default.AutoDeleteDeadProxies)
                            {
                                ListProxies.RemoveProxy(proxy.Address);
                                continue;
                            }
                        }

                        #endregion

                        // These fields are written only for proxies that reach this point, so
                        // removed or aborted ones keep their earlier values.
                        proxy.Type = proxyType;
                        proxy.Status = status;
                        // The largest of the three times is kept; for example, HTTP 850 ms, SOCKS4
                        // 300 and SOCKS5 0 give 850.
                        proxy.Speed = Math.Max(Math.Max(proxySpeed, socks4.Speed), socks5.Speed);
                        proxy.LastChecked = DateTime.Now;

                        // SyncdFromServer is set before sending, so a later failing check of this
                        // proxy also deletes it from the server.
                        if (_Debugging)
                        {
                            proxy.SyncdFromServer = true;
                            // Runs after Speed and LastChecked are set, because both are sent.
                            SendDataToWebServer(proxy);
                        }


                        if (_utilizeUrlManager)
                        {
                            // Dead proxies kept in the list are not reported as good; they were
                            // already reported as bad above.
                            if (proxyType.Equals("N/A", StringComparison.OrdinalIgnoreCase))
                                continue;
                            _mHandler.AddGoodProxyResult(proxy);
                            // The testing threads share FetchURLs, so each check and add is one step.
                            if (!String.IsNullOrWhiteSpace(proxy.LeechUrl))
                            {
                                lock (Settings.Default.FetchURLs)
                                    if (!Settings.Default.FetchURLs.Contains(proxy.LeechUrl))
                                        Settings.Default.FetchURLs.Add(proxy.LeechUrl);
                            }
                            // The parent URL is added the same way, so one proxy can add up to two
                            // fetch URLs.
                            if (!String.IsNullOrWhiteSpace(proxy.LeechUrl_Parent))
                            {
                                lock (Settings.Default.FetchURLs)
                                    if (!Settings.Default.FetchURLs.Contains(proxy.LeechUrl_Parent))
                                        Settings.Default.FetchURLs.Add(proxy.LeechUrl_Parent);
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                // Reached when the queue is empty or after an abort break; the thread whose
                // decrement reaches zero signals that all testing is done.
                if (Interlocked.Decrement(ref _numberOfTestingThreads) == 0)
                    _doneTestingProxies.Set();
            }
            catch
            {
                // If something outside the per-proxy handler fails, the thread still decrements,
                // so waiting on _doneTestingProxies does not hang; the inner catch keeps this path
                // from throwing out of the thread.
                try
                {
                    if (Interlocked.Decrement(ref _numberOfTestingThreads) == 0)
                        _doneTestingProxies.Set();
                }
                catch
                {
                }
            }
        }


        /// <summary>
        /// Does nothing outside debugging mode. It downloads proxy addresses, one per line, and
        /// adds each one to ListProxies marked as synced; when TryAddProxy refuses a line, it marks
        /// the matching existing entry instead. A failure during the download is swallowed, leaving
        /// the list unchanged and posting no status.
        /// </summary>
        private void SynchronizeWithServer()
        {
            if (_Debugging)
            {
                try
                {
                    const string url = "http://sync.example/proxylist.php?l=API_KEY_PLACEHOLDER";
                    HttpWebRequest webReq = (HttpWebRequest) WebRequest.Create(url);
                    // GetResponse is synchronous, so the calling thread blocks until the reply
                    // arrives or the request fails.
                    using (WebResponse webResp = webReq.GetResponse())
                    using (StreamReader respStreamReader = new StreamReader(webResp.GetResponseStream()))
                    {
                        int count = 0;
                        string fullReply = respStreamReader.ReadToEnd();
                        // Splits on Environment.NewLine, which is "\r\n" on Windows, and drops
                        // empty lines.
                        foreach (
                            string s in fullReply.Split(new[] {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                            )
                        {
                            // Counts every line, including ones already in the list, so the status
                            // reports lines received rather than proxies added.
                            count++;
                            bool lockTaken = false;
                            try
                            {
                                // The lock on typeof(ListProxies) is held for each line, so the
                                // add and the duplicate search happen as one step against other
                                // code taking that lock.
                                Monitor.Enter(typeof(ListProxies), ref lockTaken);

                                // An exception while parsing a line escapes through the finally to
                                // the outer catch, which skips the count update and the status
                                // text.
                                Proxy proxy = new Proxy(s);
                                proxy.SyncdFromServer = true;

                                if (!ListProxies.TryAddProxy(proxy))
                                {
                                    foreach (Proxy p in ListProxies.Proxies)
                                    {
                                        // Ordinal comparison makes the match exact and
                                        // case-sensitive.
                                        if (p.Address.Equals(proxy.Address, StringComparison.Ordinal))
                                        {
                                            p.SyncdFromServer = true;
                                            break;
                                        }
                                    }
                                }
                            }
                            finally
                            {
                                if (lockTaken)
                                    Monitor.Exit(typeof(ListProxies));
                            }
                        }

                        UpdateTotalProxyCount();
                        AddStatusText("Synced " + count + " proxies with the database.");
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// The request URL is a prefix decoded from a Base64 literal followed by the address with
        /// ':' written as "%3A"; for example "host:8080" becomes "host%3A8080". The response is
        /// disposed without being read, and any failure is ignored.
        /// </summary>
        private void RemoveProxyFromWebServer(string proxy)
        {
            try
            {
                string url = Encoding.ASCII.GetString(Convert.FromBase64String("CmRpZT10cnVlJmE9ZGVsJnY9cDEmaXA9")) + proxy.Replace(":", "%3A");
                HttpWebRequest webReq = (HttpWebRequest) WebRequest.Create(url);
                using (webReq.GetResponse())
                {
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Sends one proxy's result as query parameters after a decoded Base64 prefix: s is Speed,
        /// t and st the integer values of HTTP_Type and SOCKS_Type, g 1 or 0 for Google_Verified,
        /// co the country code, and ch LastChecked as "yyyy-MM-dd HH:mm". Unlike the removal call,
        /// the address goes in without escaping its colon. Errors are ignored, so a failed send
        /// does not affect the check.
        /// </summary>
        private void SendDataToWebServer(Proxy proxy)
        {
            try
            {
                string url =
                    Encoding.ASCII.GetString(Convert.FromBase64String("CmRpZT10cnVlJmE9aW5zJnY9cDEmaXA9")) + proxy.Address + "&s=" + proxy.Speed + "&t=" + (int) proxy.HTTP_Type + "&st=" +
                    (int) (proxy.SOCKS_Type) + "&g=" + (proxy.Google_Verified ? "1" : "0") + "&co=" + proxy.Country_Code +
                    "&ch=" + proxy.LastChecked.ToString("yyyy-MM-dd HH:mm") + "&k=API_KEY_PLACEHOLDER";
                HttpWebRequest webReq = (HttpWebRequest) WebRequest.Create(url);
                // Synchronous, so the testing thread waits here for the reply before taking its
                // next proxy.
                using (WebResponse webResp = webReq.GetResponse())
                {
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
