using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    public partial class frmMain
    {
        /// <summary>
        /// Creates every control of the main window and wires each handler to its control.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            Func<string, EventHandler, ToolStripMenuItem> item = (text, click) =>
            {
                ToolStripMenuItem menuItem = new ToolStripMenuItem(text);
                if (click != null) menuItem.Click += click;
                return menuItem;
            };
            Func<string, Label> label = text => new Label { Text = text, AutoSize = true, Anchor = AnchorStyles.Left };
            Func<string, Button> button = text => new Button { Text = text, AutoSize = true };
            SuspendLayout();

            // Images: blank placeholders (index 0 working, 1 not working).
            imageList = new ImageList(components);
            imageList.Images.Add(new Bitmap(16, 16));
            imageList.Images.Add(new Bitmap(16, 16));
            imageListButtons = new ImageList(components);
            imageListButtons.Images.Add(new Bitmap(16, 16));
            toolTip = new ToolTip(components);

            // Main menu
            startToolStripMenuItem = item("Start", startToolStripMenuItem_Click);
            stopToolStripMenuItem = item("Stop", stopToolStripMenuItem_Click);
            stopToolStripMenuItem.Enabled = false;
            settingsToolStripMenuItem = item("Configure", settingsToolStripMenuItem_Click);
            toolStripMenuAutomation = item("Proxy Type", null);
            toolStripMenuAutomation.MouseDown += toolStripMenuAutomation_MouseDown;
            addonsToolStripMenuItem = item("Add-Ons", addonsToolStripMenuItem_Click);
            helpToolStripMenuItem = item("Help", helpToolStripMenuItem_Click);
            noTimeToFindProxiesToolStripMenuItem = item("No time to find proxies?", noTimeToFindProxiesToolStripMenuItem_Click);
            toolStripMenuItemPicture = item("", null);
            toolStripMenuItemPicture.Alignment = ToolStripItemAlignment.Right;
            menuStrip1 = new MenuStrip();
            menuStrip1.Items.AddRange(new ToolStripItem[] { startToolStripMenuItem, stopToolStripMenuItem, settingsToolStripMenuItem, toolStripMenuAutomation,
                addonsToolStripMenuItem, helpToolStripMenuItem, noTimeToFindProxiesToolStripMenuItem, toolStripMenuItemPicture });

            // "Proxy Type" menu
            gENERALToolStripMenuItem = item("GENERAL", null);
            proxiesForAllPurposes = item("Proxies for all purposes", proxiesForAllPurposes_Click);
            anonProxiesOnly = item("Anonymous proxies only", anonProxiesOnly_Click);
            eliteProxiesOnly = item("Elite proxies only", eliteProxiesOnly_Click);
            transparentProxiesOnlyToolStripMenuItem = item("Transparent proxies only", transparentProxiesOnlyToolStripMenuItem_Click);
            aPPLICATIONSPECIFICToolStripMenuItem = item("APPLICATION SPECIFIC", null);
            proxiesForScrapebox = item("Google-enabled anonymous proxies", proxiesForScrapebox_Click);
            proxiesForUltimateNicheFinderGoogleEnabledToolStripMenuItem = item("Google-enabled proxies", proxiesForUltimateNicheFinderGoogleEnabledToolStripMenuItem_Click);
            proxiesForNhSeo = item("Non-transparent proxies", proxiesForNhSeo_Click);
            wEBSITESPECIFICToolStripMenuItem = item("WEBSITE SPECIFIC", null);
            proxiesForAllWebsitesToolStripMenuItem = item("Proxies for all websites", proxiesForAllWebsitesToolStripMenuItem_Click);
            youTubeEnabledProxiesToolStripMenuItem = item("YouTube-enabled proxies", youTubeEnabledProxiesToolStripMenuItem_Click);
            ticketMasterEnabledProxiesToolStripMenuItem = item("TicketMaster-enabled proxies", ticketMasterEnabledProxiesToolStripMenuItem_Click);
            twitterEnabledProxiesToolStripMenuItem = item("Twitter-enabled proxies", twitterEnabledProxiesToolStripMenuItem_Click);
            speedToolStripMenuItem = item("SPEED", null);
            fastProxiesOnlyToolStripMenuItem = item("Fast proxies only (1 sec)", fastProxiesOnlyToolStripMenuItem_Click);
            mediumOrBetterToolStripMenuItem = item("Medium or better (3 sec)", mediumOrBetterToolStripMenuItem_Click);
            slow7SecOrBetterToolStripMenuItem = item("Slow or better (7 sec)", slow7SecOrBetterToolStripMenuItem_Click);
            otherSpeedPreferenceToolStripMenuItem = item("Any speed (25 sec)", otherSpeedPreferenceToolStripMenuItem_Click);
            viewMyCurrentProxyFilteringOptionsToolStripMenuItem = item("View my current proxy filtering options...", viewMyCurrentProxyFilteringOptionsToolStripMenuItem_Click);
            gENERALToolStripMenuItem.Enabled = aPPLICATIONSPECIFICToolStripMenuItem.Enabled = wEBSITESPECIFICToolStripMenuItem.Enabled = speedToolStripMenuItem.Enabled = false;
            toolStripMenuItem3 = new ToolStripSeparator();
            toolStripMenuItem4 = new ToolStripSeparator();
            toolStripMenuItem8 = new ToolStripSeparator();
            toolStripMenuItem10 = new ToolStripSeparator();
            toolStripMenuItem11 = new ToolStripSeparator();
            contextMenuStripGetProxies = new ContextMenuStrip(components);
            contextMenuStripGetProxies.Items.AddRange(new ToolStripItem[] { gENERALToolStripMenuItem, proxiesForAllPurposes, anonProxiesOnly, eliteProxiesOnly,
                transparentProxiesOnlyToolStripMenuItem, toolStripMenuItem4, aPPLICATIONSPECIFICToolStripMenuItem, proxiesForScrapebox,
                proxiesForUltimateNicheFinderGoogleEnabledToolStripMenuItem, proxiesForNhSeo, toolStripMenuItem8, wEBSITESPECIFICToolStripMenuItem,
                proxiesForAllWebsitesToolStripMenuItem, youTubeEnabledProxiesToolStripMenuItem, ticketMasterEnabledProxiesToolStripMenuItem,
                twitterEnabledProxiesToolStripMenuItem, toolStripMenuItem10, speedToolStripMenuItem, fastProxiesOnlyToolStripMenuItem,
                mediumOrBetterToolStripMenuItem, slow7SecOrBetterToolStripMenuItem, otherSpeedPreferenceToolStripMenuItem, toolStripMenuItem11,
                viewMyCurrentProxyFilteringOptionsToolStripMenuItem, toolStripMenuItem3 });

            // List context menu
            lvContextCopy = item("Copy", lvContextCopy_Click);
            lvContextTest = item("Test", lvContextTest_Click);
            lvContextRemove = item("Remove", lvContextRemove_Click);
            exportSelectedProxysToolStripMenuItem = item("Export selected...", exportSelectedProxysToolStripMenuItem_Click);
            toolStripMenuItem2 = new ToolStripSeparator();
            lvContextClear = item("Clear list", lvContextClear_Click);
            contextMenuStripListview = new ContextMenuStrip(components);
            contextMenuStripListview.Items.AddRange(new ToolStripItem[] { lvContextCopy, lvContextTest, lvContextRemove, exportSelectedProxysToolStripMenuItem, toolStripMenuItem2, lvContextClear });
            contextMenuStripListview.Opening += contextMenuStripListview_Opening;

            // Delete menu
            selectedProxiesOnlyToolStripMenuItem = item("Selected proxies only", selectedProxiesOnlyToolStripMenuItem_Click);
            baddeaduntestedProxiesOnlyToolStripMenuItem = item("Bad/dead/untested proxies only", baddeaduntestedProxiesOnlyToolStripMenuItem_Click);
            nonGoogleEnabledProxiesToolStripMenuItem = item("Non-Google-enabled proxies", nonGoogleEnabledProxiesToolStripMenuItem_Click);
            toolStripMenuItem5 = new ToolStripSeparator();
            allProxiesclearListToolStripMenuItem = item("All proxies (clear list)", allProxiesclearListToolStripMenuItem_Click);
            contextMenuDelete = new ContextMenuStrip(components);
            contextMenuDelete.Items.AddRange(new ToolStripItem[] { selectedProxiesOnlyToolStripMenuItem, baddeaduntestedProxiesOnlyToolStripMenuItem,
                nonGoogleEnabledProxiesToolStripMenuItem, toolStripMenuItem5, allProxiesclearListToolStripMenuItem });

            // Test menu
            testAllProxiesToolStripMenuItem = item("Test all proxies", testAllProxiesToolStripMenuItem_Click);
            testSelectedProxiesToolStripMenuItem = item("Test selected proxies", testSelectedProxiesToolStripMenuItem_Click);
            testUntestedProxiesToolStripMenuItem = item("Test untested proxies", testUntestedProxiesToolStripMenuItem_Click);
            contextMenuTest = new ContextMenuStrip(components);
            contextMenuTest.Items.AddRange(new ToolStripItem[] { testAllProxiesToolStripMenuItem, testSelectedProxiesToolStripMenuItem, testUntestedProxiesToolStripMenuItem });

            // Active proxy menu
            setSelectedProxyAsTheActiveProxyForInternetExplorerToolStripMenuItem = item("Set selected proxy as the active proxy for Internet Explorer",
                setSelectedProxyAsTheActiveProxyForInternetExplorerToolStripMenuItem_Click);
            setTheActiveProxyToNothingclearYourProxySettingsToolStripMenuItem = item("Set the active proxy to nothing (clear your proxy settings)",
                setTheActiveProxyToNothingclearYourProxySettingsToolStripMenuItem_Click);
            toolStripMenuItem1 = new ToolStripSeparator();
            useProxyInMozillaFirefoxToolStripMenuItem = item("Use proxy in Mozilla Firefox", useProxyInMozillaFirefoxToolStripMenuItem_Click);
            clearTheProxyInMozillaFirefoxToolStripMenuItem = item("Clear the proxy in Mozilla Firefox", clearTheProxyInMozillaFirefoxToolStripMenuItem_Click);
            contextMenuActiveProxy = new ContextMenuStrip(components);
            contextMenuActiveProxy.Items.AddRange(new ToolStripItem[] { setSelectedProxyAsTheActiveProxyForInternetExplorerToolStripMenuItem,
                setTheActiveProxyToNothingclearYourProxySettingsToolStripMenuItem, toolStripMenuItem1, useProxyInMozillaFirefoxToolStripMenuItem,
                clearTheProxyInMozillaFirefoxToolStripMenuItem });

            // Proxy list: virtual, columns in the order of the rows RetrieveVirtualItem builds.
            colProxy = new ColumnHeader { Text = "Proxy", Width = 150 };
            colSpeed = new ColumnHeader { Text = "Speed", Width = 110 };
            colType = new ColumnHeader { Text = "Type", Width = 90 };
            colCountry = new ColumnHeader { Text = "Country", Width = 110 };
            colRegion = new ColumnHeader { Text = "Region", Width = 90 };
            colCity = new ColumnHeader { Text = "City", Width = 90 };
            colStatus = new ColumnHeader { Text = "Status", Width = 200 };
            colLastChecked = new ColumnHeader { Text = "Last Checked", Width = 120 };
            lvProxies = new ListViewFlickerFree { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, VirtualMode = true, HideSelection = false,
                SmallImageList = imageList, ContextMenuStrip = contextMenuStripListview };
            lvProxies.Columns.AddRange(new[] { colProxy, colSpeed, colType, colCountry, colRegion, colCity, colStatus, colLastChecked });
            lvProxies.RetrieveVirtualItem += lvProxies_RetrieveVirtualItem;
            lvProxies.KeyDown += lvProxies_KeyDown;
            lvProxies.ColumnClick += lvProxies_ColumnClick;

            // Tool bar
            btnTestAll = button("Test");
            btnTestAll.MouseDown += btnTestAll_MouseDown;
            btnImport = button("Import");
            btnImport.Click += btnImport_Click;
            btnDeleteProxies = button("Delete");
            btnDeleteProxies.MouseDown += btnDeleteProxies_MouseDown;
            btnExport = button("Export");
            btnExport.Click += btnExport_Click;
            btnUseProxy = button("Use Proxy");
            btnUseProxy.MouseDown += btnUseProxy_MouseDown;
            label6 = label("Search:");
            txtSearch = new TextBox { Width = 150, Anchor = AnchorStyles.Left };
            txtSearch.TextChanged += txtSearch_TextChanged;
            cbSearchType = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Anchor = AnchorStyles.Left };
            cbSearchType.Items.AddRange(new object[] { "Contains", "Starts with", "Ends with" });
            cbSearchType.SelectedIndexChanged += txtSearch_TextChanged;
            pictureBox1 = new PictureBox { Size = new Size(16, 16), Anchor = AnchorStyles.Left };
            tableLayoutPanel3 = new TableLayoutPanel { Dock = DockStyle.Top, AutoSize = true, ColumnCount = 9, RowCount = 1 };
            tableLayoutPanel3.Controls.AddRange(new Control[] { btnTestAll, btnImport, btnDeleteProxies, btnExport, btnUseProxy, label6, txtSearch, cbSearchType, pictureBox1 });

            // Counters
            label3 = label("Total:");
            lblTotal = label("0");
            label4 = label("Transparent:");
            lblTransparent = label("0");
            label5 = label("Anonymous:");
            lblAnonymous = label("0");
            label1 = label("Elite:");
            lblElite = label("0");
            label2 = label("Working:");
            lblWorking = label("0");
            label7 = label("SOCKS:");
            lblSocks = label("0");
            tableLayoutPanel1 = new TableLayoutPanel { Dock = DockStyle.Top, AutoSize = true, ColumnCount = 2, RowCount = 6 };
            tableLayoutPanel1.Controls.AddRange(new Control[] { label3, lblTotal, label2, lblWorking, label4, lblTransparent, label5, lblAnonymous,
                label1, lblElite, label7, lblSocks });
            panelBottomLeft = new Panel { Dock = DockStyle.Fill };
            panelBottomLeft.Controls.Add(tableLayoutPanel1);

            // Status area
            lblActiveProxy = label("");
            txtStatusLog = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
            txtStatusLog.TextChanged += txtStatusLog_TextChanged;
            progressBar = new ProgressBar { Dock = DockStyle.Fill };
            tableLayoutPanel2 = new TableLayoutPanel { Dock = DockStyle.Bottom, Height = 200, ColumnCount = 2, RowCount = 3 };
            tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 180));
            tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Absolute, 24));
            tableLayoutPanel2.Controls.Add(lblActiveProxy, 0, 0);
            tableLayoutPanel2.SetColumnSpan(lblActiveProxy, 2);
            tableLayoutPanel2.Controls.Add(panelBottomLeft, 0, 1);
            tableLayoutPanel2.Controls.Add(txtStatusLog, 1, 1);
            tableLayoutPanel2.Controls.Add(progressBar, 0, 2);
            tableLayoutPanel2.SetColumnSpan(progressBar, 2);

            // Components
            bgThreadManager = new BackgroundWorker { WorkerSupportsCancellation = true };
            bgThreadManager.DoWork += bgThreadManager_DoWork;
            bgThreadManager.RunWorkerCompleted += bgThreadManager_RunWorkerCompleted;
            tmrAutomation = new Timer(components) { Interval = 60000, Enabled = true };
            tmrAutomation.Tick += tmrAutomation_Tick;
            tmrUpdate = new Timer(components) { Interval = 2000, Enabled = true };
            tmrUpdate.Tick += tmrUpdate_Tick;
            tmrHideIcon = new Timer(components) { Interval = 10000 };
            tmrHideIcon.Tick += tmrHideIcon_Tick;
            tmrWebBrowser = new Timer(components) { Interval = 5000 };
            tmrWebBrowser.Tick += tmrWebBrowser_Tick;
            timer1 = new Timer(components);
            // Added to the container by hand, so the window's Dispose takes the icon down: Mono's
            // NotifyIcon(IContainer) leaves it out, and its finalizer fails once the program ends.
            notifyIcon = new NotifyIcon { Icon = Properties.Resources.AppIcon, Text = "Proxy Multiply" };
            components.Add(notifyIcon);
            notifyIcon.BalloonTipClicked += notifyIcon_BalloonTipClicked;
            notifyIcon.Click += notifyIcon_Click;
            wbProxies = new WebBrowser { Visible = false, Size = new Size(1, 1) };
            wbProxies.DocumentCompleted += wbProxies_DocumentCompleted;

            // Form
            ClientSize = new Size(1000, 620);
            Icon = Properties.Resources.AppIcon;
            HelpButton = true;
            MainMenuStrip = menuStrip1;
            StartPosition = FormStartPosition.CenterScreen;
            Controls.Add(lvProxies);
            Controls.Add(wbProxies);
            Controls.Add(tableLayoutPanel3);
            Controls.Add(tableLayoutPanel2);
            Controls.Add(menuStrip1);
            FormClosing += frmMain_FormClosing;
            Shown += frmMain_Shown;
            Resize += frmMain_Resize;
            HelpButtonClicked += frmMain_HelpButtonClicked;
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
