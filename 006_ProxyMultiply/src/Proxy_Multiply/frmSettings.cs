/*
 * Builds a tabbed editor over the user settings named in Pages, reading each one by reflection and
 * picking a control by the value's runtime type. The constructor stores every editor in _editors
 * under its setting name. btnSave_Click walks that map, converts each control back using the same
 * type test and saves all settings at once. Ticking city and region checking fetches the GeoIP
 * city file first, and the box unticks itself if that fails.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Proxy_Multiply.Properties;

namespace Proxy_Multiply
{
    /// <summary>
    /// Configure: the settings the program reads, one tab a group (page 4 is proxy filtering).
    /// Lists are edited one entry a line. Save writes them to the user settings.
    /// </summary>
    public class frmSettings : Form
    {
        /// <summary>
        /// The first string of each group is the tab title and the rest are Settings property
        /// names, each of which must exist because Get looks it up by name.
        /// </summary>
        private static readonly string[][] Pages =
        {
            new[] { "General", "Threads", "ScrapeOnly", "ScrapeProxiesAfterInitialScrape", "TestProxiesAfterHarvest", "SkipLoadingOldProxies", "LimitListSize",
                "LimitListSizeNum", "AutoDeleteDeadProxies", "SaveDeadProxies", "DeadProxyFilePath", "IgnoreRetest", "IgnoreRetestDelay", "MinimizeToTray" },
            new[] { "Harvesting", "FetchURLs", "BlacklistURLs", "CrawlRecursive", "CrawlTimeout", "LimitProxiesPerUrl", "LimitProxiesPerUrlNumber",
                "AcceptAllPorts", "PortWhitelist", "PortList", "PortBlacklist", "PortListBlacklist", "EnableWbProxyFinding", "WbUrls" },
            new[] { "Testing", "HTTP_TestFor", "SOCKS_TestFor4", "SOCKS_TestFor5", "HTTP_Timeout", "HTTP_CheckAnon", "HTTP_AutoDeleteTrans", "HTTP_AutoDeleteAnon",
                "HTTP_CheckGoogle", "HTTP_AutoDeleteGoogleDisabled", "HTTP_CheckAgainstUrl", "HTTP_CheckAgainstUrl_Url", "HTTP_CheckAgainstUrl_Content" },
            new[] { "Automation", "AutomationEnabled", "AutomationOnStartup", "AutomationDelay", "AutomationThreshold", "AutomationRandomizeProxyListOrder",
                "AutomationWriteToFile", "AutomationFile", "AutomationFileOverwrite", "OutputToTxtFile", "AutomationEmailEnabled", "AutomationEmail", "FtpEnabled",
                "FtpServer", "FtpPort", "FtpDirectory", "FtpUsername", "FtpPassword", "AutomationExecuteFile", "AutomationFilePath", "AutomationFileArgs",
                "AutomationFileStartIn", "FileScriptPassProxiesAsArgs" },
            new[] { "Proxy Filtering", "CheckCountry", "CheckCityAndRegion", "EnableCountryFilter", "FilterCountriesByBlacklist", "CountryBlacklist",
                "CountryWhitelist", "UsStatesFilter", "UsaFilterStates" }
        };

        /// <summary>
        /// Maps each setting name to its editor control; it is filled once in the constructor and
        /// read back on save.
        /// </summary>
        private readonly Dictionary<string, Control> _editors = new Dictionary<string, Control>();

        public frmSettings(int page)
        {
            Text = "Configure";
            ClientSize = new Size(640, 520);
            StartPosition = FormStartPosition.CenterParent;
            TabControl tabs = new TabControl { Dock = DockStyle.Fill };
            foreach (string[] group in Pages)
            {
                TableLayoutPanel table = new TableLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true, ColumnCount = 2 };
                foreach (string name in group.Skip(1))
                {
                    Control editor = CreateEditor(name, Get(name));
                    _editors[name] = editor;
                    // Label text turns underscores into spaces and splits at each lower-to-upper
                    // case change: "HTTP_CheckAnon" becomes "HTTP Check Anon", while
                    // "SOCKS_TestFor4" becomes "SOCKS Test For4" because a digit is not an
                    // upper-case letter.
                    table.Controls.Add(new Label { Text = Regex.Replace(name.Replace("_", " "), "(?<=[a-z])(?=[A-Z])", " "), AutoSize = true, Anchor = AnchorStyles.Left });
                    table.Controls.Add(editor);
                }
                TabPage tab = new TabPage(group[0]);
                tab.Controls.Add(table);
                tabs.TabPages.Add(tab);
            }
            // Clamps the requested page into range, so -1 opens General and 9 opens Proxy
            // Filtering.
            tabs.SelectedIndex = Math.Max(0, Math.Min(page, tabs.TabCount - 1));
            ((CheckBox)_editors["CheckCityAndRegion"]).CheckedChanged += chkCityAndRegion_CheckedChanged;

            Button btnSave = new Button { Text = "Save", Anchor = AnchorStyles.Right };
            btnSave.Click += btnSave_Click;
            Button btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Anchor = AnchorStyles.Right };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            buttons.Controls.AddRange(new Control[] { btnCancel, btnSave });
            AcceptButton = btnSave;
            CancelButton = btnCancel;
            // The tabs are added before the bottom-docked button row so the row is laid out first
            // and the tabs fill the rest.
            Controls.Add(tabs);
            Controls.Add(buttons);
        }

        private static object Get(string name)
        {
            // GetProperty returns null for a name that is not a Settings property, so such a name
            // in Pages throws here.
            return typeof(Settings).GetProperty(name).GetValue(Settings.Default, null);
        }

        private static Control CreateEditor(string name, object value)
        {
            if (value is bool)
                return new CheckBox { Checked = (bool)value, AutoSize = true };
            if (value is int || value is ushort)
                return new NumericUpDown { Maximum = value is ushort ? ushort.MaxValue : int.MaxValue, Value = Convert.ToDecimal(value), Width = 100 };
            if (value is StringCollection)
                return new TextBox { Multiline = true, ScrollBars = ScrollBars.Vertical, Size = new Size(380, 80),
                    Text = string.Join(Environment.NewLine, ((StringCollection)value).Cast<string>()) };
            // Any other setting is treated as a string, and the FTP password is masked.
            return new TextBox { Text = (string)value, Width = 380, UseSystemPasswordChar = name == "FtpPassword" };
        }

        /// <summary>
        /// City and region checking needs GeoIPCity.dat: fetch it, and show why when that fails.
        /// </summary>
        private void chkCityAndRegion_CheckedChanged(object sender, EventArgs e)
        {
            CheckBox box = (CheckBox)sender;
            // There is nothing to do when unticking or when the city file is already present.
            if (!box.Checked || GeoCity.GeoIpCityFileExists())
                return;
            string error = GeoCity.GetGeoIpFile();
            if (error != GeoCity._GEOIP_SUCCESS)
            {
                MessageBox.Show(error, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // Unticking raises this handler again, and it then returns at once because the box
                // is unchecked.
                box.Checked = false;
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            foreach (KeyValuePair<string, Control> editor in _editors)
            {
                // The current value's type picks the conversion, using the same test as
                // CreateEditor, so each cast matches the control built for it; ChangeType turns
                // the decimal back into an int or ushort.
                object current = Get(editor.Key);
                if (current is bool)
                    Settings.Default[editor.Key] = ((CheckBox)editor.Value).Checked;
                else if (current is int || current is ushort)
                    Settings.Default[editor.Key] = Convert.ChangeType(((NumericUpDown)editor.Value).Value, current.GetType());
                else if (current is StringCollection)
                {
                    StringCollection list = new StringCollection();
                    // Splitting on both CR and LF with RemoveEmptyEntries drops blank lines, so
                    // "a\r\n\r\nb" gives "a" and "b". Trimming comes after the split, so a line of
                    // only spaces is kept as an empty string.
                    list.AddRange(editor.Value.Text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).ToArray());
                    Settings.Default[editor.Key] = list;
                }
                else
                    Settings.Default[editor.Key] = editor.Value.Text;
            }
            // One Save writes every edited setting; setting DialogResult to OK then closes the
            // form when it was shown as a dialog.
            Settings.Default.Save();
            DialogResult = DialogResult.OK;
        }
    }
}
