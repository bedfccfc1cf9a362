/*
 * Declares the program's per-user settings on top of ApplicationSettingsBase. Each property reads
 * and writes the base indexer under a key equal to its own name. The attribute above each property
 * supplies the text used until a value is stored, converted to the property's type. Default hands
 * out one shared instance marked by Synchronized, so callers that use Default share one store. The
 * seven string-collection properties carry no default and go through List, which creates and
 * stores an empty collection on first read; that is why ListProxies can call Cast on five of them
 * without checking for null.
 */
using System;
using System.Collections.Specialized;
using System.Configuration;

namespace Proxy_Multiply.Properties
{
    /// <summary>
    /// The program's user-scoped settings (saved per user). String collections are never null.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        /// <summary>
        /// SettingsBase.Synchronized flags the instance so its indexer locks around each read and
        /// write. It returns that same object, which is why the cast back to Settings holds. The
        /// instance is built once, when the class is first touched.
        /// </summary>
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        /// <summary>
        /// Always the same instance, so a value set through Default is seen by every other reader
        /// of Default.
        /// </summary>
        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>
        /// Returns the named string collection, never null; the seven collection properties call it
        /// from their getters instead of casting the indexer directly.
        /// </summary>
        private StringCollection List(string name)
        {
            // For a collection with no DefaultSettingValue, nothing saved yields null here, and so
            // does a null stored through a setter.
            StringCollection list = (StringCollection)this[name];
            // The new collection is written back before it is returned. Later reads then get this
            // same object, and items a caller adds to it become part of the settings instead of
            // going into a throwaway copy.
            if (list == null)
                this[name] = list = new StringCollection();
            return list;
        }

