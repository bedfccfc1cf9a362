/*
 * Shows a de-duplicated list of URLs and copies the ones the user selects into the FetchURLs user
 * setting, saving it at once. AddURLs can be called again after construction to merge more URLs
 * into the same window.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    /// <summary>
    /// Lists the URLs found while searching the web for proxies; the selected ones can be added
    /// to the leech list (FetchURLs).
    /// </summary>
    public class frmSearchURLView : Form
    {
        private readonly ListBox lstURLs = new ListBox { Dock = DockStyle.Fill, SelectionMode = SelectionMode.MultiExtended, HorizontalScrollbar = true };
        private readonly Button btnAddToLeechList = new Button { Dock = DockStyle.Bottom, Height = 28, Text = "Add the selected URLs to your leech list" };

        public frmSearchURLView(List<string> urls)
        {
            ClientSize = new Size(600, 400);
            StartPosition = FormStartPosition.CenterParent;
            // The list is added before the bottom-docked button so the button takes its strip
            // first and the list fills the rest.
            Controls.Add(lstURLs);
            Controls.Add(btnAddToLeechList);
            btnAddToLeechList.Click += btnAddToLeechList_Click;
            AddURLs(urls);
        }

        public void AddURLs(List<string> urls)
        {
            foreach (string url in urls)
            {
                if (!lstURLs.Items.Contains(url))
                    lstURLs.Items.Add(url);
            }
            // The title counts every URL now listed, not only the ones this call added.
            Text = lstURLs.Items.Count + " URLs found for proxy fetching";
        }

        private void btnAddToLeechList_Click(object sender, EventArgs e)
        {
            int added = 0;
            foreach (string url in lstURLs.SelectedItems)
            {
                // URLs already in FetchURLs are skipped, so the title's count covers only new
                // entries; the settings are saved even when none were added.
                if (!Properties.Settings.Default.FetchURLs.Contains(url))
                {
                    Properties.Settings.Default.FetchURLs.Add(url);
                    added++;
                }
            }
            Properties.Settings.Default.Save();
            Text = added + " URLs added to your leech list";
        }
    }
}
