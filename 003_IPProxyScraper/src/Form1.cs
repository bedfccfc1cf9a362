using System;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace IPProxyScraper
{
    /// <summary>
    /// Takes list-page urls, one a line, scrapes them with Scrape off the UI thread, then shows the
    /// "ip:port" lines Scrape wrote to SBuilder and which urls succeeded or failed.
    /// </summary>
    public class Form1 : Form
    {
        public static StringBuilder SBuilder = new StringBuilder();
        private readonly Scrape _scrape = new Scrape();
        internal TextBox UrlsBox = new TextBox { Multiline = true, Dock = DockStyle.Top, Height = 100, ScrollBars = ScrollBars.Both };
        internal Button ScrapeButton = new Button { Text = "Scrape", Dock = DockStyle.Top };
        internal TextBox ProxiesBox = new TextBox { Multiline = true, Dock = DockStyle.Fill, ReadOnly = true, ScrollBars = ScrollBars.Both };
        internal TextBox OutcomeBox = new TextBox { Multiline = true, Dock = DockStyle.Bottom, Height = 120, ReadOnly = true, ScrollBars = ScrollBars.Both };

        public Form1()
        {
            Text = "IPProxyScraper";
            ClientSize = new System.Drawing.Size(640, 480);
            // Docked in reverse order of adding, so the filling box must come first.
            Controls.AddRange(new Control[] { ProxiesBox, OutcomeBox, ScrapeButton, UrlsBox });
            ScrapeButton.Click += ScrapeButton_Click;
        }

        private void ScrapeButton_Click(object sender, EventArgs e)
        {
            ScrapeButton.Enabled = false;
            var urls = UrlsBox.Lines.Select(u => u.Trim()).Where(u => u.Length > 0).ToList();
            new Thread(() =>
            {
                SBuilder.Clear();
                _scrape.ResetStatistic();
                foreach (var url in urls)
                {
                    _scrape.FindProxies(url);
                }
                BeginInvoke(new Action(ShowResults));
            }) { IsBackground = true }.Start();
        }

        private void ShowResults()
        {
            ProxiesBox.Lines = SBuilder.ToString().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            OutcomeBox.Lines = new[] { "NoSuccess: " + _scrape.NoSuccess, "SuccessWebsites:" }
                .Concat(Scrape.SuccessWebsites).Concat(new[] { "NoSuccessWebsites:" }).Concat(Scrape.NoSuccessWebsites).ToArray();
            ScrapeButton.Enabled = true;
        }
    }
}
