using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Functions;

namespace Proxy_Multiply
{
    /// <summary>
    /// Shown as a fixed-border dialog centred on its parent, with no maximize or minimize box, so
    /// the pixel positions set in InitializeComponent never have to adapt to a resized client area.
    /// Both text boxes are read-only, so nothing the user does changes what is displayed.
    /// </summary>
    public class frmAbout : Form
    {
        /// <summary>
        /// Designer container for non-control components. InitializeComponent never assigns it, so
        /// it stays null, the null check in Dispose skips it, and the child controls are left for
        /// the base class to release.
        /// </summary>
        private IContainer components = null;
        /// <summary>
        /// Logo taken from the project resources. With PictureBoxSizeMode.AutoSize the box resizes
        /// to the image, so the image's real dimensions override the 183x63 size set in
        /// InitializeComponent. Its Click event is wired to pictureBox1_Click.
        /// </summary>
        private PictureBox pictureBox1;
        /// <summary>
        /// Starts with placeholder designer text that the constructor replaces completely. AutoSize
        /// lets the label grow to fit the longer runtime string without clipping.
        /// </summary>
        private Label lblVersion;
        /// <summary>
        /// The constructor adds to this label instead of replacing it, so the designer text must
        /// end exactly where the year should follow. Editing that text in the designer changes the
        /// runtime prefix as well.
        /// </summary>
        private Label lblCopy;
        /// <summary>
        /// Static tagline; no code touches it after InitializeComponent.
        /// </summary>
        private Label label2;
        /// <summary>
        /// Static caption placed to the left of the change box.
        /// </summary>
        private Label label1;
        /// <summary>
        /// Multi-line, read-only box with only a vertical scroll bar. WordWrap keeps its default of
        /// true, so long entries wrap inside the 519-pixel width instead of needing a horizontal
        /// bar. The constructor's AppendText calls are the only thing that fills it.
        /// </summary>
        private TextBox txtChanges;
        /// <summary>
        /// Static caption for the key box beside it.
        /// </summary>
        private Label label3;
        /// <summary>
        /// Read-only but still selectable, so the user can copy the key. A key wider than the
        /// 273-pixel box scrolls inside it, and the full value stays in Text.
        /// </summary>
        private TextBox txtKey;
        /// <summary>
        /// Registered as the form's CancelButton and given DialogResult.Cancel. Escape therefore
        /// triggers it, and when the form is shown modally a click ends the dialog with a Cancel
        /// result.
        /// </summary>
        private Button btnClose;

