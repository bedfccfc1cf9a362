/*
 * Builds the help dialog entirely in code, with no designer file. It holds a fixed-size read-only
 * text box describing the main window's commands, an About button and a Close button. About opens
 * frmAbout modally over this window. Close, or the Escape key, ends the dialog with
 * DialogResult.Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    /// <summary>
    /// The help window: how to use the program, and the About button.
    /// </summary>
    public class frmHelp : Form
    {
        public frmHelp()
        {
            Text = "Help";
            ClientSize = new Size(520, 330);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            // The help lines are joined with Environment.NewLine because a multiline TextBox
            // breaks lines on that sequence on Windows. The vertical scroll bar lets the text run
            // past the box's 270-pixel height.
            TextBox txtHelp = new TextBox { Multiline = true, ReadOnly = true, TabStop = false, ScrollBars = ScrollBars.Vertical, Location = new Point(12, 12), Size = new Size(496, 270),
                Text = "Start harvests proxies from your leech URLs (Configure) and then searches for more; Stop ends the harvest." + Environment.NewLine +
                       "Test checks all, selected or untested proxies; the columns show type, speed, country and status." + Environment.NewLine +
                       "Import (Ctrl+I) adds the proxies of a .txt or .csv file; Export (Ctrl+S) saves them." + Environment.NewLine +
                       "Ctrl+C copies the selected proxies, Delete removes them; click a column header to sort, again to reverse." + Environment.NewLine +
                       "Search highlights the proxies whose address contains, starts or ends with the text." + Environment.NewLine +
                       "Use Proxy sets the selected proxy in Internet Explorer or Mozilla Firefox, or clears it." + Environment.NewLine +
                       "Proxy Type chooses which proxies the tests keep; Configure holds every option." };
            Button btnAbout = new Button { Text = "About", Location = new Point(352, 292), Size = new Size(75, 26) };
            btnAbout.Click += btnAbout_Click;
            // Giving the button DialogResult.Cancel makes a click close the modal dialog without a
            // Click handler.
            Button btnClose = new Button { Text = "Close", Location = new Point(433, 292), Size = new Size(75, 26), DialogResult = DialogResult.Cancel };
            // Setting CancelButton makes Escape press Close, so the keyboard also closes the
            // dialog.
            CancelButton = btnClose;
            Controls.AddRange(new Control[] { txtHelp, btnAbout, btnClose });
        }

        private void btnAbout_Click(object sender, EventArgs e)
        {
            // The About form is shown with this window as its owner, and the using block disposes
            // it once it closes.
            using (frmAbout about = new frmAbout())
                about.ShowDialog(this);
        }
    }
}
