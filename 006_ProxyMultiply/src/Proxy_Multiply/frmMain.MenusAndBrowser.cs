/*
 * Handles the main form's automation menu, its Firefox proxy items, proxy export, the tray icon
 * and the embedded browser crawl. When the automation menu opens, its checkmarks are worked out
 * from the HTTP check settings, and its items write those settings back. Two handlers rewrite
 * user.js in every Firefox profile under the roaming application data folder, to set or clear a
 * proxy, and record the result in _ActiveProxy, _SetActiveProxyMozilla and lblActiveProxy. The
 * browser part runs as a loop: wbProxies_DocumentCompleted pulls ip:port strings from each loaded
 * page into ListProxies and starts tmrWebBrowser, whose tick drops the finished URL from
 * _ToCrawlWbUrls and navigates to the next one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using Proxy_Multiply.Properties;
using Timer = System.Windows.Forms.Timer;

namespace Proxy_Multiply
{
    public partial class frmMain
    {
        /// <summary>
        /// Runs on mouse down, before the menu is shown, so every checkmark reflects the current
        /// Settings.Default values. The marks are recomputed on each open rather than stored, so a
        /// setting changed anywhere else shows up the next time the menu opens.
        /// </summary>
        private void toolStripMenuAutomation_MouseDown(object sender, MouseEventArgs e)
        {
            // The all-purpose item is checked only when anonymity checking is turned off.
            proxiesForAllPurposes.Checked = false == Settings.Default.HTTP_CheckAnon;

            // HTTP_Timeout is sorted into four speed items: up to 1, up to 3, up to 7, and above
            // 7. For example, a timeout of 5 fails the first two tests and checks only the 7 item.
            // The speed click handlers store 1, 3, 7 and 25, and each value lands in its own
            // bucket.
            if (Settings.Default.HTTP_Timeout <= 1)
            {
                fastProxiesOnlyToolStripMenuItem.Checked = true;
                mediumOrBetterToolStripMenuItem.Checked = false;
                slow7SecOrBetterToolStripMenuItem.Checked = false;
                otherSpeedPreferenceToolStripMenuItem.Checked = false;
            }
            else if (Settings.Default.HTTP_Timeout <= 3)
            {
                fastProxiesOnlyToolStripMenuItem.Checked = false;
                mediumOrBetterToolStripMenuItem.Checked = true;
                slow7SecOrBetterToolStripMenuItem.Checked = false;
                otherSpeedPreferenceToolStripMenuItem.Checked = false;
            }
            else if (Settings.Default.HTTP_Timeout <= 7)
            {
                fastProxiesOnlyToolStripMenuItem.Checked = false;
                mediumOrBetterToolStripMenuItem.Checked = false;
                slow7SecOrBetterToolStripMenuItem.Checked = true;
                otherSpeedPreferenceToolStripMenuItem.Checked = false;
            }
            else
            {
                otherSpeedPreferenceToolStripMenuItem.Checked = true;
                fastProxiesOnlyToolStripMenuItem.Checked = false;
                mediumOrBetterToolStripMenuItem.Checked = false;
                slow7SecOrBetterToolStripMenuItem.Checked = false;
            }

            // Both Google flags must be on. The niche finder item copies this state, so the two
            // items are always checked or unchecked together.
            proxiesForScrapebox.Checked = Settings.Default.HTTP_CheckGoogle && Settings.Default.HTTP_AutoDeleteGoogleDisabled;
            proxiesForUltimateNicheFinderGoogleEnabledToolStripMenuItem.Checked = proxiesForScrapebox.Checked;

            // This item matches whenever anonymity checking runs with the unknown and transparent
            // delete flags on, whatever the anonymous delete flag is. So it shows checked
            // alongside whichever of the anonymous-only or elite items applies.
            proxiesForNhSeo.Checked = Settings.Default.HTTP_CheckAnon &&
            Settings.Default.HTTP_AutoDeleteUnknown && Settings.Default.HTTP_AutoDeleteTrans;
            // Each anonymity item is checked from its own mix of the delete flags, and the mixes
            // exclude each other, so at most one of the three shows as checked.
            anonProxiesOnly.Checked = Settings.Default.HTTP_CheckAnon && !Settings.Default.HTTP_AutoDeleteAnon && Settings.Default.HTTP_AutoDeleteUnknown &&
            Settings.Default.HTTP_AutoDeleteTrans;
            // Transparent-only also needs HTTP_AutoDeleteUnknown. The transparent click handler
            // does not set that flag, so after that click this item shows checked only if unknown
            // deletion was already on.
            transparentProxiesOnlyToolStripMenuItem.Checked = Settings.Default.HTTP_CheckAnon && Settings.Default.HTTP_AutoDeleteAnon &&
               Settings.Default.HTTP_AutoDeleteUnknown && !Settings.Default.HTTP_AutoDeleteTrans;
            eliteProxiesOnly.Checked = Settings.Default.HTTP_CheckAnon && Settings.Default.HTTP_AutoDeleteAnon &&
            Settings.Default.HTTP_AutoDeleteUnknown && Settings.Default.HTTP_AutoDeleteTrans;

            // Checked when no target-site check is configured. Each of the three site items below
            // also needs the exact URL and content strings its click handler stores, compared
            // ordinally, so a URL that differs by case or by a trailing slash leaves all three
            // unchecked.
            proxiesForAllWebsitesToolStripMenuItem.Checked = false == Settings.Default.HTTP_CheckAgainstUrl;

            youTubeEnabledProxiesToolStripMenuItem.Checked =
                Settings.Default.HTTP_CheckAgainstUrl && Settings.Default.HTTP_CheckAgainstUrl_Url.Equals("http://www.youtube.com", StringComparison.Ordinal) &&
                Settings.Default.HTTP_CheckAgainstUrl_Content.Equals("YouTube", StringComparison.Ordinal);

            ticketMasterEnabledProxiesToolStripMenuItem.Checked = Settings.Default.HTTP_CheckAgainstUrl && Settings.Default.HTTP_CheckAgainstUrl_Url.Equals("http://www.ticketmaster.com", StringComparison.Ordinal) &&
               Settings.Default.HTTP_CheckAgainstUrl_Content.Equals("tickets", StringComparison.Ordinal);

            twitterEnabledProxiesToolStripMenuItem.Checked = Settings.Default.HTTP_CheckAgainstUrl && Settings.Default.HTTP_CheckAgainstUrl_Url.Equals("https://twitter.com/", StringComparison.Ordinal) &&
              Settings.Default.HTTP_CheckAgainstUrl_Content.Equals("Twitter", StringComparison.Ordinal);

            contextMenuStripGetProxies.Show(PointToScreen(new Point(e.X, e.Y)));
        }

        /// <summary>
        /// Points every Firefox profile at the first selected proxy; only SelectedIndices[0] is
        /// used even when several rows are selected. The address is split on ':' with part 0 as
        /// host and part 1 as port, so "a:3128" gives host "a" and port 3128. An address without a
        /// colon throws while the prefs are built, and the catch below reports it.
        /// </summary>
        private void useProxyInMozillaFirefoxToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (lvProxies.SelectedIndices.Count == 0)
            {
                MessageBox.Show("You must select a proxy.", "No proxy selected",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Hand);
            }
            else
            {
                string proxyStr = ListProxies.GetProxyAt(lvProxies.SelectedIndices[0]).Address;
                string folder =
                        Path.Combine(
                                     Environment.GetFolderPath(
                                                               Environment.SpecialFolder.
                                                                   ApplicationData),
                                     "Mozilla\\Firefox\\Profiles");
                // Only the current user's roaming Firefox profile folder is searched. If it is
                // absent, nothing is written and the user is told no installation was found.
                if (Directory.Exists(folder))
                {
                    try
                    {
                        // Every subfolder is treated as a profile. A non-empty user.js is merged,
                        // an empty one is overwritten, and a profile without user.js gets a new
                        // file from the block after the if.
                        string[] profiles = Directory.GetDirectories(folder);
                        foreach (string profile in profiles)
                        {
                            if (File.Exists(Path.Combine(profile, "user.js")))
                            {
                                string content = null;
                                using (
                                    TextReader tr = new StreamReader(Path.Combine(profile,
                                                                                  "user.js")))
                                {
                                    content = tr.ReadToEnd();
                                }
                                // An empty file is replaced outright with the full set of proxy
                                // prefs. Any other file goes through the merge path below.
                                if (string.IsNullOrWhiteSpace(content))
                                {
                                    using (
                                        TextWriter tw = new StreamWriter(Path.Combine(profile, "user.js"),
                                                                         false))
                                    {
                                        // Prefs use user_pref syntax, with the host as a quoted
                                        // string and the port as a bare number.
                                        tw.WriteLine("user_pref(\"network.proxy.http\", \"" +
                                                     proxyStr.Split(':')[0] + "\");");
                                        tw.WriteLine("user_pref(\"network.proxy.http_port\", " +
                                                     proxyStr.Split(':')[1] + ");");
                                        tw.WriteLine("user_pref(\"network.proxy.type\", 1);");
                                        tw.WriteLine("user_pref(\"network.proxy.ftp\", \"" +
                                                     proxyStr.Split(':')[0] + "\");");
                                        tw.WriteLine("user_pref(\"network.proxy.ftp_port\", " +
                                                     proxyStr.Split(':')[1] + ");");
                                        tw.WriteLine("user_pref(\"network.proxy.socks\", \"" +
                                                     proxyStr.Split(':')[0] + "\");");
                                        tw.WriteLine("user_pref(\"network.proxy.socks_port\", " +
                                                     proxyStr.Split(':')[1] + ");");
                                        tw.WriteLine("user_pref(\"network.proxy.ssl\", \"" +
                                                     proxyStr.Split(':')[0] + "\");");

                                        tw.WriteLine("user_pref(\"network.proxy.ssl_port\", " +
                                                     proxyStr.Split(':')[1] + ");");
                                        tw.WriteLine(
                                                     "user_pref(\"network.proxy.share_proxy_settings\", true);");
                                    }
                                    // This profile's file is already complete, so the merge path
                                    // is skipped.
                                    continue;
                                }
                                // Each proxy pref missing from the file gets a line of its own,
                                // which the branches below fill in.
                                foreach (string key in new[] { "network.proxy.type", "network.proxy.http_port", "network.proxy.http\"", "network.proxy.socks_port", "network.proxy.socks\"", "network.proxy.ftp_port", "network.proxy.ftp\"", "network.proxy.ssl_port", "network.proxy.ssl\"", "share_proxy_settings" })
                                    if (false == content.Contains(key))
                                        content += Environment.NewLine + key;
                                // The trailing quote on the host keys stops network.proxy.http
                                // from matching a network.proxy.http_port line, and the same holds
                                // for socks, ftp and ssl. A bare key appended above, such as
                                // network.proxy.http", falls into its own branch below and is
                                // replaced by a full user_pref line. Opening the writer empties
                                // the file, so this happens only after content has been read and
                                // extended.
                                using (TextWriter tw = new StreamWriter(Path.Combine(profile, "user.js"), false))
                                {
                                    string allText = string.Empty;
                                    // RemoveEmptyEntries drops blank lines, so the rewritten file
                                    // has none. Any line that merely contains a key is replaced
                                    // whole, including a commented-out one.
                                    foreach (string currentLine in content.Split(new[] { "\r", "\n", "\r\n" }, StringSplitOptions.RemoveEmptyEntries))
                                    {
                                        // Each branch rewrites the line that holds its key. The
                                        // branches are tried in order, and only the first one taken
                                        // rewrites the line.
                                        if (false == string.IsNullOrEmpty(currentLine) &&
                                            currentLine.Contains("network.proxy.type"))
                                        {
                                            // In Firefox, type 1 selects manual proxy
                                            // configuration.
                                            allText += "user_pref(\"network.proxy.type\", 1);" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.http_port"))
                                        {
                                            allText += "user_pref(\"network.proxy.http_port\", " +
                                                       proxyStr.Split(':')[1] + ");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.http\""))
                                        {
                                            allText += "user_pref(\"network.proxy.http\", \"" +
                                                       proxyStr.Split(':')[0] + "\");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.socks_port"))
                                        {
                                            allText += "user_pref(\"network.proxy.socks_port\", " +
                                                       proxyStr.Split(':')[1] + ");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.socks\""))
                                        {
                                            allText += "user_pref(\"network.proxy.socks\", \"" +
                                                       proxyStr.Split(':')[0] + "\");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.ftp_port"))
                                        {
                                            allText += "user_pref(\"network.proxy.ftp_port\", " +
                                                       proxyStr.Split(':')[1] + ");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.ftp\""))
                                        {
                                            allText += "user_pref(\"network.proxy.ftp\", \"" +
                                                       proxyStr.Split(':')[0] + "\");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.ssl_port"))
                                        {
                                            allText += "user_pref(\"network.proxy.ssl_port\", " +
                                                       proxyStr.Split(':')[1] + ");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.ssl\""))
                                        {
                                            allText += "user_pref(\"network.proxy.ssl\", \"" +
                                                       proxyStr.Split(':')[0] + "\");" +
                                                       Environment.NewLine;
                                        }

                                        else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("share_proxy_settings"))
                                        {
                                            allText += "user_pref(\"network.proxy.share_proxy_settings\", true);" +
                                                       Environment.NewLine;
                                        }

                                        else
                                        {
                                            // Lines that hold no proxy key are copied unchanged,
                                            // so the user's other prefs survive the rewrite.
                                            allText += currentLine + Environment.NewLine;
                                        }
                                    }

                                    tw.Write(allText);
                                }
                                // The merged profile is done, so the create-new-file block below
                                // is skipped.
                                continue;
                            }
                            // Reached only when the profile has no user.js. The new file gets the
                            // same prefs as in the empty-file case.
                            using (
                                TextWriter tw = new StreamWriter(Path.Combine(profile, "user.js"),
                                                                 false))
                            {
                                tw.WriteLine("user_pref(\"network.proxy.http\", \"" +
                                             proxyStr.Split(':')[0] + "\");");
                                tw.WriteLine("user_pref(\"network.proxy.http_port\", " +
                                             proxyStr.Split(':')[1] + ");");
                                tw.WriteLine("user_pref(\"network.proxy.type\", 1);");
                                tw.WriteLine("user_pref(\"network.proxy.ftp\", \"" +
                                             proxyStr.Split(':')[0] + "\");");
                                tw.WriteLine("user_pref(\"network.proxy.ftp_port\", " +
                                             proxyStr.Split(':')[1] + ");");
                                tw.WriteLine("user_pref(\"network.proxy.socks\", \"" +
                                             proxyStr.Split(':')[0] + "\");");
                                tw.WriteLine("user_pref(\"network.proxy.socks_port\", " +
                                             proxyStr.Split(':')[1] + ");");
                                tw.WriteLine("user_pref(\"network.proxy.ssl\", \"" +
                                             proxyStr.Split(':')[0] + "\");");

                                tw.WriteLine("user_pref(\"network.proxy.ssl_port\", " +
                                             proxyStr.Split(':')[1] + ");");
                                tw.WriteLine("user_pref(\"network.proxy.share_proxy_settings\", true);");
                            }
                        }
                        // The success message and the state updates run once, after all profiles
                        // are written. If any profile throws, the catch runs instead: profiles
                        // written before it keep the new prefs, while the label and fields keep
                        // their old values.
                        MessageBox.Show(
                                        "Change successful. You must restart Mozilla for the changes to take effect.",
                                        "Success",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Asterisk);
                        lblActiveProxy.Text = "Current Mozilla Firefox proxy: " + proxyStr;
                        // These two fields record the browser proxy for the rest of the form, and
                        // the clear handler resets both.
                        _ActiveProxy = proxyStr;
                        _SetActiveProxyMozilla = true;
                    }
                    catch (Exception exception)
                    {
                        MessageBox.Show(
                                        "Sorry, there was an error trying to update your Mozilla proxy.\r\n\r\n" +
                                        exception,
                                        "Error",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    MessageBox.Show(
                                    "Sorry, we were unable to find a Mozilla installation.",
                                    "Unable to find directory",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Hand);
                }
            }
        }

        /// <summary>
        /// Turns the proxy off in every Firefox profile by setting network.proxy.type to 0 and
        /// share_proxy_settings to false. Unlike the set handler, it leaves existing host and port
        /// prefs in place and appends no missing keys, so a user.js without a type line gains none.
        /// A profile without user.js gets a file holding just the two prefs.
        /// </summary>
        private void clearTheProxyInMozillaFirefoxToolStripMenuItem_Click(object sender,
                                                                          EventArgs e)
        {
            string folder =
                    Path.Combine(
                                 Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                 "Mozilla\\Firefox\\Profiles");
            if (Directory.Exists(folder))
            {
                try
                {
                    string[] profiles = Directory.GetDirectories(folder);
                    foreach (string profile in profiles)
                    {
                        if (File.Exists(Path.Combine(profile, "user.js")))
                        {
                            string content = null;
                            using (
                                TextReader tr = new StreamReader(Path.Combine(profile,
                                                                              "user.js")))
                            {
                                content = tr.ReadToEnd();
                            }
                            if (null == content)
                            {
                                throw new Exception();
                            }
                            using (TextWriter tw = new StreamWriter(Path.Combine(profile, "user.js"), false))
                            {
                                string allText = string.Empty;
                                // As in the set handler, blank lines are dropped and any line that
                                // contains one of the two keys is replaced whole.
                                foreach (string currentLine in content.Split(new[] { "\r", "\n", "\r\n" }, StringSplitOptions.RemoveEmptyEntries))
                                {
                                    if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("network.proxy.type"))
                                    {
                                        allText += "user_pref(\"network.proxy.type\", 0);" +
                                                   Environment.NewLine;
                                    }

                                    else if (false == string.IsNullOrEmpty(currentLine) && currentLine.Contains("share_proxy_settings"))
                                    {
                                        allText += "user_pref(\"network.proxy.share_proxy_settings\", false);" +
                                                   Environment.NewLine;
                                    }

                                    else
                                    {
                                        allText += currentLine + Environment.NewLine;
                                    }
                                }

                                tw.Write(allText);
                            }
                        }
                        else
                        {
                            using (TextWriter tw = new StreamWriter(Path.Combine(profile, "user.js"), false))
                            {
                                tw.WriteLine("user_pref(\"network.proxy.type\", 0);");
                                tw.WriteLine("user_pref(\"network.proxy.share_proxy_settings\", false);");
                            }
                        }
                    }
                    // Shown once, after all profiles are written.
                    MessageBox.Show(
                                    "Change successful. You must restart Mozilla for the changes to take effect.",
                                    "Success",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Asterisk);
                    // These resets mirror what the set handler records on success.
                    _SetActiveProxyMozilla = false;
                    _ActiveProxy = string.Empty;
                    lblActiveProxy.Text = "No proxy is being used in your Web Browser.";
                }
                catch (Exception exception)
                {
                    MessageBox.Show(
                                    "Sorry, there was an error trying to update your Mozilla proxy.\r\n\r\n" +
                                    exception,
                                    "Error",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Hand);
                }
            }
            else
            {
                MessageBox.Show(
                                "Sorry, we were unable to find a Mozilla installation.",
                                "Unable to find directory",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Turns on anonymity and Google checks, sets HTTP_AutoDeleteGoogleDisabled and clears the
        /// anonymous and transparent delete flags. Because HTTP_CheckGoogle and
        /// HTTP_AutoDeleteGoogleDisabled both become true, this item and the Scrapebox item show
        /// checked the next time the automation menu opens. The values change in memory only, since
        /// Save is not called here.
        /// </summary>
        private void proxiesForUltimateNicheFinderGoogleEnabledToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_AutoDeleteAnon = false;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = true;
            Settings.Default.HTTP_AutoDeleteTrans = false;
            Settings.Default.HTTP_CheckGoogle = true;
            Settings.Default.HTTP_CheckAnon = true;
        }

        /// <summary>
        /// ShowDialog blocks until the settings form closes, so the dead-proxy value read
        /// afterwards includes any change made there.
        /// </summary>
        private void viewMyCurrentProxyFilteringOptionsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            frmSettings frmS = new frmSettings(4);
            frmS.ShowDialog();
            _originalDeadProxyDeleteValue = Settings.Default.AutoDeleteDeadProxies;
        }

        /// <summary>
        /// Stores the exact URL and content strings the automation menu compares against, so this
        /// item shows checked on the next open, and Save persists them.
        /// </summary>
        private void youTubeEnabledProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_CheckAgainstUrl = true;
            Settings.Default.HTTP_CheckAgainstUrl_Url = "http://www.youtube.com";
            Settings.Default.HTTP_CheckAgainstUrl_Content = "YouTube";
            Settings.Default.Save();
        }

        private void ticketMasterEnabledProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_CheckAgainstUrl = true;
            Settings.Default.HTTP_CheckAgainstUrl_Url = "http://www.ticketmaster.com";
            Settings.Default.HTTP_CheckAgainstUrl_Content = "tickets";
            Settings.Default.Save();
        }

        /// <summary>
        /// Clearing this one flag unchecks all three site items, since each needs
        /// HTTP_CheckAgainstUrl. The stored URL and content are kept.
        /// </summary>
        private void proxiesForAllWebsitesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_CheckAgainstUrl = false;
        }

        private void twitterEnabledProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_CheckAgainstUrl = true;
            Settings.Default.HTTP_CheckAgainstUrl_Url = "https://twitter.com/";
            Settings.Default.HTTP_CheckAgainstUrl_Content = "Twitter";
            Settings.Default.Save();
        }

        /// <summary>
        /// Sets the anonymous delete flag and clears the transparent and Google-disabled ones,
        /// leaving HTTP_AutoDeleteUnknown unchanged. With AutoDeleteAnon on, the anonymous-only and
        /// elite items both show unchecked on the next menu open.
        /// </summary>
        private void transparentProxiesOnlyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_AutoDeleteAnon = true;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = false;
            Settings.Default.HTTP_AutoDeleteTrans = false;
            Settings.Default.HTTP_CheckAnon = true;
        }

        /// <summary>
        /// Writes the selected rows as one address per line or as quoted CSV with a header row. Yes
        /// picks the plain format, No picks CSV, and Cancel returns before any dialog or file is
        /// touched.
        /// </summary>
        private void exportSelectedProxysToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (lvProxies.SelectedIndices.Count == 0)
                return;

            bool isSimpleFormat = true;

            DialogResult formatResult = MessageBox.Show(
            "Do you want to export proxies in the standard proxy:port format?\r\n\r\nSelecting no will export ALL relevant information including country, speed, etc, in CSV (comma delimited) format.",
            "Export as CSV?",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button1);

            if (formatResult == DialogResult.Cancel)
            {
                return;
            }
            else if (formatResult == DialogResult.No)
            {
                isSimpleFormat = false;
            }


            SaveFileDialog saveFileDialog = new SaveFileDialog();
            // The filter and default extension follow the chosen format. The suggested file name
            // is Proxies followed by today's date in day-month-year order.
            saveFileDialog.Filter = isSimpleFormat ? "Text files|*.txt" : "CSV files|*.csv";
            saveFileDialog.DefaultExt = isSimpleFormat ? "txt" : "csv";
            saveFileDialog.FileName = "Proxies " + DateTime.Now.ToString("dd-MM-yyyy");
            saveFileDialog.Title = "Save Proxies to File";

            // Selected indices are turned into Proxy objects under the ListProxies lock before the
            // save dialog opens, so rows added or removed while the dialog is up do not change
            // which proxies are exported.
            List<Proxy> proxies = new List<Proxy>();

            lock (typeof(ListProxies))
            {
                foreach (int selectedIndex in lvProxies.SelectedIndices)
                {
                    proxies.Add(ListProxies.GetProxyAt(selectedIndex));
                }
            }

            if (saveFileDialog.ShowDialog() == DialogResult.OK)
            {
                if (saveFileDialog.FileName != "")
                {
                    using (TextWriter tw = File.CreateText(saveFileDialog.FileName))
                    {
                        if (!isSimpleFormat)
                        {
                            // Each CSV field is wrapped in double quotes, so a row reads
                            // "address","speed","type","country","status","last checked", with
                            // each value taken from the Proxy property's string form.
                            tw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Status\",\"Last Checked\"");
                        }
                        // The lock is taken again while fields are read, so these reads are
                        // serialized with any other code that locks on the ListProxies type.
                        lock (typeof(ListProxies))
                        {
                            foreach (Proxy proxy in proxies)
                            {
                                if (isSimpleFormat)
                                {
                                    tw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    tw.WriteLine("\"" + proxy.Address + "\",\"" + proxy.Speed + "\",\"" + proxy.Type + "\",\"" + proxy.Country + "\",\"" + proxy.Status + "\",\"" + proxy.LastChecked + "\"");
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The copy, test, remove and export items are enabled only while at least one row is
        /// selected, and this is checked each time the menu opens.
        /// </summary>
        private void contextMenuStripListview_Opening(object sender, CancelEventArgs e)
        {
            if (lvProxies.SelectedIndices.Count == 0)
            {
                lvContextCopy.Enabled = false;
                lvContextTest.Enabled = false;
                lvContextRemove.Enabled = false;
                exportSelectedProxysToolStripMenuItem.Enabled = false;
            }
            else
            {
                lvContextCopy.Enabled = true;
                lvContextTest.Enabled = true;
                lvContextRemove.Enabled = true;
                exportSelectedProxysToolStripMenuItem.Enabled = true;
            }
        }

        /// <summary>
        /// Opens the help form modally when the title bar help button is clicked.
        /// </summary>
        private void frmMain_HelpButtonClicked(object sender, CancelEventArgs e)
        {
            frmHelp frmH = new frmHelp();
            frmH.ShowDialog();
        }

        /// <summary>
        /// Stores 1, which the automation menu maps back to the fast item. Like the other speed
        /// handlers, this changes the setting in memory without calling Save.
        /// </summary>
        private void fastProxiesOnlyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_Timeout = 1;
        }

        private void mediumOrBetterToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_Timeout = 3;
        }

        private void slow7SecOrBetterToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_Timeout = 7;
        }

        private void otherSpeedPreferenceToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // 25 is above 7, so the automation menu shows the other-speed item for it.
            Settings.Default.HTTP_Timeout = 25;
        }

        /// <summary>
        /// When the form is minimized, restores it from the tray: the icon is hidden, the form is
        /// shown and set back to Normal, and its taskbar button returns. Otherwise the form is just
        /// brought to the front.
        /// </summary>
        private void notifyIcon_BalloonTipClicked(object sender, EventArgs e)
        {
            if (FormWindowState.Minimized == WindowState)
            {
                notifyIcon.Visible = false;
                Show();
                WindowState = FormWindowState.Normal;
                ShowInTaskbar = true;
            }
            else
            {
                Activate();
            }
        }

        /// <summary>
        /// Uses the same restore steps as a balloon click, so clicking the icon or its balloon
        /// behaves the same way.
        /// </summary>
        private void notifyIcon_Click(object sender, EventArgs e)
        {
            if (FormWindowState.Minimized == WindowState)
            {
                notifyIcon.Visible = false;
                Show();
                WindowState = FormWindowState.Normal;
                ShowInTaskbar = true;
            }
            else
            {
                Activate();
            }
        }

        /// <summary>
        /// A one-shot timer: it stops itself on the first tick. The icon stays visible only while
        /// the form is minimized to the tray, where it is the way back to the window; in any other
        /// state it is hidden.
        /// </summary>
        private void tmrHideIcon_Tick(object sender, EventArgs e)
        {
            tmrHideIcon.Stop();
            if (Settings.Default.MinimizeToTray && FormWindowState.Minimized == WindowState)
            {
                return;
            }
            notifyIcon.Visible = false;
        }

        /// <summary>
        /// Runs after each load in wbProxies, collects addresses from the page, then starts
        /// tmrWebBrowser so the crawl moves on. WebBrowser raises this event for frames as well as
        /// the main page. Blank pages and the listed ad and script URLs are therefore skipped
        /// outright, without touching the timer; the tests match substrings of the loaded URL.
        /// </summary>
        private void wbProxies_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            if (e.Url.ToString().Equals("about:blank", StringComparison.OrdinalIgnoreCase) || e.Url.ToString().Contains("googleads") ||
                e.Url.ToString().StartsWith("javascript") || e.Url.ToString().Contains("ak.facebook.com") ||
                e.Url.ToString().Contains("google.com/ads") || e.Url.ToString().Contains("hidemyass") ||
                e.Url.ToString().Contains("doubleclick.net"))
            {
                return;
            }

            try
            {
                // Keys are the ip:port strings found, which also removes duplicates within the
                // page. The value is empty for table-scraped entries and the page URL for regex
                // matches, and it decides how LeechUrl is filled below.
                Dictionary<string, string> allProxies = new Dictionary<string, string>();

                string webpage = wbProxies.Document.Body.OuterText;
                // Counts proxies accepted from this page. It is compared with
                // LimitProxiesPerUrlNumber when LimitProxiesPerUrl is on.
                ushort webpageTotalProxies = 0;


                // These sites are read cell by cell: the HTML is lowercased, split at each closing
                // td tag, and stripped of tags. Every other page is searched as plain text with
                // RegexProxy.
                if (e.Url.ToString().Contains("proxiak.pl") || e.Url.ToString().Contains("incloak.com") ||
                    e.Url.ToString().Contains("cool-proxy.net") || e.Url.ToString().Contains("ninjaproxies.com"))
                {
                    string tempProxyIp = null;

                    List<string> tempAllProxyStrings = new List<string>();
                    string[] allTableCells = wbProxies.Document.Body.OuterHtml.ToLowerInvariant().Split(new[] { "</td>" }, StringSplitOptions.RemoveEmptyEntries);


                    // A cell that RegexIpOnly matches remembers an address, and the next cell with
                    // a run of 1 to 5 digits supplies the port. For an address cell followed by a
                    // cell "8080", the second pass appends ":8080" and keeps the part RegexIpOnly
                    // matches. Cells without digits in between leave the remembered address
                    // waiting. The port test runs before the address test, so a cell is never used
                    // as its own port.
                    foreach (string currentTableCell in allTableCells)
                    {
                        if (Settings.Default.LimitProxiesPerUrl && webpageTotalProxies >= Settings.Default.LimitProxiesPerUrlNumber)
                        {
                            break;
                        }

                        string html = HtmlRemoval.StripTagsCharArray(currentTableCell).Trim();

                        if (false == string.IsNullOrEmpty(tempProxyIp) && Regex.IsMatch(html, "[0-9]{1,5}"))
                        {
                            string tempPort = Regex.Match(html, "[0-9]{1,5}").Value;
                            tempProxyIp += ":" + tempPort;
                            if (RegexIpOnly.IsMatch(tempProxyIp))
                            {
                                tempAllProxyStrings.Add(RegexIpOnly.Match(tempProxyIp).Value);
                            }
                            tempProxyIp = null;
                        }

                        if (RegexIpOnly.IsMatch(html))
                        {
                            tempProxyIp = RegexIpOnly.Match(html).Value;
                        }
                    }

                    // Each collected string must pass the port filter and the duplicate check
                    // before it is counted, and the loop stops once the per-URL limit is reached.
                    foreach (string tempProxyStr in tempAllProxyStrings)
                    {
                        if (ProxyPassesPortFilterRequirements(tempProxyStr) && false == allProxies.ContainsKey(tempProxyStr))
                        {
                            allProxies.Add(tempProxyStr, string.Empty);
                            webpageTotalProxies++;

                            if (Settings.Default.LimitProxiesPerUrl && webpageTotalProxies >= Settings.Default.LimitProxiesPerUrlNumber)
                            {
                                break;
                            }
                        }
                    }
                }

                else
                {
                    // Every RegexProxy match in the body text is tried in order. The abort flags
                    // are checked for each match that passes the port filter, so a stop request
                    // ends the scan early.
                    MatchCollection mcProxiesStock = RegexProxy.Matches(webpage);

                    foreach (Match mProxy in mcProxiesStock)
                    {
                        if (ProxyPassesPortFilterRequirements(mProxy.Value))
                        {
                            if (_AbortFetching || _InternalAbortScraping)
                            {
                                break;
                            }
                            if (false == allProxies.ContainsKey(mProxy.Value))
                            {
                                // Storing the page URL here means LeechUrl and LeechUrl_Parent
                                // both end up as this page's URL below.
                                allProxies.Add(mProxy.Value, e.Url.ToString());
                                webpageTotalProxies++;

                                if (Settings.Default.LimitProxiesPerUrl && webpageTotalProxies >= Settings.Default.LimitProxiesPerUrlNumber)
                                {
                                    break;
                                }
                            }
                        }
                    }
                }

                // Adds the collected proxies to ListProxies and stops early if fetching is
                // aborted. Duplicates against the existing list are left to TryAddProxy.
                foreach (string proxy in allProxies.Keys)
                {
                    if (_AbortFetching || _InternalAbortScraping)
                    {
                        break;
                    }

                    // With the URL manager on, a Proxy object is built so that its source URL
                    // travels with it. Otherwise only the address string is passed.
                    if (_utilizeUrlManager) //include proxy history
                    {
                        Proxy currentProxy = new Proxy(proxy);

                        if (allProxies[proxy].Equals(string.Empty))
                        {
                            currentProxy.LeechUrl = e.Url.ToString();
                        }
                        else
                        {
                            currentProxy.LeechUrl = allProxies[proxy];
                            currentProxy.LeechUrl_Parent = e.Url.ToString();
                        }
                        ListProxies.TryAddProxy(currentProxy);
                    }
                    else //do not include...
                    {
                        ListProxies.TryAddProxy(proxy);
                    }
                }
            }
            catch (Exception)
            {
                //we dont want the application to stop simply due to an error in one of the websites which is highly probable...
            }

            // Stop followed by Start restarts the countdown from the full interval, so a later
            // completion, such as another frame, postpones the next navigation instead of letting
            // an earlier countdown fire.
            if (tmrWebBrowser.Enabled)
            {
                tmrWebBrowser.Stop();
            }

            // When the finished page is the head of the crawl list, the next URL loads almost at
            // once. Any other completed URL, such as a redirect target, keeps the current
            // interval, which the tick handler resets to 5000.
            if (e.Url.ToString().Equals(_ToCrawlWbUrls[0], StringComparison.OrdinalIgnoreCase))
            {
                tmrWebBrowser.Interval = 1; //speed up the page scanning/skipping process...
            }

            tmrWebBrowser.Start();
        }

        /// <summary>
        /// Advances the crawl. The timer is stopped so it fires once per completed page, the 5000
        /// interval is restored after the 1 shortcut, and the head URL is removed before the next
        /// one is loaded. The last URL is never removed, so once only one remains nothing more is
        /// loaded. The next tick comes only after another DocumentCompleted restarts the timer.
        /// </summary>
        private void tmrWebBrowser_Tick(object sender, EventArgs e)
        {
            tmrWebBrowser.Stop();
            if (5000 != tmrWebBrowser.Interval)
            {
                tmrWebBrowser.Interval = 5000; //restore the delay interval again...
            }

            if (_ToCrawlWbUrls.Count > 1)
            {
                _ToCrawlWbUrls.RemoveAt(0);
                // A load still in progress is stopped first, so the new navigation replaces it.
                if (wbProxies.IsBusy)
                {
                    wbProxies.Stop();
                }
                wbProxies.Navigate(_ToCrawlWbUrls[0]);
            }
        }

        /// <summary>
        /// With MinimizeToTray on, minimizing hides the form and shows the tray icon, and returning
        /// to Normal hides the icon; maximizing changes neither. With the setting off, the icon is
        /// not touched here.
        /// </summary>
        private void frmMain_Resize(object sender, EventArgs e)
        {
            if (Settings.Default.MinimizeToTray)
            {
                if (FormWindowState.Minimized == WindowState)
                {
                    notifyIcon.Visible = true;
                    Hide();
                }
                else if (FormWindowState.Normal == WindowState)
                {
                    notifyIcon.Visible = false;
                }
            }
        }

        /// <summary>
        /// When disposing is true, releases the designer's components container along with the
        /// form, then lets the base class release its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