        /// <summary>
        /// The settings system parses the default text "True" into a bool, so the unboxing cast in
        /// the getter holds before anything is saved; every bool property below works the same way.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("True")]
        public bool AcceptAllPorts { get { return (bool)this["AcceptAllPorts"]; } set { this["AcceptAllPorts"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutoDeleteDeadProxies { get { return (bool)this["AutoDeleteDeadProxies"]; } set { this["AutoDeleteDeadProxies"] = value; } }

        /// <summary>
        /// Defaults for int settings are also given as text: "60" becomes the int 60 on first read,
        /// and no unit is stated here.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("60")]
        public int AutomationDelay { get { return (int)this["AutomationDelay"]; } set { this["AutomationDelay"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string AutomationEmail { get { return (string)this["AutomationEmail"]; } set { this["AutomationEmail"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutomationEmailEnabled { get { return (bool)this["AutomationEmailEnabled"]; } set { this["AutomationEmailEnabled"] = value; } }

        /// <summary>
        /// Off by default; AutomationDelay, AutomationThreshold and the file options keep their own
        /// defaults whatever this is set to.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutomationEnabled { get { return (bool)this["AutomationEnabled"]; } set { this["AutomationEnabled"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutomationExecuteFile { get { return (bool)this["AutomationExecuteFile"]; } set { this["AutomationExecuteFile"] = value; } }

        [UserScopedSetting, DefaultSettingValue("proxies.txt")]
        public string AutomationFile { get { return (string)this["AutomationFile"]; } set { this["AutomationFile"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string AutomationFileArgs { get { return (string)this["AutomationFileArgs"]; } set { this["AutomationFileArgs"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool AutomationFileOverwrite { get { return (bool)this["AutomationFileOverwrite"]; } set { this["AutomationFileOverwrite"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string AutomationFilePath { get { return (string)this["AutomationFilePath"]; } set { this["AutomationFilePath"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string AutomationFileStartIn { get { return (string)this["AutomationFileStartIn"]; } set { this["AutomationFileStartIn"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutomationOnStartup { get { return (bool)this["AutomationOnStartup"]; } set { this["AutomationOnStartup"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutomationRandomizeProxyListOrder { get { return (bool)this["AutomationRandomizeProxyListOrder"]; } set { this["AutomationRandomizeProxyListOrder"] = value; } }

        [UserScopedSetting, DefaultSettingValue("100")]
        public int AutomationThreshold { get { return (int)this["AutomationThreshold"]; } set { this["AutomationThreshold"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool AutomationWriteToFile { get { return (bool)this["AutomationWriteToFile"]; } set { this["AutomationWriteToFile"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool CheckCityAndRegion { get { return (bool)this["CheckCityAndRegion"]; } set { this["CheckCityAndRegion"] = value; } }

        /// <summary>
        /// CheckCountry is on by default while EnableCountryFilter is off; the two are stored
        /// separately.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("True")]
        public bool CheckCountry { get { return (bool)this["CheckCountry"]; } set { this["CheckCountry"] = value; } }

        /// <summary>
        /// With no DefaultSettingValue, the getter goes through List, so an unsaved blacklist reads
        /// as an empty collection; ListProxies.LoadSavedStringLists copies it into
        /// BlacklistCountries.
        /// </summary>
        [UserScopedSetting]
        public StringCollection CountryBlacklist { get { return List("CountryBlacklist"); } set { this["CountryBlacklist"] = value; } }

        /// <summary>
        /// Copied into ListProxies.WhitelistCountries; if null is set here, the next get turns it
        /// back into an empty collection.
        /// </summary>
        [UserScopedSetting]
        public StringCollection CountryWhitelist { get { return List("CountryWhitelist"); } set { this["CountryWhitelist"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool CrawlRecursive { get { return (bool)this["CrawlRecursive"]; } set { this["CrawlRecursive"] = value; } }

        [UserScopedSetting, DefaultSettingValue("10")]
        public int CrawlTimeout { get { return (int)this["CrawlTimeout"]; } set { this["CrawlTimeout"] = value; } }

        [UserScopedSetting, DefaultSettingValue("dead_proxies.txt")]
        public string DeadProxyFilePath { get { return (string)this["DeadProxyFilePath"]; } set { this["DeadProxyFilePath"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool EnableCountryFilter { get { return (bool)this["EnableCountryFilter"]; } set { this["EnableCountryFilter"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool EnableWbProxyFinding { get { return (bool)this["EnableWbProxyFinding"]; } set { this["EnableWbProxyFinding"] = value; } }

        /// <summary>
        /// Also read through List, but not one of the five lists ListProxies loads.
        /// </summary>
        [UserScopedSetting]
        public StringCollection FetchURLs { get { return List("FetchURLs"); } set { this["FetchURLs"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool FileScriptPassProxiesAsArgs { get { return (bool)this["FileScriptPassProxiesAsArgs"]; } set { this["FileScriptPassProxiesAsArgs"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool FilterCountriesByBlacklist { get { return (bool)this["FilterCountriesByBlacklist"]; } set { this["FilterCountriesByBlacklist"] = value; } }

        [UserScopedSetting, DefaultSettingValue("/")]
        public string FtpDirectory { get { return (string)this["FtpDirectory"]; } set { this["FtpDirectory"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool FtpEnabled { get { return (bool)this["FtpEnabled"]; } set { this["FtpEnabled"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string FtpPassword { get { return (string)this["FtpPassword"]; } set { this["FtpPassword"] = value; } }

        [UserScopedSetting, DefaultSettingValue("21")]
        public int FtpPort { get { return (int)this["FtpPort"]; } set { this["FtpPort"] = value; } }

        [UserScopedSetting, DefaultSettingValue("ftp://127.0.0.1")]
        public string FtpServer { get { return (string)this["FtpServer"]; } set { this["FtpServer"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string FtpUsername { get { return (string)this["FtpUsername"]; } set { this["FtpUsername"] = value; } }

        /// <summary>
        /// The default text parses to DateTime.MinValue, the earliest DateTime, and that is what
        /// reads back until a date is stored.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("0001-01-01T00:00:00")]
        public DateTime GeoIP_Fetched { get { return (DateTime)this["GeoIP_Fetched"]; } set { this["GeoIP_Fetched"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool HTTP_AutoDeleteAnon { get { return (bool)this["HTTP_AutoDeleteAnon"]; } set { this["HTTP_AutoDeleteAnon"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool HTTP_AutoDeleteGoogleDisabled { get { return (bool)this["HTTP_AutoDeleteGoogleDisabled"]; } set { this["HTTP_AutoDeleteGoogleDisabled"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool HTTP_AutoDeleteTrans { get { return (bool)this["HTTP_AutoDeleteTrans"]; } set { this["HTTP_AutoDeleteTrans"] = value; } }

        /// <summary>
        /// Of the four HTTP_AutoDelete flags, only this one defaults to True.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("True")]
        public bool HTTP_AutoDeleteUnknown { get { return (bool)this["HTTP_AutoDeleteUnknown"]; } set { this["HTTP_AutoDeleteUnknown"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool HTTP_CheckAgainstUrl { get { return (bool)this["HTTP_CheckAgainstUrl"]; } set { this["HTTP_CheckAgainstUrl"] = value; } }

        /// <summary>
        /// HTTP_CheckAgainstUrl_Content and HTTP_CheckAgainstUrl_Url keep their defaults regardless
        /// of the HTTP_CheckAgainstUrl switch above, which starts False.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("YouTube")]
        public string HTTP_CheckAgainstUrl_Content { get { return (string)this["HTTP_CheckAgainstUrl_Content"]; } set { this["HTTP_CheckAgainstUrl_Content"] = value; } }

        [UserScopedSetting, DefaultSettingValue("http://www.youtube.com")]
        public string HTTP_CheckAgainstUrl_Url { get { return (string)this["HTTP_CheckAgainstUrl_Url"]; } set { this["HTTP_CheckAgainstUrl_Url"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool HTTP_CheckAnon { get { return (bool)this["HTTP_CheckAnon"]; } set { this["HTTP_CheckAnon"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool HTTP_CheckGoogle { get { return (bool)this["HTTP_CheckGoogle"]; } set { this["HTTP_CheckGoogle"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool HTTP_TestFor { get { return (bool)this["HTTP_TestFor"]; } set { this["HTTP_TestFor"] = value; } }

        [UserScopedSetting, DefaultSettingValue("7")]
        public int HTTP_Timeout { get { return (int)this["HTTP_Timeout"]; } set { this["HTTP_Timeout"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool IgnoreRetest { get { return (bool)this["IgnoreRetest"]; } set { this["IgnoreRetest"] = value; } }

        [UserScopedSetting, DefaultSettingValue("30")]
        public int IgnoreRetestDelay { get { return (int)this["IgnoreRetestDelay"]; } set { this["IgnoreRetestDelay"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool LimitListSize { get { return (bool)this["LimitListSize"]; } set { this["LimitListSize"] = value; } }

        /// <summary>
        /// The limit is stored apart from the LimitListSize switch above, so it keeps 10000, or
        /// whatever was saved, while the switch is off.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("10000")]
        public int LimitListSizeNum { get { return (int)this["LimitListSizeNum"]; } set { this["LimitListSizeNum"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool LimitProxiesPerUrl { get { return (bool)this["LimitProxiesPerUrl"]; } set { this["LimitProxiesPerUrl"] = value; } }

        /// <summary>
        /// As with LimitListSizeNum, 500 is kept independently of the LimitProxiesPerUrl switch,
        /// which defaults to False.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("500")]
        public int LimitProxiesPerUrlNumber { get { return (int)this["LimitProxiesPerUrlNumber"]; } set { this["LimitProxiesPerUrlNumber"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool MinimizeToTray { get { return (bool)this["MinimizeToTray"]; } set { this["MinimizeToTray"] = value; } }

        /// <summary>
        /// Same MinValue default as GeoIP_Fetched, so a fresh profile reads back the earliest
        /// possible date here.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("0001-01-01T00:00:00")]
        public DateTime NextUpdate { get { return (DateTime)this["NextUpdate"]; } set { this["NextUpdate"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool OutputToTxtFile { get { return (bool)this["OutputToTxtFile"]; } set { this["OutputToTxtFile"] = value; } }

        /// <summary>
        /// PortBlacklist and PortWhitelist are two separate bools, both False by default; this
        /// class does not stop both being True at once.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("False")]
        public bool PortBlacklist { get { return (bool)this["PortBlacklist"]; } set { this["PortBlacklist"] = value; } }

        /// <summary>
        /// PortList and PortListBlacklist default to empty text; this class does not define their
        /// format.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("")]
        public string PortList { get { return (string)this["PortList"]; } set { this["PortList"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string PortListBlacklist { get { return (string)this["PortListBlacklist"]; } set { this["PortListBlacklist"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool PortWhitelist { get { return (bool)this["PortWhitelist"]; } set { this["PortWhitelist"] = value; } }

        /// <summary>
        /// ProxyList also goes through List, so it is returned empty, not null, before the first
        /// save.
        /// </summary>
        [UserScopedSetting]
        public StringCollection ProxyList { get { return List("ProxyList"); } set { this["ProxyList"] = value; } }

        /// <summary>
        /// SOCKS_TestFor4 and SOCKS_TestFor5 are separate flags, both True by default.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("True")]
        public bool SOCKS_TestFor4 { get { return (bool)this["SOCKS_TestFor4"]; } set { this["SOCKS_TestFor4"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool SOCKS_TestFor5 { get { return (bool)this["SOCKS_TestFor5"]; } set { this["SOCKS_TestFor5"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool SaveDeadProxies { get { return (bool)this["SaveDeadProxies"]; } set { this["SaveDeadProxies"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool ScrapeOnly { get { return (bool)this["ScrapeOnly"]; } set { this["ScrapeOnly"] = value; } }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool ScrapeProxiesAfterInitialScrape { get { return (bool)this["ScrapeProxiesAfterInitialScrape"]; } set { this["ScrapeProxiesAfterInitialScrape"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool SkipLoadingOldProxies { get { return (bool)this["SkipLoadingOldProxies"]; } set { this["SkipLoadingOldProxies"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool TestProxiesAfterHarvest { get { return (bool)this["TestProxiesAfterHarvest"]; } set { this["TestProxiesAfterHarvest"] = value; } }

        /// <summary>
        /// Threads starts at 50; nothing in this class bounds it, so zero or a negative value can
        /// be stored.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("50")]
        public int Threads { get { return (int)this["Threads"]; } set { this["Threads"] = value; } }

        /// <summary>
        /// UrlManagerDate defaults to DateTime.MinValue, like the other date settings.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("0001-01-01T00:00:00")]
        public DateTime UrlManagerDate { get { return (DateTime)this["UrlManagerDate"]; } set { this["UrlManagerDate"] = value; } }

        [UserScopedSetting, DefaultSettingValue("")]
        public string UrlManagerDb { get { return (string)this["UrlManagerDb"]; } set { this["UrlManagerDb"] = value; } }

        /// <summary>
        /// ushort limits UrlManagerKeepThreshold to 0 through 65535. The default text "10" is
        /// converted to that type, so the unboxing cast to ushort holds, whereas a cast to int
        /// would throw.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("10")]
        public ushort UrlManagerKeepThreshold { get { return (ushort)this["UrlManagerKeepThreshold"]; } set { this["UrlManagerKeepThreshold"] = value; } }

        /// <summary>
        /// UrlManagerPruneTime is also a ushort, defaulting to 7, so it can never be negative.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("7")]
        public ushort UrlManagerPruneTime { get { return (ushort)this["UrlManagerPruneTime"]; } set { this["UrlManagerPruneTime"] = value; } }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool UsStatesFilter { get { return (bool)this["UsStatesFilter"]; } set { this["UsStatesFilter"] = value; } }

        /// <summary>
        /// Read through List and copied by ListProxies.LoadSavedStringLists into its own
        /// UsaFilterStates list.
        /// </summary>
        [UserScopedSetting]
        public StringCollection UsaFilterStates { get { return List("UsaFilterStates"); } set { this["UsaFilterStates"] = value; } }

        /// <summary>
        /// Copied into ListProxies.BlacklistURLs; because the getter calls List, a fresh profile
        /// gives an empty list there, not a null one.
        /// </summary>
        [UserScopedSetting]
        public StringCollection BlacklistURLs { get { return List("BlacklistURLs"); } set { this["BlacklistURLs"] = value; } }

        /// <summary>
        /// The last of the five lists LoadSavedStringLists copies; as with the others, its copy
        /// there is a new List, so edits in ListProxies leave this collection unchanged.
        /// </summary>
        [UserScopedSetting]
        public StringCollection WbUrls { get { return List("WbUrls"); } set { this["WbUrls"] = value; } }

    }
}
