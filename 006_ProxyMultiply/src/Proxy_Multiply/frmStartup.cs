using System;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    /// <summary>
    /// The form the program runs: it opens the main window and hides itself once shown, until
    /// the main window closes it on exit.
    /// </summary>
    public class frmStartup : Form
    {
        public frmStartup(string[] args)
        {
            ShowInTaskbar = false;
            Opacity = 0;
            Text = Application.ProductName;
            new frmMain(this, args).Show();
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            Hide();
        }
    }
}
