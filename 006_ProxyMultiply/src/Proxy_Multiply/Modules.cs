/*
 * Finds plug-in modules with MEF in the executable's folder, lists them for the Add-Ons window,
 * and keeps direct references to the URL manager and search modules when they are present. Calls
 * to those modules go through string-named commands, each checked with CanExecute first, so a
 * missing module or command gives an empty or false result instead of an error. The URL database
 * lives in UrlManagerSettings and is guarded by the shared _lock. It is stored as text, one
 * "good|bad|url" line per entry, in the application settings; DictToString writes that text and
 * StringToDict reads it back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using ModularWinApp.Core.Interfaces;
using Functions;
using System.Reflection;

namespace Proxy_Multiply
{
    /// <summary>
    /// Owns the MEF catalog and container. After Dispose, ModuleList is null, so the handler cannot
    /// be used again.
    /// </summary>
    public class ModuleHandler : IDisposable
    {
        //Import all modules found in this application's directory
        [ImportMany(typeof(IModule), AllowRecomposition = true)]
        public List<Lazy<IModule,IModuleAttribute>> ModuleList { get; set; }

        //Specific modules that require manual interaction
        private IModule modUrlManager, modSearchBooster;
        /// <summary>
        /// Field initializers read the stored settings as soon as the handler is built.
        /// DeserializeUrlSettings replaces this object again when the URL manager module exists.
        /// </summary>
        public UrlManagerSettings urlManagerSettings = new UrlManagerSettings();


        private AggregateCatalog catalog = new AggregateCatalog();
        private CompositionContainer _container;
        /// <summary>
        /// Static and public, so every handler instance and any outside caller share one lock
        /// around urlManagerSettings.database.
        /// </summary>
        public static Object _lock = new Object();

        public ModuleHandler()
        {
            //List which will get all modules
            ModuleList = new List<Lazy<IModule, IModuleAttribute>>();

            //Populate the ModuleList:
            //Modules will be located in the directory of this assembly
            // Only "*.dll" files in the executable's own folder are scanned, so a module placed
            // anywhere else is never found.
            catalog.Catalogs.Add(new DirectoryCatalog(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),"*.dll"));
            // The container resolves imports against the aggregate catalog, so catalogs added to
            // it later can also feed recomposition.
            _container = new CompositionContainer(catalog);

            //The container will examine all objects and parse for expected attributes
            //Instantiation and importing of objects are handled in this method
            try
            {
                // If composition fails, the exception is caught and construction goes on with
                // whatever ModuleList holds, possibly nothing.
                _container.ComposeParts(this);
            }
            catch (CompositionException)
            {
            }

            //List every module found for the Add-Ons window
            Addons.List.Clear();
            // Addons.List is static and was just cleared, so building another handler rebuilds the
            // list rather than appending to it.
            foreach (var module in ModuleList)
            {
                // Reading module.Value on the Lazy creates the module, so every discovered module
                // is instantiated here just to read its assembly version.
                Addons.List.Add(new AddonInfo { title = module.Metadata.ModuleName, version = module.Value.GetType().Assembly.GetName().Version.ToString(), status = "Loaded" });
            }

            //Assign specific modules to single instances--

            if (ContainsModule("Proxy Booster (URL Manager)"))
            {
                // Only the first module whose metadata name matches is used, which is the same
                // match ContainsModule found.
                modUrlManager = GetModuleInstance("Proxy Booster (URL Manager)");
                // Reloads the settings and pushes the stored dictionary and the Establish
                // parameters into the module.
                DeserializeUrlSettings(); //Loads the stored URL database into the addon
            }

            if(ContainsModule("Search Booster"))
            {
                modSearchBooster = GetModuleInstance("Search Booster");
            }
        }

        #region "Url Manager Methods"
        /// <summary>
        /// Does nothing if the search module or its command is absent. The bool returned by the
        /// command is discarded.
        /// </summary>
        public void SetSearchThreadCount(ushort number)
        {
            if (modSearchBooster != null && modSearchBooster.Commands.CanExecute("SetThreadCount"))
            {
                modSearchBooster.Commands.Execute<ushort, bool>("SetThreadCount", number);
            }
        }

        /// <summary>
        /// Passes prune_threshold to the module. Without the module this returns a new empty list,
        /// never null.
        /// </summary>
        public List<string> GetGoodUrlsSorted()
        {
            List<string> output = new List<string>();
            if (modUrlManager != null && modUrlManager.Commands.CanExecute("Urls.GetGoodUrlsSorted"))
            {
                output = modUrlManager.Commands.Execute<ushort, List<string>>("Urls.GetGoodUrlsSorted", urlManagerSettings.prune_threshold);
            }
            return output;
        }

        public List<string> GetSearchResults(string proxy)
        {
            List<string> output = new List<string>();
            if (modSearchBooster != null && modSearchBooster.Commands.CanExecute("GetSearchUrls"))
            {
                output = modSearchBooster.Commands.Execute<string, List<string>>("GetSearchUrls", proxy);
            }
            return output;
        }

        /// <summary>
        /// SetupDict and Establish are checked on their own, so Establish still runs when SetupDict
        /// is unavailable.
        /// </summary>
        public void LoadDictionaryIntoAddon()
        {
            if (modUrlManager != null)
            {
                if (modUrlManager.Commands.CanExecute("Urls.SetupDict"))
                {
                    lock (_lock)
                    {
                        // The dictionary object itself is passed, and the lock covers only this
                        // call.
                        modUrlManager.Commands.Execute<Dictionary<string, UrlResult>, bool>("Urls.SetupDict", urlManagerSettings.database);
                    }
                }

                // Reuses ProxyResult's three slots: AuthInfo.Key goes in proxy, the application
                // version in leech_url, and an empty string in leech_url_parent.
                ProxyResult establish_params = new ProxyResult(AuthInfo.Key, System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), string.Empty);
                if (modUrlManager.Commands.CanExecute("Urls.Establish"))
                {
                    modUrlManager.Commands.Execute <ProxyResult, bool>("Urls.Establish", establish_params);
                }
            }
        }

        /// <summary>
        /// Returns true when the command was available and ran, whatever the command itself
        /// returned.
        /// </summary>
        public bool AddGoodProxyResult(Proxy proxy)
        {
            ProxyResult result = new ProxyResult(proxy.Address, proxy.LeechUrl, proxy.LeechUrl_Parent);
            if (modUrlManager != null && modUrlManager.Commands.CanExecute("Urls.AddGoodResult"))
            {
                modUrlManager.Commands.Execute<ProxyResult, bool>("Urls.AddGoodResult", result);
                return true;
            }
            return false;
        }

        public bool AddBadProxyResult(Proxy proxy)
        {
            ProxyResult result = new ProxyResult(proxy.Address, proxy.LeechUrl, proxy.LeechUrl_Parent);
            if (modUrlManager != null && modUrlManager.Commands.CanExecute("Urls.AddBadResult"))
            {
                modUrlManager.Commands.Execute<ProxyResult, bool>("Urls.AddBadResult", result);
                return true;
            }
            return false;
        }

        /// <summary>
        /// The old dictionary is replaced, not cleared, so code that still holds the old reference
        /// keeps the old data.
        /// </summary>
        public void ResetDb()
        {
            //Initialize new dictionary and add the URLs listed in the FetchURLs setting
            lock (_lock)
            {
                urlManagerSettings.database = new Dictionary<string, UrlResult>();
            }

            foreach (string _url in Properties.Settings.Default.FetchURLs)
            {
                //Initialize the dictionary w/ the URLs
                lock (_lock)
                {
                    // A URL listed twice in FetchURLs is added once and starts with UrlResult(0,
                    // 0).
                    if (!urlManagerSettings.database.ContainsKey(_url))
                    {
                        urlManagerSettings.database.Add(_url, new UrlResult(0, 0));
                    }
                }
            }

            //Create the dictionary within the addon
            LoadDictionaryIntoAddon();
        }

        public void DisplayUrlDatabase()
        {
            if (modUrlManager != null && modUrlManager.Commands.CanExecute("Urls.ShowUrlDatabase"))
            {
                modUrlManager.Commands.Execute<bool>("Urls.ShowUrlDatabase");
            }
        }

        public List<string> GetBadUrls()
        {
            List<string> output = new List<string>();
            if (modUrlManager != null && modUrlManager.Commands.CanExecute("Urls.GetBadUrls"))
            {
                output = modUrlManager.Commands.Execute<ushort, List<string>>("Urls.GetBadUrls",urlManagerSettings.prune_threshold);
            }
            return output;
        }
        #endregion

        /// <summary>
        /// Compares names exactly, with case counting. Returns false on an empty ModuleList.
        /// </summary>
        public bool ContainsModule(string moduleName_) //Returns true if target module is available
        {
            bool output = false;
            foreach(var module in ModuleList)
            {
                if(module.Metadata.ModuleName == moduleName_)
                {
                    output = true;
                    break;
                }
            }
            
            return output;
        }

        /// <summary>
        /// Returns null when no name matches. When several match, the first in ModuleList wins.
        /// </summary>
        public IModule GetModuleInstance(string moduleName_)
        {
            IModule output = null;
            foreach (var module in ModuleList)
            {
                if (module.Metadata.ModuleName == moduleName_)
                {
                    output = module.Value;
                    break;
                }
            }

            return output;
        }

        /// <summary>
        /// Disposes the container before the catalog it was built on.
        /// </summary>
        public void Dispose()
        {
            this._container.Dispose();
            this.catalog.Dispose();
            this.catalog = null;
            ModuleList.Clear();
            this.ModuleList = null;
        }

        public void SerializeUrlSettings()
        {
            //If the url manager module is attached to our application:
            Dictionary<string, UrlResult> collectionHolder = new Dictionary<string, UrlResult>();
            // When the module can answer, its live dictionary becomes the stored one. Otherwise
            // the dictionary already in urlManagerSettings is saved.
            if (modUrlManager != null && modUrlManager.Commands.CanExecute("Urls.GetDb"))
            {
                collectionHolder = modUrlManager.Commands.Execute<Dictionary<string, UrlResult>>("Urls.GetDb");
                lock (_lock)
                {
                    urlManagerSettings.database = collectionHolder;
                }
            }

            string dbText = string.Empty;
            lock (_lock)
            {
                // The copy and its text conversion both happen inside the lock, so a writer
                // holding _lock cannot change the dictionary halfway through.
                Dictionary<string, UrlResult> collectionCopy = new Dictionary<string, UrlResult>(urlManagerSettings.database);
                dbText = DictToString(collectionCopy);
            }

            //Save settings
            Properties.Settings.Default.UrlManagerDb = dbText;
            // The date and prune values are written back as they stand. Nothing in this class
            // changes them after loading.
            Properties.Settings.Default.UrlManagerDate = urlManagerSettings.reset_date;
            Properties.Settings.Default.UrlManagerPruneTime = urlManagerSettings.prune_time;
            Properties.Settings.Default.UrlManagerKeepThreshold = urlManagerSettings.prune_threshold;
            Properties.Settings.Default.Save();
        }

        public void DeserializeUrlSettings()
        {
            // A fresh UrlManagerSettings reads every field from the saved settings again, and
            // StringToDict parses the stored database text.
            urlManagerSettings = new UrlManagerSettings();
            LoadDictionaryIntoAddon();
        }

        //Called by SerializeUrlSettings (1x)
        public static string DictToString(Dictionary<string, UrlResult> input)
        {
            string output = string.Empty;
            foreach (string u in input.Keys)
            {
                output = output + input[u].Good.ToString()
                    + "|"
                    + input[u].Bad.ToString()
                    + "|"
                    + u + Environment.NewLine ;
            }
            return output;
        }

        //Called by UrlManagerSettings (1x)
        public static Dictionary<string, UrlResult> StringToDict(string input)
        {
            Dictionary<string, UrlResult> output = new Dictionary<string, UrlResult>();

            // Blank lines are dropped, so an empty string gives an empty dictionary.
            string[] lines = input.Split(new string[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string entry in lines)
            {
                // With a limit of 3 fields, any '|' after the second one stays inside the URL. For
                // example, "1|2|a|b" gives the URL "a|b".
                string[] fields = entry.Split(new char[] { '|' }, 3);
                string badVal = null, url;
                try
                {
                    url = entry.Split(new char[] { '|' }, 3)[2];
                }
                catch
                {
                    url = entry.Split(new char[] { '|' }, 3)[1];
                    badVal = "0";
                }
                //Attempt once more to read the bad value:
                if (string.IsNullOrEmpty(badVal))
                {
                    try
                    {
                        // This runs only on the three-field path, where badVal is still null. It
                        // reads the middle field.
                        badVal = entry.Split(new char[] { '|' }, 3)[1];
                    }
                    catch
                    {
                        badVal = "0";
                    }
                }

                uint good, bad;
                // A count that is not numeric, or that is out of uint range, becomes 0 rather than
                // rejecting the line.
                if (!uint.TryParse(fields[0], out good))
                {
                    good = 0;
                }
                if (!uint.TryParse(badVal, out bad))
                {
                    bad = 0;
                }

                try
                {
                    // A duplicate URL makes Add throw, and the catch skips that line, so the first
                    // occurrence wins.
                    output.Add(url, new UrlResult(good, bad));
                }
                catch
                {
                    continue;
                }
            }
            return output;
        }
    }
    /// <summary>
    /// Each new instance loads all four values from the application settings at construction.
    /// </summary>
    public class UrlManagerSettings
    {
        public DateTime reset_date = Properties.Settings.Default.UrlManagerDate;
        public ushort prune_time = Properties.Settings.Default.UrlManagerPruneTime;
        public ushort prune_threshold = Properties.Settings.Default.UrlManagerKeepThreshold;
        public Dictionary<string, UrlResult> database = ModuleHandler.StringToDict(Properties.Settings.Default.UrlManagerDb);
    }
    /// <summary>
    /// Plain holder for three strings passed as one command argument.
    /// </summary>
    public class ProxyResult
    {
        public string proxy, leech_url, leech_url_parent;
        public ProxyResult(string _proxy, string _leechurl, string _leechurl_parent)
        {
            this.proxy = _proxy;
            this.leech_url = _leechurl;
            this.leech_url_parent = _leechurl_parent;
        }
    }
    /// <summary>
    /// A static list shared across the application. Each ModuleHandler constructor clears and
    /// refills it.
    /// </summary>
    public static class Addons
    {
        public static List<AddonInfo> List = new List<AddonInfo>();
    }
    public class AddonInfo
    {
        /// <summary>
        /// Only title, version and status are filled by ModuleHandler. desc is never set there.
        /// </summary>
        public string title;
        public string version;
        public string desc;
        public string status;
    }
}
