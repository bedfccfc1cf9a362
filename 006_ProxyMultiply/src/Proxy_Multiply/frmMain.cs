/*
 * Main window of a proxy harvesting and testing tool. The constructor reads command-line switches,
 * loads an optional input list, settings, GeoIP data and add-on state, and may then start a
 * harvest or an automation run. Each HTTP check goes through an HttpWebRequest whose async
 * callback fills a RequestState, sets its ProxyIsGood flag and signals its doneRequesting handle;
 * the caller waits on that handle for at most the configured HTTP timeout. The static
 * CountryLookup is shared by the whole class and is replaced only through LoadGeoIp, which closes
 * the old lookup first. Automation helpers launch an external program with proxy addresses and
 * keep the output file extension in line with the chosen format.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Management;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using System.Diagnostics;

namespace Proxy_Multiply
{
    public partial class frmMain : Form
    {
        #region Private instance variables
        /// <summary>
        /// Imported from user32 under the general IntPtr signature; the second import below maps
        /// the same SendMessage entry point but passes an HDITEM structure by reference, so header
        /// items can be read and written.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        private static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        private static extern IntPtr SendMessageITEM(IntPtr Handle, int msg, IntPtr wParam, ref HDITEM lParam);
        /// <summary>
        /// Reports which add-on modules are present; the constructor asks it for two module names
        /// to set the _utilizeUrlManager and _utilizeSearchBooster flags.
        /// </summary>
        private readonly ModuleHandler _mHandler = new ModuleHandler();
        private readonly List<string> _DeadProxies = new List<string>();
        readonly List<string> _ToCrawlWbUrls = new List<string>();
        /// <summary>
        /// Win32 list-view header values for the HDITEM format mask, text and sort-arrow flags.
        /// LVM_GETHEADER and the HDM messages are offsets from the list-view and header message
        /// bases 0x1000 and 0x1200, for use with the SendMessage imports.
        /// </summary>
        public const int HDI_FORMAT = 0x4;
        public const int HDF_LEFT = 0;
        public const int HDF_STRING = 0x4000;
        public const int HDF_SORTUP = 0x400;
        public const int HDF_SORTDOWN = 0x200;
        public const int LVM_GETHEADER = 0x1000 + 31;
        public const int HDM_GETITEM = 0x1200 + 11;
        public const int HDM_SETITEM = 0x1200 + 12;
        
        /// <summary>
        /// Keeps the parentForm passed to the constructor.
        /// </summary>
        private Form CallingForm;
        /// <summary>
        /// Static, so every frmMain instance shares one open GeoIP database; LoadGeoIp closes it
        /// before assigning a new one.
        /// </summary>
        public static LookupService CountryLookup;
        private bool _ListViewFull;
        private bool _initialScrape;
        private bool _AbortTesting = true;
        private bool _AbortFetching = true;
        private bool _InternalAbortScraping;
        private bool _FirstTimeScanning = true;
        private bool _originalDeadProxyDeleteValue;
        private bool _testingProxiesAfterHarvest;
        /// <summary>
        /// Set by LoadGeoIp, and true only when the city database loaded and passed its test
        /// lookup.
        /// </summary>
        private bool _UseCityGeoLocation;
        private int NumBeforeFetching;
        private int _previouslySortedColumn;
        private static ManualResetEvent _doneTestingProxies;
        /// <summary>
        /// ASCII bytes that RespCallbackWikipedia looks for in a response body to count a proxy as
        /// working.
        /// </summary>
        private readonly byte[] WikipediaBytes = Encoding.ASCII.GetBytes("wikipedia.org");
        /// <summary>
        /// Holds the current browser proxy string read in the constructor; the status label is
        /// built from it.
        /// </summary>
        private string _ActiveProxy = String.Empty;
        private string MyIpAddress;
        private bool _SetActiveProxy;
        private bool _SetActiveProxyMozilla;
        private bool _utilizeUrlManager;
        private bool _utilizeSearchBooster;
        /// <summary>
        /// Reset to 0 when automation starts from the constructor.
        /// </summary>
        private ushort _TickAutomation;
        /// <summary>
        /// Byte values of the SOCKS5 protocol: version, greeting methods, commands, reply codes and
        /// address types.
        /// </summary>
        const byte SOCKS5_VERSION_NUMBER = 5;
        //constants for SOCKS5_AUTH
        private const byte SOCKS5_RESERVED = 0x00;
        /// <summary>
        /// The greeting offers two authentication methods.
        /// </summary>
        private const byte SOCKS5_AUTH_NUMBER_OF_AUTH_METHODS_SUPPORTED = 0x02;
        private const byte SOCKS5_AUTH_METHOD_NO_AUTHENTICATION_REQUIRED = 0x00;
        private const byte SOCKS5_AUTH_METHOD_GSSAPI = 0x01;
        private const byte SOCKS5_AUTH_METHOD_USERNAME_PASSWORD = 0x02;
        private const byte SOCKS5_AUTH_METHOD_IANA_ASSIGNED_RANGE_BEGIN = 0x03;
        private const byte SOCKS5_AUTH_METHOD_IANA_ASSIGNED_RANGE_END = 0x7F;
        private const byte SOCKS5_AUTH_METHOD_RESERVED_RANGE_BEGIN = 0x80;
        private const byte SOCKS5_AUTH_METHOD_RESERVED_RANGE_END = 0xFE;
        private const byte SOCKS5_AUTH_METHOD_REPLY_NO_ACCEPTABLE_METHODS = 0xFF;
        //constants for SOCKS5_CMD
        private const byte SOCKS5_CMD_CONNECT = 0x01;
        private const byte SOCKS5_CMD_BIND = 0x02;
        private const byte SOCKS5_CMD_UDP_ASSOCIATE = 0x03;
        private const byte SOCKS5_CMD_REPLY_SUCCEEDED = 0x00;
        private const byte SOCKS5_CMD_REPLY_GENERAL_SOCKS_SERVER_FAILURE = 0x01;
        private const byte SOCKS5_CMD_REPLY_CONNECTION_NOT_ALLOWED_BY_RULESET = 0x02;
        private const byte SOCKS5_CMD_REPLY_NETWORK_UNREACHABLE = 0x03;
        private const byte SOCKS5_CMD_REPLY_HOST_UNREACHABLE = 0x04;
        private const byte SOCKS5_CMD_REPLY_CONNECTION_REFUSED = 0x05;
        private const byte SOCKS5_CMD_REPLY_TTL_EXPIRED = 0x06;
        private const byte SOCKS5_CMD_REPLY_COMMAND_NOT_SUPPORTED = 0x07;
        private const byte SOCKS5_CMD_REPLY_ADDRESS_TYPE_NOT_SUPPORTED = 0x08;
        //constants for SOCKS5_ADDRTYPE
        private const byte SOCKS5_ADDRTYPE_IPV4 = 0x01;
        private const byte SOCKS5_ADDRTYPE_DOMAIN_NAME = 0x03;
        private const byte SOCKS5_ADDRTYPE_IPV6 = 0x04;
        private ushort _TickAutomationOutput;
        /// <summary>
        /// Set by the constructor to TestingProxies or Scraping, according to which automation path
        /// it starts.
        /// </summary>
        private AutomationEnum AutomationStatus;
        private frmSearchURLView searchURLs;
        private bool _Debugging;
        /// <summary>
        /// These four fields are filled only from command-line switches parsed in the constructor.
        /// </summary>
        private bool _CommandLineExitAfterTesting;
        private bool _CommandLineOutputToFile;
        private bool _CommandLineSkipLoadingOldProxies;
        private string _CommandLineOutputFile;
        private string _CommandLineParams;
        #endregion Private instance variables

        #region Controls
        private IContainer components;
        private ListViewFlickerFree lvProxies;
        private ColumnHeader colProxy;
        private ColumnHeader colSpeed;
        private ColumnHeader colStatus;
        private ImageList imageList;
        private ColumnHeader colType;
        private ToolStripMenuItem startToolStripMenuItem;
        private ToolStripMenuItem stopToolStripMenuItem;
        private ToolStripMenuItem settingsToolStripMenuItem;
        private ToolStripMenuItem addonsToolStripMenuItem;
        private ToolStripMenuItem helpToolStripMenuItem;
        private Button btnTestAll;
        private Button btnImport;
        private Button btnDeleteProxies;
        private Button btnExport;
        private ImageList imageListButtons;
        private BackgroundWorker bgThreadManager;
        private ColumnHeader colCountry;
        private ContextMenuStrip contextMenuStripListview;
        private ToolStripMenuItem lvContextCopy;
        private ToolStripMenuItem lvContextTest;
        private ToolStripMenuItem lvContextRemove;
        private ToolStripMenuItem lvContextClear;
        private ToolTip toolTip;
        private TableLayoutPanel tableLayoutPanel1;
        private Label label3;
        private Label label4;
        private Label label5;
        private Label lblTotal;
        private Label lblTransparent;
        private Label lblAnonymous;
        private TableLayoutPanel tableLayoutPanel2;
        private Label lblActiveProxy;
        private TextBox txtStatusLog;
        private ProgressBar progressBar;
        private Button btnUseProxy;
        private ContextMenuStrip contextMenuDelete;
        private ToolStripMenuItem selectedProxiesOnlyToolStripMenuItem;
        private ToolStripMenuItem baddeaduntestedProxiesOnlyToolStripMenuItem;
        private ToolStripMenuItem allProxiesclearListToolStripMenuItem;
        private ContextMenuStrip contextMenuTest;
        private ToolStripMenuItem testAllProxiesToolStripMenuItem;
        private ToolStripMenuItem testSelectedProxiesToolStripMenuItem;
        private ToolStripMenuItem testUntestedProxiesToolStripMenuItem;
        private ContextMenuStrip contextMenuActiveProxy;
        private ToolStripMenuItem setSelectedProxyAsTheActiveProxyForInternetExplorerToolStripMenuItem;
        private ToolStripMenuItem setTheActiveProxyToNothingclearYourProxySettingsToolStripMenuItem;
        private System.Windows.Forms.Timer tmrAutomation;
        private Panel panelBottomLeft;
        private TableLayoutPanel tableLayoutPanel3;
        private ColumnHeader colLastChecked;
        private ToolStripMenuItem nonGoogleEnabledProxiesToolStripMenuItem;
        private ToolStripMenuItem noTimeToFindProxiesToolStripMenuItem;
        private System.Windows.Forms.Timer tmrUpdate;
        private ColumnHeader colRegion;
        private ColumnHeader colCity;
        private ToolStripMenuItem toolStripMenuItemPicture;
        private ToolStripMenuItem toolStripMenuAutomation;
        private ContextMenuStrip contextMenuStripGetProxies;
        private ToolStripMenuItem proxiesForAllPurposes;
        private ToolStripMenuItem proxiesForScrapebox;
        private ToolStripMenuItem proxiesForNhSeo;
        private ToolStripMenuItem anonProxiesOnly;
        private ToolStripMenuItem eliteProxiesOnly;
        private ToolStripSeparator toolStripMenuItem4;
        private ToolStripSeparator toolStripMenuItem8;
        private ToolStripSeparator toolStripMenuItem10;
        private ToolStripMenuItem useProxyInMozillaFirefoxToolStripMenuItem;
        private ToolStripMenuItem clearTheProxyInMozillaFirefoxToolStripMenuItem;
        private ToolStripMenuItem proxiesForUltimateNicheFinderGoogleEnabledToolStripMenuItem;
        private ToolStripMenuItem youTubeEnabledProxiesToolStripMenuItem;
        private ToolStripMenuItem ticketMasterEnabledProxiesToolStripMenuItem;
        private ToolStripSeparator toolStripMenuItem11;
        private ToolStripMenuItem viewMyCurrentProxyFilteringOptionsToolStripMenuItem;
        private ToolStripMenuItem gENERALToolStripMenuItem;
        private ToolStripMenuItem aPPLICATIONSPECIFICToolStripMenuItem;
        private ToolStripMenuItem wEBSITESPECIFICToolStripMenuItem;
        private ToolStripMenuItem proxiesForAllWebsitesToolStripMenuItem;
        private Label lblElite;
        private Label label1;
        private Label label2;
        private Label lblWorking;
        private TextBox txtSearch;
        private PictureBox pictureBox1;
        private Label label6;
        private ComboBox cbSearchType;
        private ToolStripMenuItem twitterEnabledProxiesToolStripMenuItem;
        private ToolStripMenuItem transparentProxiesOnlyToolStripMenuItem;
        private ToolStripSeparator toolStripMenuItem2;
        private ToolStripMenuItem exportSelectedProxysToolStripMenuItem;
        private ToolStripSeparator toolStripMenuItem1;
        private ToolStripSeparator toolStripMenuItem3;
        private ToolStripMenuItem speedToolStripMenuItem;
        private ToolStripMenuItem fastProxiesOnlyToolStripMenuItem;
        private ToolStripMenuItem mediumOrBetterToolStripMenuItem;
        private ToolStripMenuItem slow7SecOrBetterToolStripMenuItem;
        private ToolStripMenuItem otherSpeedPreferenceToolStripMenuItem;
        private ToolStripSeparator toolStripMenuItem5;
        private Label label7;
        private Label lblSocks;
        private MenuStrip menuStrip1;
        private NotifyIcon notifyIcon;
        private System.Windows.Forms.Timer tmrHideIcon;
        private WebBrowser wbProxies;
        private System.Windows.Forms.Timer tmrWebBrowser;
        private System.Windows.Forms.Timer timer1;
        #endregion Controls

        #region Constructor
        public frmMain(Form parentForm, string[] args)
        {
            InitializeComponent();
            // Turns off automatic full repaint on resize for the form.
            SetStyle(ControlStyles.ResizeRedraw, false);
            if (args != null && args.Length > 0)
            {
                foreach (string s in args)
                {
                    // Each argument is appended with a trailing space; the joined text is cut to
                    // 100 characters before it is logged below.
                    _CommandLineParams += s + " ";

                    // Switches are matched without regard to case. /exit must match exactly, while
                    // /min and /clear only need to start the argument.
                    if (s.Equals("/exit", StringComparison.OrdinalIgnoreCase))
                        _CommandLineExitAfterTesting = true;
                    if (s.StartsWith("/min", StringComparison.OrdinalIgnoreCase))
                        WindowState = FormWindowState.Minimized;
                    if (s.StartsWith("/clear", StringComparison.OrdinalIgnoreCase))
                        _CommandLineSkipLoadingOldProxies = true;

                    if (s.StartsWith("/input=", StringComparison.OrdinalIgnoreCase))
                    {
                        try
                        {
                            // Splits on the first '=' only, so a path that itself contains '='
                            // stays whole; for /input=C:\a=b.txt the path is C:\a=b.txt.
                            string tempFilePath = s.Split(new[] { '=' }, 2)[1];
                            // A path not ending in .txt or .csv throws, which jumps to the catch
                            // and logs the usage message.
                            if (!tempFilePath.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) && !tempFilePath.EndsWith(".csv", StringComparison.OrdinalIgnoreCase)) throw new Exception();
                            if (File.Exists(tempFilePath))
                            {
                                string[] proxies = File.ReadAllLines(tempFilePath);
                                int tempCounter = 0;
                                foreach (string line in proxies)
                                {
                                    // A CSV line's first column holds the address, as Import takes it.
                                    string proxy = ProxyOfLine(line);
                                    // Only lines whose proxy passes IsValidProxy and that the list
                                    // accepts are counted, so duplicates or bad lines do not raise
                                    // the loaded total.
                                    if (IsValidProxy(proxy) && ListProxies.TryAddProxy(proxy)) tempCounter++;
                                }
                                AddStatusText("Loaded " + tempCounter + " proxies from your command line specified input file.");
                            }
                            else
                            {
                                // A missing file logs this line and then throws, so the usage
                                // message is logged as well.
                                AddStatusText("The specified input file could not be found.");
                                throw new Exception();
                            }
                        }
                        catch { AddStatusText("There was an error parsing your input file passed via command line parameters. Please pass the command switch " +
                                              "/input in the format /input=\"FILE_PATH_HERE\", with the file path enclosed in quotes and ending in .txt or .csv depending on " +
                                              "preference for text file or CSV file input."); }
                    }
                    if (s.StartsWith("/output=", StringComparison.OrdinalIgnoreCase))
                    {
                        try
                        {
                            string tempFilePath = s.Split(new[] { '=' }, 2)[1];
                            if (!tempFilePath.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) && !tempFilePath.EndsWith(".csv", StringComparison.OrdinalIgnoreCase)) throw new Exception();
                            // Opening an existing file for writing, or creating a new one, and
                            // closing it at once checks that the path is writable. The output
                            // flags are set only if that succeeds; any exception leaves them
                            // false.
                            if (File.Exists(tempFilePath))
                            {
                                using (File.OpenWrite(tempFilePath))
                                {
                                    _CommandLineOutputFile = tempFilePath;
                                    _CommandLineOutputToFile = true;
                                }
                            }
                            else
                            {
                                using (File.CreateText(tempFilePath))
                                {
                                    _CommandLineOutputFile = tempFilePath;
                                    _CommandLineOutputToFile = true;
                                }
                            }
                        }
                        catch { AddStatusText("There was an error parsing your output file passed via command line parameters. Please pass the command switch " +
                                              "/output in the format /output=\"FILE_PATH_HERE\", with the file path enclosed in quotes and ending in .txt or .csv depending on " +
                                              "preference for text file or CSV file output."); }
                    }
                }
            }
            if (!string.IsNullOrEmpty(_CommandLineParams))
            {
                // Caps the logged parameter text at 100 characters, for example a 130-character
                // argument list is shown as its first 100.
                _CommandLineParams = _CommandLineParams.Substring(0, (_CommandLineParams.Length > 100 ? 100 : _CommandLineParams.Length));
                AddStatusText("Running with the following command line parameters:" + _CommandLineParams);
            }

            CallingForm = parentForm;
            // Loads a blank page into the embedded browser control and hides script error dialogs
            // from pages it shows later.
            wbProxies.Navigate("about:blank");
            wbProxies.ScriptErrorsSuppressed = true;
            _ActiveProxy = ProxySettings.GetIEProxySettings();
            lblActiveProxy.Text = _ActiveProxy.Contains("google") ? Properties.Resources.No_Proxy_Enabled_In_Browser : "Current Internet Explorer proxy: " + _ActiveProxy.Replace("http://", "").Replace("/", "");
            // Raises the thread pool's minimum worker and I/O thread counts to the configured
            // thread count, so that many concurrent tests can start without waiting for the pool
            // to grow.
            ThreadPool.SetMinThreads(Properties.Settings.Default.Threads, Properties.Settings.Default.Threads);
            cbSearchType.SelectedIndex = 0;
            // Forces this setting to true on every start, whatever was saved.
            if (!Properties.Settings.Default.HTTP_AutoDeleteUnknown) Properties.Settings.Default.HTTP_AutoDeleteUnknown = true;
            _utilizeUrlManager = _mHandler.ContainsModule("Proxy Booster (URL Manager)");
            _utilizeSearchBooster = _mHandler.ContainsModule("Search Booster");
            AddStatusText("Welcome to Proxy Multiply! Thank you for your support. Happy " + DateTime.Now.DayOfWeek + "!");
            AddStatusText("The 'About' button has moved to the 'Help' window.");
            AddStatusText("There is a new Add-On available! Click the green gear (Add-Ons) on the menu bar for more information.");

            // Loads the GeoIP database before any proxy list is loaded, so country lookups are
            // ready when proxies arrive.
            LoadGeoIp();
            // Maintenance runs once for each add-on entry whose title matches exactly, and only
            // when that module is present.
            foreach (AddonInfo addon in Addons.List)
            {
                if (_utilizeUrlManager && addon.title.Equals("Proxy Booster (URL Manager)", StringComparison.Ordinal))
                    PerformUrlAddonMaintenance();
            }
            // A failure in loading ports or app settings is shown in a message box, and startup
            // then goes on to the automation check.
            try
            {
                ListPorts.LoadPorts();
                LoadAppSettings();
                // The harvest starts once the ports, the saved lists and the last session's proxies are loaded.
                if (args != null && Array.Exists(args, s => s.Equals("/getproxies", StringComparison.OrdinalIgnoreCase)))
                    startToolStripMenuItem_Click(null, null);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString(), "Exception in startup", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            // Automation starts here only when both settings are on. For example, with a threshold
            // of 500, a list of 600 proxies is re-tested, while a list of 400 starts a fresh
            // scrape.
            if (Properties.Settings.Default.AutomationOnStartup && Properties.Settings.Default.AutomationEnabled)
            {
                _TickAutomation = 0;
                if (Properties.Settings.Default.AutomationThreshold <= ListProxies.Proxies.Count)
                {
                    AutomationStatus = AutomationEnum.TestingProxies;
                    AddStatusText("Automation: Re-testing proxies to see if we have enough to meet threshold.");
                    TestAllProxies();
                }
                else
                {
                    AddStatusText("Automation: Not enough proxies in list to meet threshold; scraping anew.");
                    AutomationStatus = AutomationEnum.Scraping;
                    FetchProxies();
                }
            }

        }
        #endregion Constructor
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            switch (keyData)
            {
                case Keys.Control | Keys.I:
                case Keys.Control | Keys.O:
                    btnImport_Click(null, null);
                    return true;

                case Keys.Control | Keys.S: // Save command
                    btnExport_Click(null, null);
                    return true;

                case Keys.Control | Keys.T:
                    TestAllProxies();
                    return true;

                default:
                    return false;
            }
        }
        /// <summary>
        /// Chooses the city database when city and region checking is on and its file exists, and
        /// the country database otherwise. The city database must pass a test lookup: if
        /// getLocation throws, or returns null so that reading .city throws, the setting is turned
        /// off and saved, the user is told, and the country database is loaded instead.
        /// </summary>
        private void LoadGeoIp()
        {
            // Close the current loaded GeoIP files, if they are in memory.
            if (CountryLookup != null)
            {
                try
                {
                    // Errors on close are ignored so that a broken old lookup cannot block loading
                    // the new one.
                    CountryLookup.close();
                }
                catch (Exception) { }
            }

            // Check if the city/region GeoIP file exists.
            if (Properties.Settings.Default.CheckCityAndRegion && GeoCity.GeoIpCityFileExists())
            {
                // Set up the new GeoIP objects to use the City/Region files, rather than just Country.
                CountryLookup = new LookupService(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "GeoIPCity.dat"), LookupService.GEOIP_MEMORY_CACHE);

                // Test to see if the file read correctly.
                try
                {
                    Location testCity = CountryLookup.getLocation("208.113.146.110");
                    string test = testCity.city;
                }
                catch (Exception)
                {
                    Properties.Settings.Default.CheckCityAndRegion = false;
                    Properties.Settings.Default.Save();
                    MessageBox.Show("There was an error loading your Geo IP city file. Please open the Configuration window and re-check the box to enable city/region checking of proxies.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);

                    //Load the regular Geo IP files, closing the city file first.
                    try
                    {
                        CountryLookup.close();
                    }
                    catch (Exception) { }
                    CountryLookup = new LookupService(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "GeoIP.dat"), LookupService.GEOIP_MEMORY_CACHE);
                }

                // False once the test read failed and the country file was loaded instead.
                _UseCityGeoLocation = Properties.Settings.Default.CheckCityAndRegion;
            }
            else
            {
                // Load the default GeoIP file.
                CountryLookup = new LookupService(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "GeoIP.dat"), LookupService.GEOIP_MEMORY_CACHE);
                _UseCityGeoLocation = false;
            }
        }

        public static string ExecuteFileFromAutomationSettings()
        {
            string output;
            try
            {
                Process process = new Process();
                string args = Properties.Settings.Default.AutomationFileArgs;
                if (Properties.Settings.Default.FileScriptPassProxiesAsArgs)
                {
                    if (!string.IsNullOrEmpty(args)) args += " ";
                    // The proxy list is enumerated while a lock is held on the ListProxies type.
                    lock (typeof(ListProxies))
                    {
                        foreach (Proxy prox in ListProxies.Proxies)
                        {
                            if (prox != null && prox.Address != null && prox.Type != null && prox.Country != null && prox.Status != null && prox.LastChecked != null)
                                args += "-" + prox.Address + " ";
                        }
                    }
                    args = args.TrimEnd();
                }

                process.StartInfo = new ProcessStartInfo(Properties.Settings.Default.AutomationFilePath, args);
                if (!string.IsNullOrEmpty(Properties.Settings.Default.AutomationFileStartIn))
                    process.StartInfo.WorkingDirectory = Properties.Settings.Default.AutomationFileStartIn; 
                process.Start();
                // Disposing the Process object releases only this handle; the started program
                // keeps running.
                process.Dispose();
                output = "success";
            }
            catch (Exception exception)
            {
                output = exception.ToString();
            }
            return output;
        }

        #region Misc methods

        /// <summary>
        /// Gets our IP to compare to later proxies against in testing
        /// </summary>
        private void GetMyIpAddress()
        {
            // Runs the IP lookup off the UI thread. The completed handler runs on the UI thread,
            // stores the result and then sets _doneGettingIP.
            BackgroundWorker bgIpChecker = new BackgroundWorker { WorkerReportsProgress = false, };
            bgIpChecker.DoWork += bgIpChecker_DoWork;
            bgIpChecker.RunWorkerCompleted += bgIpChecker_RunWorkerCompleted;
            bgIpChecker.RunWorkerAsync();
        }

        private void bgIpChecker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // An empty result means the lookup failed or timed out; MyIpAddress then keeps its
            // previous value.
            if (string.IsNullOrEmpty((string) e.Result))
            {
                AddStatusText("Unable to resolve your IP address to compare to proxy testing results.");
            }
            else
            {
                MyIpAddress = (string) e.Result;
            }
            // Set in both cases, so anything waiting on the IP is released even when the lookup
            // failed.
            _doneGettingIP.Set();
        }

        private void bgIpChecker_DoWork(object sender, DoWorkEventArgs e)
        {
            // Stays empty unless the response comes back with status OK before the wait ends.
            string html = string.Empty;
            try
            {
                // The request address is kept as a Base64 string and decoded to ASCII here; a
                // decode failure throws into the catch below and leaves the result empty.
                string url = Encoding.ASCII.GetString(Convert.FromBase64String(@"aHR0cDovL3 () Y2FuaXBj" + "@YW4u" +
                                "YXV0b3ZCM" +
                                "S5BW" +"Gla"+".j" +
                               "IAwMj" +
                               "lwbG" +
                              "F7" +
                             @"uZXQvI" + "@i9zI" +
                            @"iIiwiY" +
                           "190" +
                          @"ZGV"+@"zdCI" + @"6Im" +
                         @"lwIn0"));
                HttpWebRequest webRequest =
                    (HttpWebRequest) WebRequest.Create(url);
                // A null proxy sends the request directly, never through the system proxy, so the
                // address seen is the machine's own.
                webRequest.Proxy = null;
                webRequest.Method = "GET";
                // The setting is in seconds; 10 becomes a 10000 ms timeout.
                webRequest.Timeout = Properties.Settings.Default.HTTP_Timeout * 1000;
                // Turns off the Expect: 100-continue handshake, which avoids an extra round trip.
                webRequest.ServicePoint.Expect100Continue = false;
                webRequest.AutomaticDecompression = DecompressionMethods.GZip |
                                                    DecompressionMethods.Deflate;
                webRequest.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");

                // Disposing the state at the end of this block closes its wait handle. A callback
                // that arrives after a timed-out wait finds the handle closed and skips signalling
                // it.
                using (RequestState rs = new RequestState())
                {
                    rs.request = webRequest;
                    webRequest.BeginGetResponse(RespCallbackWithData, rs);

                    // Wait the maximum wait handle time / close.
                    rs.doneRequesting.WaitOne(Properties.Settings.Default.HTTP_Timeout * 1000);

                    // Parse the test results.
                    if (rs.ProxyIsGood)
                    {
                        // Pass along the result.
                        html = rs.s_Response;
                    }
                }
            }
            catch (Exception)
            {
            }

            e.Result = html;
        }

        /// <summary>
        /// Naive byte search that returns the first index where the whole pattern matches, or -1.
        /// Searching {1,2,3,4} for {3,4} returns 2. A pattern longer than the array returns -1, and
        /// an empty pattern returns 0 because the inner loop never runs.
        /// </summary>
        public static int IndexOf(byte[] arrayToSearchThrough, byte[] patternToFind)
        {
            if (patternToFind.Length > arrayToSearchThrough.Length)
                return -1;
            for (int i = 0; i <= arrayToSearchThrough.Length - patternToFind.Length; i++)
            {
                bool found = true;
                for (int j = 0; j < patternToFind.Length; j++)
                {
                    if (arrayToSearchThrough[i + j] != patternToFind[j])
                    {
                        found = false;
                        break;
                    }
                }
                if (found)
                {
                    return i;
                }
            }
            return -1;
        }
        // Hit Wikipedia to check for working proxy.
        private void RespCallbackWikipedia(IAsyncResult asynchronousResult)
        {
            // The state carries the request, the result flag and the wait handle that the caller
            // is blocked on.
            RequestState rs = (RequestState)asynchronousResult.AsyncState;
            bool found = false;
            int bytesRead = 0;
            byte[] bytes = new byte[512];
            try
            {
                using (HttpWebResponse resp = (HttpWebResponse)rs.request.EndGetResponse(asynchronousResult))
                {
                    using (Stream resStream = resp.GetResponseStream())
                    {
                        using (MemoryStream memoryStream = new MemoryStream())
                        {
                            do
                            {
                                // Reads the body in 512-byte chunks, copying each chunk into the
                                // memory stream so the full body can be searched afterwards.
                                bytesRead = resStream.Read(bytes, 0, 512);
                                memoryStream.Write(bytes, 0, bytesRead);
                                //parse out html
                                if (IndexOf(bytes, WikipediaBytes) != -1)
                                {
                                    rs.ProxyIsGood = true;
                                    found = true;
                                    break;
                                }
                            } while (resStream.CanRead && bytesRead > 0);
                            // When no chunk matched alone, the whole collected body is searched,
                            // so a marker split across two reads is still found.
                            if (!found)
                            {
                                byte[] inputBytes = memoryStream.ToArray();
                                if (IndexOf(inputBytes, WikipediaBytes) != -1)
                                {
                                    rs.ProxyIsGood = true;
                                    found = true;
                                }
                            }
                        }
                        if (!found)
                        {
                            rs.ProxyIsGood = false;
                        }
                    }
                }
            }
            catch
            {
                // Any failure, whether a timeout, refused connection or error status, aborts the
                // request and leaves ProxyIsGood unchanged.
                rs.request.Abort();
            }
            finally
            {
                try
                {
                    // The waiting caller may already have timed out and disposed the state, so the
                    // handle is checked and any error from Set is ignored.
                    if (rs != null && !rs.doneRequesting.SafeWaitHandle.IsClosed)
                        rs.doneRequesting.Set();
                }
                catch { }
            }
        }
        /// <summary>
        /// Marks the request good only on status OK and stores the full body as text in s_Response.
        /// Error statuses make EndGetResponse throw a WebException, which lands in the catch and
        /// aborts the request. The handle is signalled in every case unless it is already closed.
        /// </summary>
        private void RespCallbackWithData(IAsyncResult asynchronousResult)
        {
            RequestState rs = (RequestState)asynchronousResult.AsyncState;
            try
            {
                using (HttpWebResponse resp = (HttpWebResponse)rs.request.EndGetResponse(asynchronousResult))
                {
                    if (resp.StatusCode.ToString().Equals("OK", StringComparison.Ordinal))
                    {
                        rs.ProxyIsGood = true;
                    }
                    else
                    {
                        rs.ProxyIsGood = false;
                    }

                    //Get the data from our response.
                    using (StreamReader reader = new StreamReader(resp.GetResponseStream()))
                    {
                        rs.s_Response = reader.ReadToEnd();
                    }
                }
            }
            catch
            {
                rs.request.Abort();
            }
            finally
            {
                try
                {
                    if (rs != null && !rs.doneRequesting.SafeWaitHandle.IsClosed)
                        rs.doneRequesting.Set();
                }
                catch { }
            }
        }

        #endregion Misc methods
        /// <summary>
        /// Matches the automation output file's extension to the chosen format, then runs the
        /// post-automation work on a background thread with no completion handler. With text output
        /// chosen, "list.csv" becomes "list.txt"; only an extension at the very end of the name is
        /// replaced, and other names are left unchanged.
        /// </summary>
        private void PerformPostAutomationTasks()
        {
            if (Properties.Settings.Default.OutputToTxtFile)
                Properties.Settings.Default.AutomationFile =
                    System.Text.RegularExpressions.Regex.Replace(Properties.Settings.Default.AutomationFile, @"\.csv$", ".txt");
            else
                Properties.Settings.Default.AutomationFile =
                    System.Text.RegularExpressions.Regex.Replace(Properties.Settings.Default.AutomationFile, @"\.txt$", ".csv");
            // Saved before the worker starts, so the background work reads the corrected file
            // name.
            Properties.Settings.Default.Save();

            BackgroundWorker bgPostAutomationProcess = new BackgroundWorker();
            bgPostAutomationProcess.DoWork += (bgPostAutomation_DoWork);
            bgPostAutomationProcess.RunWorkerAsync();
        }
    }
}
