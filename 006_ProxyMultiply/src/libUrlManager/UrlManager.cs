/*
 * Keeps per-URL counts of good and bad proxy results behind named commands that the host invokes
 * through the dispatcher. Every read and write of _db happens under a lock on _commands, and the
 * dictionary is copied on the way in and out, so callers never hold the live instance. The
 * threshold queries and the database window all work from the same sorted snapshot.
 */
using System.Collections.Generic;
using System.Linq;
using ModularWinApp.Core.Interfaces;
using Proxy_Multiply;

namespace libUrlManager
{
    /// <summary>
    /// The "Proxy Booster (URL Manager)" add-on: counts the good and bad proxies each leech URL
    /// gave, so the host crawls the good URLs first and prunes the bad ones.
    /// </summary>
    [ModuleAttibute("Proxy Booster (URL Manager)")]
    public class UrlManager : IModule
    {
        private readonly ModuleCommandDispatcher _commands = new ModuleCommandDispatcher();
        /// <summary>
        /// Urls.SetupDict replaces this dictionary wholesale; otherwise it grows as results are
        /// added.
        /// </summary>
        private Dictionary<string, UrlResult> _db = new Dictionary<string, UrlResult>();
        /// <summary>
        /// Urls.Establish sets this from the passed result's leech_url, and ShowUrlDatabase shows
        /// it in the window title.
        /// </summary>
        private string _hostVersion = string.Empty;

        public UrlManager()
        {
            _commands.Register("Urls.SetupDict", new ModuleCommand<Dictionary<string, UrlResult>, bool>(db => { lock (_commands) _db = Copy(db); return true; }));
            _commands.Register("Urls.Establish", new ModuleCommand<ProxyResult, bool>(host => { _hostVersion = host.leech_url; return true; }));
            _commands.Register("Urls.AddGoodResult", new ModuleCommand<ProxyResult, bool>(result => AddResult(result, true)));
            _commands.Register("Urls.AddBadResult", new ModuleCommand<ProxyResult, bool>(result => AddResult(result, false)));
            // A URL whose GetGoodPercentage equals the threshold counts as good, so for the same
            // threshold this query and Urls.GetBadUrls split the URLs between them with no
            // overlap.
            _commands.Register("Urls.GetGoodUrlsSorted", new ModuleCommand<ushort, List<string>>(threshold => Sorted().Where(u => u.Value.GetGoodPercentage() >= threshold).Select(u => u.Key).ToList()));
            _commands.Register("Urls.GetBadUrls", new ModuleCommand<ushort, List<string>>(threshold => Sorted().Where(u => u.Value.GetGoodPercentage() < threshold).Select(u => u.Key).ToList()));
            _commands.Register("Urls.GetDb", new ModuleCommand<Dictionary<string, UrlResult>>(() => { lock (_commands) return Copy(_db); }));
            _commands.Register("Urls.ShowUrlDatabase", new ModuleCommand<bool>(ShowUrlDatabase));
        }

        public ICommandDispatcher Commands
        {
            get { return _commands; }
        }

        private static Dictionary<string, UrlResult> Copy(Dictionary<string, UrlResult> db)
        {
            return db.ToDictionary(u => u.Key, u => new UrlResult(u.Value.Good, u.Value.Bad));
        }

        /// <summary>
        /// Counts the result for the page the proxy was found on and for the page that linked to it.
        /// </summary>
        private bool AddResult(ProxyResult result, bool good)
        {
            lock (_commands)
            {
                // Blank URLs are skipped, and Distinct counts a URL once when it is both the page
                // and its parent, so a leech_url "x" with parent "x" adds one, not two.
                foreach (string url in new[] { result.leech_url, result.leech_url_parent }.Where(u => !string.IsNullOrWhiteSpace(u)).Distinct())
                {
                    UrlResult counts;
                    // A URL seen for the first time starts at zero before this result is counted.
                    if (!_db.TryGetValue(url, out counts))
                        _db.Add(url, counts = new UrlResult(0, 0));
                    if (good)
                        counts.Good++;
                    else
                        counts.Bad++;
                }
            }
            return true;
        }

        /// <summary>
        /// The URLs, best good percentage first, then most good proxies.
        /// </summary>
        private List<KeyValuePair<string, UrlResult>> Sorted()
        {
            // The copy is sorted while the lock is held, so callers can filter the returned list
            // without holding the lock.
            lock (_commands)
                return Copy(_db).OrderByDescending(u => u.Value.GetGoodPercentage()).ThenByDescending(u => u.Value.Good).ToList();
        }

        private bool ShowUrlDatabase()
        {
            frmMain.ShowListWindow("URL Database (host " + _hostVersion + ")", new[] { "URL", "Good", "Bad", "Good %" },
                Sorted().Select(u => new[] { u.Key, u.Value.Good.ToString(), u.Value.Bad.ToString(), u.Value.GetGoodPercentage() + "%" }));
            return true;
        }
    }
}
