using xNet;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Net;
using System.IO;
using System.Threading;
using DorkCleaner;

namespace Proxy_Checker
{
    /// <summary>
    /// Reads settings once, then loads the proxy list and checks every entry in parallel. Shared
    /// counters are updated with Interlocked.
    /// </summary>
    class Program
    {
        static List<string> proxyList = new List<string>();
        /// <summary>
        /// GrabProxy reads sourceChoice, and its parallel loop reads typeChoice. Both must be set by
        /// UserInput before GrabProxy runs.
        /// </summary>
        static int tested = 0, working = 0, dead = 0, threads = 0, timeout = 0, sourceChoice = 0, typeChoice = 0;
        private static readonly string WorkingPath = "Working.txt";
        private static readonly Writer writer = new Writer();
        static string data;

        public static void Main(string[] args)
        {
            // Order matters. The config text must exist before GrabProxy extracts URLs from it,
            // and the user input must be parsed before the checks read threads, timeout and both
            // choices.
            ReadJson();
            UserInput();
            GrabProxy();
            Console.ReadKey();
        }
        static void ReadJson()
        {
            // The file is kept as raw text. It is not parsed as JSON; ScrapeUrl, CheckUrl and
            // JudgeUrl pull values out of it with regular expressions.
            data = File.ReadAllText("Config.json");
        }

        static void UserInput()
        {
            Console.ForegroundColor = ConsoleColor.Yellow;
            Console.Write("Threads amount: ");
            string thread = Console.ReadLine().ToString();
            Console.Write("Timeout amount: ");
            string time = Console.ReadLine().ToString();
            Console.ForegroundColor = ConsoleColor.DarkMagenta;
            Console.WriteLine("1 - Recheck proxies from proxyscra.pe (Already checked by them)");
            Console.WriteLine("2 - Check scraped from proxyscra.pe (Not checked by them yet just scraped)");
            Console.WriteLine("3 - Check proxies from own file");
            string choices = Console.ReadLine().ToString();
            Console.ForegroundColor = ConsoleColor.DarkGray;
            Console.WriteLine("1 - HTTP");
            Console.WriteLine("2 - Socks4");
            Console.WriteLine("3 - Socks5");
            string type = Console.ReadLine().ToString();

            // Convert.ToInt32 throws on text that is not an integer, so bad input ends the program
            // here, before any download.
            threads = Convert.ToInt32(thread);
            timeout = Convert.ToInt32(time);
            sourceChoice = Convert.ToInt32(choices);
            typeChoice = Convert.ToInt32(type);

        }

        static void CheckProxyHTTP(string proxy)
        {
            using (var request = new HttpRequest())
            {
                try
                {
                    request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/65.0.3325.183 Safari/537.36 Viv/1.96.1147.52";
                    request.Proxy = HttpProxyClient.Parse(proxy);
                    // Timeout is entered in seconds and ConnectTimeout takes milliseconds; an
                    // input of 5 becomes 5000.
                    request.ConnectTimeout = timeout * 1000;
                    // Any exception before this point or from the request counts the proxy as
                    // dead. That includes a proxy line that fails to parse.
                    request.Get(JudgeUrl(data));
                    Console.ForegroundColor = ConsoleColor.Green;
                    Console.WriteLine("Good - " + proxy + " - HTTP");
                    // All checks share one static writer, so the path is set to the same value
                    // before every append.
                    writer.FilePath = WorkingPath;
                    writer.AppendToFile(proxy);
                    Interlocked.Increment(ref working);
                }
                catch (Exception)
                {
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine("dead - " + proxy);
                    Interlocked.Increment(ref dead);
                }
            }
        }

        static void CheckProxySocks4(string proxy)
        {
            using (var request = new HttpRequest())
            {
                try
                {
                    request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/65.0.3325.183 Safari/537.36 Viv/1.96.1147.52";
                    request.Proxy = Socks4ProxyClient.Parse(proxy);
                    request.ConnectTimeout = timeout * 1000;
                    request.Get(JudgeUrl(data));
                    Console.ForegroundColor = ConsoleColor.Green;
                    Console.WriteLine("Good - " + proxy + " - Socks4");
                    writer.FilePath = WorkingPath;
                    writer.AppendToFile(proxy);
                    Interlocked.Increment(ref working);
                }
                catch (Exception)
                {
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine("dead - " + proxy);
                    Interlocked.Increment(ref dead);
                }
            }
        }
        static void CheckProxySocks5(string proxy)
        {
            using (var request = new HttpRequest())
            {
                try
                {
                    request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/65.0.3325.183 Safari/537.36 Viv/1.96.1147.52";
                    request.Proxy = Socks5ProxyClient.Parse(proxy);
                    request.ConnectTimeout = timeout * 1000;
                    request.Get(JudgeUrl(data));

                    Console.ForegroundColor = ConsoleColor.Green;
                    Console.WriteLine("Good - " + proxy + " - Socks5");
                    writer.FilePath = WorkingPath;
                    writer.AppendToFile(proxy);
                    Interlocked.Increment(ref working);
                }
                catch (Exception e)
                {
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine("dead - " + proxy + e.Message);
                    Interlocked.Increment(ref dead);
                }
            }
        }

