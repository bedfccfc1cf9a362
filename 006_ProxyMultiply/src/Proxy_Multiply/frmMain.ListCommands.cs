using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    public partial class frmMain
    {
        private ContextMenuStrip contextMenuExport;

        #region Counters and buttons

        /// <summary>
        /// Writes the counts into the counter labels and sizes the list to the proxies.
        /// </summary>
        private void UpdateTotalProxyCount()
        {
            if (InvokeRequired)
            {
                BeginInvoke((MethodInvoker)UpdateTotalProxyCount);
                return;
            }
            int total, working, transparent, anonymous, elite, socks;
            lock (typeof(ListProxies))
            {
                total = ListProxies.Proxies.Count;
                working = ListProxies.Proxies.Count(p => !string.IsNullOrEmpty(p.Type) && !p.Type.Contains("N/A"));
                transparent = ListProxies.Proxies.Count(p => p.Status.Contains("trans"));
                anonymous = ListProxies.Proxies.Count(p => p.Status.Contains("anon") && !p.Status.Contains("elite"));
                elite = ListProxies.Proxies.Count(p => p.Status.Contains("elite"));
                socks = ListProxies.Proxies.Count(p => p.Type.Contains("SOCKS"));
            }
            lblTotal.Text = AddCommas(total);
            lblWorking.Text = AddCommas(working);
            lblTransparent.Text = AddCommas(transparent);
            lblAnonymous.Text = AddCommas(anonymous);
            lblElite.Text = AddCommas(elite);
            lblSocks.Text = AddCommas(socks);
            lvProxies.SetVirtualListSize(total);
            lvProxies.Invalidate();
        }

        private void DisableButtons()
        {
            SetButtons(false);
        }

        private void EnableButtons()
        {
            SetButtons(true);
        }

        /// <summary>
        /// While the program works, Start, Import, Test and Delete are off and Stop is on.
        /// </summary>
        private void SetButtons(bool idle)
        {
            if (InvokeRequired)
            {
                BeginInvoke((MethodInvoker)(() => SetButtons(idle)));
                return;
            }
            startToolStripMenuItem.Enabled = btnImport.Enabled = btnTestAll.Enabled = btnDeleteProxies.Enabled = idle;
            stopToolStripMenuItem.Enabled = !idle;
            progressBar.Style = idle ? ProgressBarStyle.Blocks : ProgressBarStyle.Marquee;
        }

        private void AdvanceProgressBar()
        {
            if (progressBar.Style == ProgressBarStyle.Marquee)
                progressBar.Style = ProgressBarStyle.Continuous;
            if (progressBar.Value < progressBar.Maximum)
                progressBar.Value++;
            toolTip.SetToolTip(progressBar, progressBar.Value + " of " + progressBar.Maximum);
        }

        #endregion

        #region Import and export

        private void btnImport_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog { Filter = "Proxy lists (*.txt;*.csv)|*.txt;*.csv", Title = "Import Proxies" })
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                    ImportProxies(dialog.FileName);
            }
        }

        /// <summary>
        /// Adds each valid proxy of a text file (one a line) or CSV file (the first column).
        /// </summary>
        private int ImportProxies(string fileName)
        {
            int count = 0;
            try
            {
                foreach (string line in File.ReadAllLines(fileName))
                {
                    string proxy = ProxyOfLine(line);
                    if (IsValidProxy(proxy) && ListProxies.TryAddProxy(proxy))
                        count++;
                }
                AddStatusText("Imported " + AddCommas(count) + " proxies from " + Path.GetFileName(fileName) + ".");
            }
            catch (Exception ex)
            {
                AddStatusText("Unable to import " + fileName + ": " + ex.Message);
            }
            UpdateTotalProxyCount();
            return count;
        }

        /// <summary>
        /// The address a list line holds: the line itself, or a CSV line's first column.
        /// </summary>
        private static string ProxyOfLine(string line)
        {
            return line.Split(',')[0].Trim().Trim('"');
        }

        /// <summary>
        /// Offers the exports: all proxies, one kind, or every kind to its own file.
        /// </summary>
        private void btnExport_Click(object sender, EventArgs e)
        {
            if (contextMenuExport == null)
            {
                contextMenuExport = new ContextMenuStrip(components);
                foreach (string kind in new[] { "All proxies", "Anonymous", "Elite", "Google", "SOCKS", "Transparent", "All kinds separately" })
                    contextMenuExport.Items.Add(kind, null, exportKind_Click);
            }
            contextMenuExport.Show(btnExport, 0, btnExport.Height);
        }

        private void exportKind_Click(object sender, EventArgs e)
        {
            string kind = ((ToolStripItem)sender).Text;
            using (SaveFileDialog dialog = new SaveFileDialog { Filter = "Text files|*.txt|CSV files|*.csv", DefaultExt = "txt", Title = "Export Proxies",
                FileName = "Proxies " + DateTime.Now.ToString("dd-MM-yyyy") })
            {
                if (dialog.ShowDialog() == DialogResult.OK && dialog.FileName != "")
                    ExportProxies(kind, dialog.FileName);
            }
        }

        /// <summary>
        /// Writes the export of that kind; the file's extension chooses CSV or text.
        /// </summary>
        private void ExportProxies(string kind, string fileName)
        {
            bool asTxt = !fileName.EndsWith(".csv", StringComparison.OrdinalIgnoreCase);
            try
            {
                switch (kind)
                {
                    case "Anonymous": Export.ExportAnon(asTxt, fileName); break;
                    case "Elite": Export.ExportElite(asTxt, fileName); break;
                    case "Google": Export.ExportGoogle(asTxt, fileName); break;
                    case "SOCKS": Export.ExportSocks(asTxt, fileName); break;
                    case "Transparent": Export.ExportTransparent(asTxt, fileName); break;
                    case "All kinds separately": Export.ExportAllProxiesSeparately(asTxt, fileName); break;
                    default: Export.ExportAllProxies(asTxt, fileName); break;
                }
                AddStatusText("Exported " + kind.ToLower() + " to " + fileName + ".");
            }
            catch (Exception ex)
            {
                AddStatusText("Unable to export to " + fileName + ": " + ex.Message);
            }
        }

        #endregion

        #region Copy and delete

        private List<Proxy> GetSelectedProxies()
        {
            lock (typeof(ListProxies))
                return lvProxies.SelectedIndices.Cast<int>().Where(i => i < ListProxies.Proxies.Count).Select(ListProxies.GetProxyAt).ToList();
        }

        private void CopySelectedProxies()
        {
            StringBuilder text = new StringBuilder();
            foreach (Proxy proxy in GetSelectedProxies())
                text.AppendLine(proxy.Address);
            if (text.Length > 0)
                Clipboard.SetText(text.ToString());
        }

        private void DeleteSelectedProxies()
        {
            HashSet<Proxy> selected = new HashSet<Proxy>(GetSelectedProxies());
            lvProxies.SelectedIndices.Clear();
            ListProxies.RemoveWhere(selected.Contains);
            UpdateTotalProxyCount();
        }

        private void lvContextCopy_Click(object sender, EventArgs e)
        {
            CopySelectedProxies();
        }

        private void lvContextRemove_Click(object sender, EventArgs e)
        {
            DeleteSelectedProxies();
        }

        private void selectedProxiesOnlyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DeleteSelectedProxies();
        }

        /// <summary>
        /// Removes the proxies that failed their test or were never tested.
        /// </summary>
        private void baddeaduntestedProxiesOnlyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            lvProxies.SelectedIndices.Clear();
            ListProxies.RemoveWhere(p => string.IsNullOrEmpty(p.Type) || p.Type.Contains("N/A"));
            UpdateTotalProxyCount();
        }

        private void btnDeleteProxies_MouseDown(object sender, MouseEventArgs e)
        {
            contextMenuDelete.Show(btnDeleteProxies, btnDeleteProxies.PointToClient(Cursor.Position));
        }

        #endregion

        #region Sort and search

        /// <summary>
        /// Sorts by the clicked column; clicking the same column again reverses the order.
        /// </summary>
        private void lvProxies_ColumnClick(object sender, ColumnClickEventArgs e)
        {
            ListProxies.enumSort[] columns = { ListProxies.enumSort.Address, ListProxies.enumSort.Speed, ListProxies.enumSort.Type, ListProxies.enumSort.Country,
                ListProxies.enumSort.Region, ListProxies.enumSort.City, ListProxies.enumSort.Status, ListProxies.enumSort.LastTested };
            ListProxies.sortOrder = e.Column == _previouslySortedColumn ? -ListProxies.sortOrder : 1;
            _previouslySortedColumn = e.Column;
            lock (typeof(ListProxies))
            {
                ListProxies.sortBy = columns[e.Column];
                ListProxies.Proxies.Sort();
            }
            SetSortArrow(e.Column);
            lvProxies.Invalidate();
        }

        /// <summary>
        /// Shows the sort arrow in the column header (user32 only; without it the sort stands alone).
        /// </summary>
        private void SetSortArrow(int column)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return;
            IntPtr header = SendMessage(lvProxies.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero);
            for (int i = 0; i < lvProxies.Columns.Count; i++)
            {
                HDITEM hdItem = new HDITEM { mask = HDI_FORMAT };
                SendMessageITEM(header, HDM_GETITEM, new IntPtr(i), ref hdItem);
                hdItem.fmt &= ~(HDF_SORTUP | HDF_SORTDOWN);
                if (i == column)
                    hdItem.fmt |= ListProxies.sortOrder > 0 ? HDF_SORTDOWN : HDF_SORTUP;
                SendMessageITEM(header, HDM_SETITEM, new IntPtr(i), ref hdItem);
            }
        }

        private void txtSearch_TextChanged(object sender, EventArgs e)
        {
            lvProxies.Invalidate();
        }

        #endregion

        #region Configure and Help

        private void settingsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            using (frmSettings settings = new frmSettings(0))
                settings.ShowDialog();
            _originalDeadProxyDeleteValue = Properties.Settings.Default.AutoDeleteDeadProxies;
            ListProxies.LoadSavedStringLists();
            // LoadPorts appends, so the lists are emptied before they take the saved ports.
            ListPorts.Ports.Clear();
            ListPorts.PortsBlacklist.Clear();
            ListPorts.LoadPorts();
        }

        private void helpToolStripMenuItem_Click(object sender, EventArgs e)
        {
            using (frmHelp help = new frmHelp())
                help.ShowDialog();
        }

        #endregion
    }
}