        /// <summary>
        /// The order of work matters: the controls are created first, then the runtime text is set,
        /// then the change history is written. Each step runs once per instance, so the dialog
        /// picks up a changed key or a new year only when a new frmAbout is created.
        /// </summary>
        public frmAbout()
        {
            // Every control field is null until this call creates it. Moving any of the
            // assignments below above this line would throw a NullReferenceException.
            this.InitializeComponent();

            lblVersion.Text = Application.ProductName + " version " + Application.ProductVersion;
            // Adds to the designer text instead of assigning it, so the four-digit year from the
            // local clock follows the designer prefix directly. No separator is added here; any
            // separator must already be at the end of the designer text.
            lblCopy.Text += DateTime.Now.Year.ToString();
            // Shown exactly as AuthInfo.Key returns it, with no trimming or formatting. The box is
            // read-only, so the user can copy the value here but cannot edit it.
            txtKey.Text = AuthInfo.Key;

            // Every release block has the same shape: a header, a line of dashes, one line per
            // change starting with "- ", then an empty line. Each AppendText adds at the current
            // end, so the first block appended is the one shown at the top. A newer release
            // belongs above this line to keep the newest-first order.
            txtChanges.AppendText("1.0.0.88" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added an option (under Configure -> General) to only scrape from the URL list." + Environment.NewLine);
            // This bare Environment.NewLine makes the blank line between blocks. Without it, the
            // next header would sit directly under the last change line.
            txtChanges.AppendText(Environment.NewLine);

            // The text is appended in this fixed sequence, with no loop or data source behind it.
            // Reordering these statements reorders the display, and nothing sorts the blocks by
            // their headers.
            txtChanges.AppendText("1.0.0.87" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The Export menu also remembers which boxes you check now, not just the radio buttons that are checked." + Environment.NewLine);
            txtChanges.AppendText("- PM should no longer disappear in the system tray." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // The headers are plain strings in a four-part dotted form. Nothing parses or compares
            // them, so their numeric order holds only because of the order of these calls.
            txtChanges.AppendText("1.0.0.84" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Dead proxies will now be properly recorded in the URL manager. Previously, under specific configuration scenarios, proxies weren't properly being logged as dead." + Environment.NewLine);
            txtChanges.AppendText("- Exporting URLs as a .CSV from the Proxy Booster Add-On works properly again." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.83" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added a /input command line option to load a file on startup into the proxy list." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.82" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            // One entry can run far past the box width. Word wrap spreads it over several display
            // lines, but it stays a single line of text ending in one Environment.NewLine.
            txtChanges.AppendText("- The Proxy Booster (URL Manager) add-on now records the number of bad proxies obtained by URLs too, and will filter by PERCENTAGE of good proxies, not number. Please update your prune settings accordingly." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.81" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The new automation output option will now only output working proxies (for FTP, text and email) as opposed to the entire list." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.80" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            // Entries are shown word for word, so any change to their wording has to be made in
            // these literals.
            txtChanges.AppendText("- Fixed search engine code (again). It was working well for awhile, then the engines updated their code. You can find proxies agian!" + Environment.NewLine);
            txtChanges.AppendText("- Added an option to output automation files and upload via FTP every X minutes (Configure -> Automation)." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to send PM to the tray on minimizing, under Configure->General." + Environment.NewLine);
            txtChanges.AppendText("- Split up the crammed options under Configure->General into Configure->All Proxy Testing." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.79" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Removed broken search engines for proxy finding and added new ones. Proxy finding should work much better now." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.78" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added experimental support for several URLs that have Javascript in the page, requiring extra processing. If you don't like the new feature (it is silent and will only yield you extra proxies), you can disable it under Configure -> Proxy Fetching URLs." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // Each entry string is joined with its trailing Environment.NewLine before the call,
            // so one AppendText adds the entry and its line break together.
            txtChanges.AppendText("1.0.0.77" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug involving Google proxy checking." + Environment.NewLine);
            txtChanges.AppendText("- The Proxy Booster/URL Manager add-on now lets you specify a larger number for the pruning threshold." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // Each entry gets its own AppendText call, so the order of the calls inside a block is
            // the order of its bullet lines.
            txtChanges.AppendText("1.0.0.76" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Proxy testing and URL manager pruning bug fixes." + Environment.NewLine);
            txtChanges.AppendText("- URLs will now be sorted after being pruned, with URLs yielding the most proxies ranking highest." + Environment.NewLine);
            txtChanges.AppendText("- A tooltip will now be displayed when proxy testing completes." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.75" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Bug fix (proxy scraping)." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.74" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added an option to limit the maximum number of proxies scraped from one URL. (Configure -> Proxy Fetching URLs)" + Environment.NewLine);
            txtChanges.AppendText("- Added buttons to re-arrange URLs in the Proxy Fetching URLs list." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug involving excessive CPU consumption during URL scraping." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.73" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug involving accidental erasure of the URL list." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.72" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added a command line option (/clear) and an option in the General configuration window allowing Proxy Multiply to skip loading proxies from the last session when it opens." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a localization issue with number formatting." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.71" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            // Inside the literal, \" is an escape that displays as a double quote, while the
            // single quote needs no escape in a C# string. The displayed text therefore contains
            // both quote characters.
            txtChanges.AppendText("- Anchor links with the non-standard ' character in the HREF parameter (as opposed to \") will now be properly crawled." + Environment.NewLine);
            txtChanges.AppendText("- Added an indicator for number of SOCKS proxies to the proxy list count display (bottom left corner of main window)." + Environment.NewLine);
            // The width figure in this entry is only text; nothing in this form reads or enforces
            // it.
            txtChanges.AppendText("- The main window can no longer be resized to small than 956 width, which will allow all of the menu bar items to be displayed without being hidden." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.70" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Numerous optimizations." + Environment.NewLine);
            txtChanges.AppendText("- Improved 'Export' window to be more feature packed." + Environment.NewLine);
            txtChanges.AppendText("- The Configure window is now resizable, making it easier to select countries in the country list." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a memory leak. Proxy Multiply should be able to operate indefinitely without problems now." + Environment.NewLine);
            txtChanges.AppendText("- Resolved bugs involving collection modification during enumeration." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.69" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Bug related to date parsing fixed." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.68" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed an error that occurred when writing to the URL manager database and attempting to view it." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug involving proxy list testing." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug relating to proxy list saving when PM is closed." + Environment.NewLine);
            txtChanges.AppendText("- Removed the restriction preventing multiple copies of Proxy Multiply from opening." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.67" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug occurring when Proxy Multiply was closed while testing proxies." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // This is the largest block in the list, with ten entry lines between its dashes and
            // its blank line. Longer blocks just add more AppendText calls in the same shape.
            txtChanges.AppendText("1.0.0.66" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Improved proxy testing efficiency." + Environment.NewLine);
            txtChanges.AppendText("- Added filtering by U.S. state to the Configure -> Country/City menu." + Environment.NewLine);
            txtChanges.AppendText("- Added a speed filter to the Proxy Type menu (main window)." + Environment.NewLine);
            txtChanges.AppendText("- Proxy Multiply is now a digitally signed executable." + Environment.NewLine);
            txtChanges.AppendText("- The proxy list will now persist between executions (opening of the program)." + Environment.NewLine);
            txtChanges.AppendText("- Unknown anonymity HTTP proxies will be automatically deleted by now (it is no longer an option)." + Environment.NewLine);
            txtChanges.AppendText("- Improved authorization mechanisms." + Environment.NewLine);
            txtChanges.AppendText("- Fixed the 'When crawling links, also crawl links on page' option to work with many forums." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug relating to proxy deletion." + Environment.NewLine);
            txtChanges.AppendText("- Fixed checking certain types of private proxies." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.65" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a cross culturization issue (French)." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // Environment.NewLine is the platform's line break, CR LF on Windows, which a
            // multi-line TextBox needs to start a new line. A bare LF would not break the line in
            // that control.
            txtChanges.AppendText("1.0.0.64" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug related to dead proxy file output." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to run automation on start up." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to export the URL list (in the Proxy Booster Add-On) as a CSV file." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.63" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug related to Add-Ons." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.62" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added command line argument support (see the Help window for command information)." + Environment.NewLine);
            txtChanges.AppendText("- Replaced message box notifications of automation file output failure with status text notifications." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to log dead proxies." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to randomize the list of proxies written to file during automation (Configuration -> Automation -> File Output)." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.61" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Introduced the Add-Ons system." + Environment.NewLine);
            txtChanges.AppendText("- Added colors and slow/medium/fast speed indicators to the Speed column of the proxy list window." + Environment.NewLine);
            txtChanges.AppendText("- Fixed an error related to culture-invariant parsing of numbers." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.59" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Proxies will now apply properly for Mozilla Firefox." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

                        // The deeper indentation of this block and the next few has no effect;
                        // these calls run in sequence exactly like the others.
                        txtChanges.AppendText("1.0.0.58" + Environment.NewLine);
                        txtChanges.AppendText("-------" + Environment.NewLine);
                        txtChanges.AppendText("- Fixed an error occurring on Russian systems." + Environment.NewLine);
                        txtChanges.AppendText("- Fixed an error on deleting proxies." + Environment.NewLine);
                        txtChanges.AppendText(Environment.NewLine);

                    txtChanges.AppendText("1.0.0.57" + Environment.NewLine);
                    txtChanges.AppendText("-------" + Environment.NewLine);
                    txtChanges.AppendText("- The configuration option to automatically delete proxies will no longer mysteriously become disabled." + Environment.NewLine);
                    txtChanges.AppendText("- Added tooltip to the Automation section to help reduce user errors in configuration." + Environment.NewLine);
                    txtChanges.AppendText("- Resolved a bug with exporting proxies (null exception)." + Environment.NewLine);
                    txtChanges.AppendText(Environment.NewLine);

                txtChanges.AppendText("1.0.0.56" + Environment.NewLine);
                txtChanges.AppendText("-------" + Environment.NewLine);
                txtChanges.AppendText("- Fixed a bug with automation not stopping properly." + Environment.NewLine);
                txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.55" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Corrupt configuration files will now be handled and fixed." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.54" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The 'Stop' button works again." + Environment.NewLine);
            txtChanges.AppendText("- Updated proxy leeching for nntime.com's new code." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.53" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The Proxy Type menu will no longer show the configuration menu at random upon being clicked." + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug with automation scraping proxies non-stop." + Environment.NewLine);
            txtChanges.AppendText("- Added an 'Export' button to the proxy list right-click menu." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.52" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added a 'Transparent only' proxy type to the main window Proxy Type." + Environment.NewLine);
            txtChanges.AppendText("- Added Twitter proxy filtering to main window Proxy Type menu." + Environment.NewLine);
            txtChanges.AppendText("- Added a search box to the main window." + Environment.NewLine);
            txtChanges.AppendText("- Added counters for Transparent and Elite proxies to the main window." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // Menu paths written with "->" in entries are plain text. They are not links, and
            // nothing in this form navigates to them.
            txtChanges.AppendText("1.0.0.51" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added the option to exclude ports from proxy scraping (Configuration -> Port Filtering)." + Environment.NewLine);
            txtChanges.AppendText("- Proxy Multiply will now automatically test the initially scraped proxies after harvesting from the default leech list." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to always test proxies after harvesting them and before continuing to scrape search engines (Configuration -> General)." + Environment.NewLine);
            txtChanges.AppendText("- Added an option to disable search engine scraping after the initial proxy scrape (Configuration -> General)." + Environment.NewLine);
            txtChanges.AppendText("- Added YouTube and TicketMaster proxy filtering to main window Proxy Type menu." + Environment.NewLine);
            txtChanges.AppendText("- Added checkboxes for enabled/selected proxy type in main window Proxy Type menu." + Environment.NewLine);
            txtChanges.AppendText("- Automation will now export the text file or send an e-mail after every proxy test cycle rather than only after finishing its automation cycle." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.50" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added a button to assign the active proxy for Mozilla Firefox." + Environment.NewLine);
            txtChanges.AppendText("- Added a new proxy filter type (Ultimate Niche Finder)." + Environment.NewLine);
            txtChanges.AppendText("- Improved IP resolution for proxy testing." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.49" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added a button to the Help window to reach the comprehensive help manual." + Environment.NewLine);
            txtChanges.AppendText("- Added an e-mail sign up invitation for new trial users." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // The dashed line under every header is the same seven-character literal and does not
            // change with the header's length.
            txtChanges.AppendText("1.0.0.48" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added a quick button to switch proxy types, removed the automation button." + Environment.NewLine);
            txtChanges.AppendText("- Button added to Configuration -> Proxy Fetching URLs to clear the URL list entirely." + Environment.NewLine);
            txtChanges.AppendText("- URL crawling greatly improved to scrape many new types of proxy websites." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.47" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Updated the Google ability of proxy checking to reflect a change in Google search results." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.46" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Clarified the help dialog." + Environment.NewLine);
            txtChanges.AppendText("- Added an 'Automation' button to the main form for quick access." + Environment.NewLine);
            txtChanges.AppendText("- Private proxy credentials code modification." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.45" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The 'Check against specific URL' option of the HTTP Proxy Testing configuration section is working properly again." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.44" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed column sorting for the region/city columns." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.43" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added the option to test city/region of proxies." + Environment.NewLine);
            txtChanges.AppendText("- Clarified the country testing option of the Configuration menu." + Environment.NewLine);
            txtChanges.AppendText("- Added a button to export the proxy URL list from the Proxy Fetching URLs section of the Configuration menu." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.42" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added the option to execute a file or script after automation. Open the Configuration window and look for the new section under Automation." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.41" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Code maintenance." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.40" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- HTTP proxies will now test properly as high anonymous elite again." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.39" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added support for checking HTTP proxies with IP:Port:username:password format." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.38" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Bug fix with freezing." + Environment.NewLine);
            txtChanges.AppendText("- Proxy checking should be more reliable now." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.37" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The proxy selected as 'Active' will now be highlighted in the proxy list." + Environment.NewLine);
            txtChanges.AppendText("- Bug fix related to proxy list." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.36" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Bug fix related to URL parsing of the specific HTTP test." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.35" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added two more search engines to the harvesting function." + Environment.NewLine);
            txtChanges.AppendText("- Added a feature to check HTTP proxies against a specific URL." + Environment.NewLine);
            txtChanges.AppendText("- The proxy list limit size is now more precise if enabled." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.34" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Proxy count bug fix." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // A block with a single entry still takes four calls: the header, the dashes, the
            // entry and the separator.
            txtChanges.AppendText("1.0.0.33" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug related to proxy fetching." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            // Parentheses, periods and apostrophes in entries are literal characters. Only a
            // double quote or a backslash would need escaping in these strings.
            txtChanges.AppendText("1.0.0.32" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- When sorting the proxy list, items with empty results for the sort column (e.g. no tested speed if sorting by speed) will sort to the bottom of the list automatically." + Environment.NewLine);
            txtChanges.AppendText("- In an effort to conserve system resources, PM now only re-sorts the list when the columns are clicked. Re-sorting the list every time new proxies are added is extremely resource intensive." + Environment.NewLine);
            txtChanges.AppendText("- The DELETE key now removes proxies selected in the proxy list." + Environment.NewLine);
            txtChanges.AppendText("- Proxy list management improvement (code efficiency). Proxy Multiply uses less memory now." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.31" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug involving automation file output." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.30" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added ability to filter by country." + Environment.NewLine);
            txtChanges.AppendText("- Added ability to output to CSV file during automation." + Environment.NewLine);
            txtChanges.AppendText("- Added ability to blacklist URLs from being crawled (including wildcard support!)." + Environment.NewLine);
            txtChanges.AppendText("- Heavy program optimization. Proxy Multiply should be much less resource intensive now and operate significantly faster." + Environment.NewLine);
            txtChanges.AppendText("- Added a button to reload the default URL list maintained by Proxy Multiply, just in case you accidentally delete all of your URLs." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.29" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Gradient removed on main form." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

                txtChanges.AppendText("1.0.0.28" + Environment.NewLine);
                txtChanges.AppendText("-------" + Environment.NewLine);
                txtChanges.AppendText("- Fixed a bug introduced last version that prevented the 'Stop' button from working properly while fetching proxies." + Environment.NewLine);
                txtChanges.AppendText("- Automation now works properly with a size limit configured for the proxy list." + Environment.NewLine);
                txtChanges.AppendText(Environment.NewLine);

                txtChanges.AppendText("1.0.0.27" + Environment.NewLine);
                txtChanges.AppendText("-------" + Environment.NewLine);
                txtChanges.AppendText("- Code maintenance." + Environment.NewLine);
                txtChanges.AppendText(Environment.NewLine);

                // Key combinations named in entries are only text. The only shortcut this form
                // defines is Escape, through CancelButton.
                txtChanges.AppendText("1.0.0.26" + Environment.NewLine);
                txtChanges.AppendText("-------" + Environment.NewLine);
                txtChanges.AppendText("- The initial proxy fetching from your pre-configured URLs, which only occurs if your proxy list is empty, should be much faster now." + Environment.NewLine);
                txtChanges.AppendText("- Added hotkeys to save (CTRL+S), load proxies (CTRL+O or CTRL+I), and test all proxies (CTRL+T)." + Environment.NewLine);
                txtChanges.AppendText("- Added ability to automatically test the proxy judge and load a new one if it is dead." + Environment.NewLine);
                txtChanges.AppendText(Environment.NewLine);

                txtChanges.AppendText("1.0.0.25" + Environment.NewLine);
                txtChanges.AppendText("-------" + Environment.NewLine);
                txtChanges.AppendText("- Added ability to check if proxies are Google search enabled." + Environment.NewLine);
                txtChanges.AppendText("- Added ability to upload the proxy list to an FTP server as part of the automation process." + Environment.NewLine);
                txtChanges.AppendText("- Added ability to export the proxy list as a CSV file with speed, country, etc." + Environment.NewLine);
                txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.23" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The default proxy judge supplied with PM was taken offline. A new one will be configured for you if you were using the default judge." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.22" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed a bug with the GeoIP file." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.21" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Small change to proxy testing code." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.20" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Pressing CTRL+C with proxies selected will now copy the proxies to the clipboard rather than requiring a right click and selecting 'Copy'." + Environment.NewLine);
            txtChanges.AppendText("- A button to open the config directory was added to the help form to assist with corrupted config files." + Environment.NewLine);
            txtChanges.AppendText("- The 'avoid re-testing proxies that were tested within last X minutes' option has been relocated to the General testing screen because it applies to both HTTP and SOCKS proxy testing." + Environment.NewLine);
            txtChanges.AppendText("- Your auth key will now properly fill in the about window if you are a lifetime user." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.19" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Users can now 'Like' Proxy Multiply on Facebook for a free 7 day addition to their trial period!" + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.18" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- If the proxy list is set to be sorted, the sort order will apply to newly added proxies as well." + Environment.NewLine);
            txtChanges.AppendText("- GeoIP file will now perform a check for corruption." + Environment.NewLine);
            txtChanges.AppendText("- URL list for proxy fetching will now perform a check for corruption." + Environment.NewLine);
            txtChanges.AppendText("- The Import window will no longer clear your proxy list if you didn't import anything." + Environment.NewLine);
            txtChanges.AppendText("- The 'limit proxy list' feature is now more precise." + Environment.NewLine);
            txtChanges.AppendText("- The 'View URLs for proxy fetching' option will now work properly if a proxy list size limit is enabled." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

            txtChanges.AppendText("1.0.0.17" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- SOCKS5 proxy testing has been fixed." + Environment.NewLine);
            txtChanges.AppendText("- The proxy list will now properly remove bad/dead/untested proxies if anonymity checking of HTTP proxy testing is disabled." + Environment.NewLine);
            txtChanges.AppendText("- Proxy leeching will now stop immediately after clicking 'Stop' rather than letting the remaining threads finish." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.16" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Automation has been implemented. Proxy Multiply can now automatically maintain a proxy list of set size, update a proxy list with proxies, and e-mail a list of proxies." + Environment.NewLine);
            txtChanges.AppendText("- The proxy list will no longer flicker." + Environment.NewLine);
            txtChanges.AppendText("- HTTP proxy testing has been greatly improved." + Environment.NewLine);
            txtChanges.AppendText("- The number of threads is now able to be truly set rather than allow .NET to manage the threads." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.15" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- The search method to find additional proxies has been reworked and improved." + Environment.NewLine);
            txtChanges.AppendText("- The 'set active proxy' button has had an additional feature added to it (clear active proxy)." + Environment.NewLine);
            // The ">50,000" text is a fixed literal, not a number formatted by culture, so it
            // reads the same under every system locale.
            txtChanges.AppendText("- Column sorting of proxy list improved (arrows added, sorting fixed) and the proxy list should be able to handle lists >50,000 better." + Environment.NewLine);
            txtChanges.AppendText("- Main form is now resizable." + Environment.NewLine);
            txtChanges.AppendText("- Automation will follow in the next update." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.14" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added option to automatically filter HTTP proxies based on anonymity (see HTTP testing window)." + Environment.NewLine);
            txtChanges.AppendText("- Added option to automatically delete dead proxies (see general window)." + Environment.NewLine);
            txtChanges.AppendText("- Proxy fetching from leech URLs should be more consistent now." + Environment.NewLine);
            txtChanges.AppendText("- User agent strings are now randomized. If you are experiencing slow or no search results from the process where PM 'searches the web for more proxies using X proxy as a search basis', you may be IP banned from the search service and need to change your IP." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.13" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Program completely reworked (improved) in terms of functionality." + Environment.NewLine);
            txtChanges.AppendText("- Your IP will now be checked prior to proxy testing to eliminate false positive 'high anonymous' proxies." + Environment.NewLine);
            txtChanges.AppendText("- The 'stop' button will now actually stop proxy fetching." + Environment.NewLine);
            txtChanges.AppendText("- Fixed an issue with blank leech URL viewing forms creating themselves." + Environment.NewLine);
            txtChanges.AppendText("- Added a button to the leech URL viewing form to add leech URLs found while using the program to your leech list." + Environment.NewLine);
            txtChanges.AppendText("- Help dialog redesigned to support the new program style." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.11" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed the option to view URLs after performing a URL crawl." + Environment.NewLine);
            txtChanges.AppendText("- Added the option to load a text file with URLs into the Proxy Fetching URLs configuration dialog window." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.10" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added an option to recursively crawl pages in the general settings page of the Configuration window. Enabling this will produce more proxies but is more bandwidth intensive." + Environment.NewLine);
            txtChanges.AppendText("- Added a 'Still having trouble?' link to the Help window." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.9" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Misc maintenance updates." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        txtChanges.AppendText("1.0.0.8" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Added the ability to customize the Fetch Fresh Proxy URLs." + Environment.NewLine);
            txtChanges.AppendText(Environment.NewLine);

        // The last block ends without the blank separator line. To add an older block below it,
        // append an Environment.NewLine first so the separator pattern still holds.
        txtChanges.AppendText("1.0.0.7" + Environment.NewLine);
            txtChanges.AppendText("-------" + Environment.NewLine);
            txtChanges.AppendText("- Fixed the ability to import proxies via file." + Environment.NewLine);
            txtChanges.AppendText("- Added sort capabilities to the main proxy list." + Environment.NewLine);
        }

        /// <summary>
        /// Passes a web address string to Process.Start, which opens it through shell execution
        /// (the default on .NET Framework) in whatever handler is registered for that scheme. The
        /// About form stays open while this happens.
        /// </summary>
        private void pictureBox1_Click(object sender, EventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.bramblelabs.example");
        }

        /// <summary>
        /// When the form is shown modally, the button's DialogResult already ends the dialog, and
        /// this Close call has the same effect. When the form is shown with Show, this call is what
        /// closes it.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// disposing is true for an explicit Dispose call and false when called from the finalizer,
        /// and managed objects such as the container may be touched only in the true case.
        /// components is never assigned in this class, so only the base call does any work.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            // Runs in both cases and has to run, because the base Form releases its window handle
            // and the controls in its Controls collection, including the text boxes and the
            // picture box.
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-generated layout that creates all nine controls, sets their absolute positions
        /// and sizes in pixels, wires the two Click handlers and adds the controls to the form.
        /// Because Controls.Add puts the first control added at the front of the z-order, btnClose
        /// sits on top. SuspendLayout, then ResumeLayout(false) followed by PerformLayout, batch
        /// all layout into one pass, and BeginInit/EndInit let the picture box finish its setup
        /// after its properties are set. AutoScaleMode.Font with 7x14 dimensions scales the whole
        /// form when the Tahoma 9-point font measures differently on the running system.
        /// </summary>
        private void InitializeComponent()
        {
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblCopy = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.txtChanges = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.txtKey = new System.Windows.Forms.TextBox();
            this.btnClose = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::Proxy_Multiply.Properties.Resources.logo1;
            this.pictureBox1.Location = new System.Drawing.Point(14, 13);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(183, 63);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            this.pictureBox1.Click += new System.EventHandler(this.pictureBox1_Click);
            // 
            // lblVersion
            // 
            this.lblVersion.AutoSize = true;
            this.lblVersion.Location = new System.Drawing.Point(216, 13);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(81, 14);
            this.lblVersion.TabIndex = 1;
            this.lblVersion.Text = "Proxy Multiply";
            // 
            // lblCopy
            // 
            this.lblCopy.AutoSize = true;
            this.lblCopy.Location = new System.Drawing.Point(216, 37);
            this.lblCopy.Name = "lblCopy";
            this.lblCopy.Size = new System.Drawing.Size(189, 14);
            this.lblCopy.TabIndex = 2;
            this.lblCopy.Text = "Copyright © Bramble Labs 2011-";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(216, 62);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(320, 14);
            this.label2.TabIndex = 3;
            this.label2.Text = "Find thousands of proxies in minutes using Proxy Multiply.";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(11, 91);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(79, 14);
            this.label1.TabIndex = 4;
            this.label1.Text = "What\'s new?";
            // 
            // txtChanges
            // 
            this.txtChanges.Location = new System.Drawing.Point(97, 88);
            this.txtChanges.Multiline = true;
            this.txtChanges.Name = "txtChanges";
            this.txtChanges.ReadOnly = true;
            this.txtChanges.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtChanges.Size = new System.Drawing.Size(519, 120);
            this.txtChanges.TabIndex = 5;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(94, 217);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(96, 14);
            this.label3.TabIndex = 6;
            this.label3.Text = "Your auth key is";
            // 
            // txtKey
            // 
            this.txtKey.Location = new System.Drawing.Point(196, 214);
            this.txtKey.Name = "txtKey";
            this.txtKey.ReadOnly = true;
            this.txtKey.Size = new System.Drawing.Size(273, 22);
            this.txtKey.TabIndex = 7;
            this.txtKey.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(539, 214);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(77, 21);
            this.btnClose.TabIndex = 8;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // frmAbout
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(628, 240);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.txtKey);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.txtChanges);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.lblCopy);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.pictureBox1);
            this.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmAbout";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "About";
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
