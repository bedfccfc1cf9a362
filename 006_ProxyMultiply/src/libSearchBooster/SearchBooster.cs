using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using ModularWinApp.Core.Interfaces;
using Proxy_Multiply;

namespace libSearchBooster
{
    /// <summary>
    /// The "Search Booster" add-on: searches the first Pages result pages of the engines for a proxy's
    /// address, up to the thread count at a time, and answers the result links.
    /// </summary>
    [ModuleAttibute("Search Booster")]
    public class SearchBooster : IModule
    {
        // {0} the address searched for, {1} the first result of a page, {2} the page number.
        private static readonly string[] Engines = { "http://www.bing.com/search?q={0}&first={1}", "http://search.aol.com/aol/search?q={0}&page={2}" };
        private const int Pages = 5;
        private readonly ModuleCommandDispatcher _commands = new ModuleCommandDispatcher();
        private int _threads = 1;

        public SearchBooster()
        {
            _commands.Register("SetThreadCount", new ModuleCommand<ushort, bool>(count => { _threads = Math.Max(1, (int)count); return true; }));
            _commands.Register("GetSearchUrls", new ModuleCommand<string, List<string>>(GetSearchUrls));
        }

        public ICommandDispatcher Commands
        {
            get { return _commands; }
        }

        private List<string> GetSearchUrls(string proxy)
        {
            List<string> found = new List<string>();
            IEnumerable<string> searches = from engine in Engines
                                           from page in Enumerable.Range(0, Pages)
                                           select string.Format(engine, Uri.EscapeDataString(proxy), page * 10 + 1, page + 1);
            Parallel.ForEach(searches, new ParallelOptions { MaxDegreeOfParallelism = _threads }, url =>
            {
                List<string> links = Search(url);
                lock (found)
                    found.AddRange(links);
            });
            return found.Distinct().ToList();
        }

        /// <summary>
        /// The links of one result page (AOL's read as its result links); none when it fails.
        /// </summary>
        private static List<string> Search(string url)
        {
            try
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Accept = "text/html, application/xhtml+xml, */*";
                request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64; rv:24.0) Gecko/20100101 Firefox/24.0";
                using (WebResponse response = request.GetResponse())
                using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                    return LinkFinder.FindLinksFromWebpage(reader.ReadToEnd(), url.Contains("aol.com"));
            }
            catch (Exception)
            {
                return new List<string>();
            }
        }
    }
}
