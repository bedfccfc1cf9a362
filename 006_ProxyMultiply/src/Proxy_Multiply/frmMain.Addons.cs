using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    public partial class frmMain
    {
        #region Add-Ons

        /// <summary>
        /// Once UrlManagerPruneTime days have passed since the last reset, drops the leech URLs
        /// below the keep threshold from FetchURLs and starts a new URL database.
        /// </summary>
        private void PerformUrlAddonMaintenance()
        {
            UrlManagerSettings urlSettings = _mHandler.urlManagerSettings;
            if (DateTime.Now < urlSettings.reset_date.AddDays(urlSettings.prune_time))
                return;
            List<string> badUrls = _mHandler.GetBadUrls();
            foreach (string url in badUrls)
                while (Properties.Settings.Default.FetchURLs.Contains(url))
                    Properties.Settings.Default.FetchURLs.Remove(url);
            _mHandler.ResetDb();
            urlSettings.reset_date = DateTime.Now;
            AddStatusText("URL Manager: removed " + badUrls.Count + " leech URLs below the keep threshold of " + urlSettings.prune_threshold + "%.");
        }

        /// <summary>
        /// Lists the add-ons found; with the URL Manager loaded, a button shows its database.
        /// </summary>
        private void addonsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Form window = ShowListWindow("Add-Ons", new[] { "Add-On", "Version", "Status" }, Addons.List.Select(a => new[] { a.title, a.version, a.status }));
            if (_utilizeUrlManager)
            {
                Button btnUrlDatabase = new Button { Text = "View URL Database", Dock = DockStyle.Bottom };
                btnUrlDatabase.Click += (s, a) => _mHandler.DisplayUrlDatabase();
                window.Controls.Add(btnUrlDatabase);
            }
        }

        /// <summary>
        /// Shows a plain window with one row of columns per entry (also used by the modules).
        /// </summary>
        public static Form ShowListWindow(string title, string[] columns, IEnumerable<string[]> rows)
        {
            ListView list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true };
            foreach (string column in columns)
                list.Columns.Add(column, column == columns[0] ? 300 : 80);
            foreach (string[] row in rows)
                list.Items.Add(new ListViewItem(row));
            Form window = new Form { Text = title, Width = 600, Height = 350 };
            window.Controls.Add(list);
            window.Show();
            return window;
        }

        #endregion
    }
}