        /// <summary>
        /// Same request as CheckProxyHTTP, but it reports the result as a return value instead of
        /// updating the counters.
        /// </summary>
        static bool Http(string proxy)
        {
            using (var request = new HttpRequest())
            {
                try
                {
                    request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/65.0.3325.183 Safari/537.36 Viv/1.96.1147.52";
                    request.Proxy = HttpProxyClient.Parse(proxy);
                    request.ConnectTimeout = timeout * 1000; //( SENCE I USE ms AS UNIT INSTEAD OF seconds, add 1000)
                    request.Get(JudgeUrl(data));
                    Console.ForegroundColor = ConsoleColor.Green;
                    Console.WriteLine("Good - " + proxy + " - HTTP");
                    writer.FilePath = WorkingPath;
                    writer.AppendToFile(proxy);
                    return true;
                }
                catch (Exception)
                {
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine("dead - " + proxy);
                    return false;
                }
            }
        }


        static void GrabProxy()
        {

            try
            {
                // File.Delete does not throw when the file is missing. Any other failure is
                // ignored, and the download below overwrites the file anyway.
                File.Delete("HTTPProxies.txt");
                File.Delete("HTTP_Working_Proxies.txt");
            }
            catch (Exception)
            {

            }

            using (WebClient client = new WebClient())
            {
                
                if (sourceChoice == 1)
                {
                   // Option 1 downloads from the CheckUrl entry; option 2 uses ScrapeUrl. Each
                   // downloaded file is read one proxy per line.
                   client.DownloadFile(CheckUrl(data), "HTTP_Working_Proxies.txt");
                    foreach (string line in File.ReadLines("HTTP_Working_Proxies.txt"))
                    {
                        proxyList.Add(line);
                    }
                }
                else if (sourceChoice == 2)
                {
                    client.DownloadFile(ScrapeUrl(data), "HTTPProxies.txt");
                    foreach (string line in File.ReadLines("HTTPProxies.txt"))
                    {
                        proxyList.Add(line);
                    }
                }
                else
                {
                    Console.WriteLine("Proxy.txt : ");
                    string fileName = Console.ReadLine().ToString();
                    string[] lines = File.ReadAllLines(fileName);

                    foreach (string line in lines)
                    {
                        proxyList.Add(line);
                    }
                }
                // SetMinThreads is called first so that the minimum never exceeds the maximum. The
                // pool is then sized to the requested thread count for both worker and I/O
                // threads.
                ThreadPool.SetMinThreads(threads, threads);
                ThreadPool.SetMaxThreads(threads, threads);

                try
                {

                    // Lines are handed out concurrently with at most `threads` running at once. An
                    // empty list finishes immediately with no checks.
                    Parallel.ForEach(proxyList, new ParallelOptions { MaxDegreeOfParallelism = threads }, (proxy, state) =>
                    {
                        // A type other than 1, 2 or 3 tests nothing and leaves every counter
                        // unchanged.
                        if (typeChoice == 1)
                        {
                            CheckProxyHTTP(proxy);
                            // `tested` is incremented before the title is built, so it counts
                            // this check too.
                            Interlocked.Increment(ref tested);
                            Console.Title = "ProxyChecker | By JaneDoe | Tested: " + tested + "/" + proxyList.Count + " Working: " + working + " Dead: " + dead;
                        }
                        else if (typeChoice == 2)
                        {
                            CheckProxySocks4(proxy);
                            Interlocked.Increment(ref tested);
                            Console.Title = "ProxyChecker | By JaneDoe | Tested: " + tested + "/" + proxyList.Count + " Working: " + working + " Dead: " + dead;
                        }
                        else if (typeChoice == 3)
                        {
                            CheckProxySocks5(proxy);
                            Interlocked.Increment(ref tested);
                            Console.Title = "ProxyChecker | By JaneDoe | Tested: " + tested + "/" + proxyList.Count + " Working: " + working + " Dead: " + dead;
                        }
                    });
                }
                catch (Exception e)
                {
                    Console.WriteLine("Checking stopped: " + e.GetBaseException().Message);
                }
            }
        }

        static string ScrapeUrl(string data)
        {
            // The non-greedy group stops at the first quote. This pattern also needs a comma after
            // the value, so a ScrapeUrl entry that is last in its object will not match.
            string pattern = "ScrapeUrl\": \"(.*?)\",";
            Regex rgx = new Regex(pattern, RegexOptions.None);
            Match match = rgx.Match(data);

            if (match.Success)
            {
                return match.Groups[1].Value;
            }
            else
            {
                Console.WriteLine("Could not load config.json!");
                Thread.Sleep(5000);
                // Environment.Exit ends the process, so the return below is reached only to
                // satisfy the compiler.
                Environment.Exit(0);
            }
            return "None";
        }

        static string CheckUrl(string data)
        {
            // Unlike ScrapeUrl, no trailing comma is required, so this entry may be last in its
            // object.
            string pattern = "CheckUrl\": \"(.*?)\"";
            Regex rgx = new Regex(pattern, RegexOptions.None);
            Match match = rgx.Match(data);

            if (match.Success)
            {
                return match.Groups[1].Value;
            }
            else
            {
                Console.WriteLine("Could not load config.json!");
                Thread.Sleep(5000);
                Environment.Exit(0);
            }
            return "None";
        }

        static string JudgeUrl(string data)
        {
            // Read like CheckUrl. A missing entry leaves the address empty, so every check fails.
            return Regex.Match(data, "JudgeUrl\": \"(.*?)\"").Groups[1].Value;
        }
    }
}
