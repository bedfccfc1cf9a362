using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Management;

using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Threading;
using System.Windows.Forms;
using System.Globalization;

using Proxy_Multiply.Properties;
using System.Media;

namespace Proxy_Multiply
{
    public partial class frmMain : Form
    {
        #region Automation Status Enum

        private enum AutomationEnum
        {
            /// <summary>
            /// AutomationEnum.Idle - Automation is either off, or is idle and not doing anything.
            /// Since this could be used with the UI, that means we could update it for the user to know.
            /// </summary>
            Idle,
            /// <summary>
            /// AutomationEnum.Scraping - Automation is currently scraping for proxies.
            /// </summary>
            Scraping,
            /// <summary>
            /// AutomationEnum.TestingProxies - Automation is currently testing proxies.
            /// </summary>
            TestingProxies
        }

        #endregion

        #region File Management Events

        /// <summary>
        /// Clear Entire List of Proxies via Menu
        /// </summary>
        private void allProxiesclearListToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure you want to clear the entire list of proxies?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                ListProxies.ClearProxyList();
            UpdateTotalProxyCount();
        }

        #endregion

        #region Proxy Testing

        #region Context Menus

        private void btnTestAll_MouseDown(object sender, MouseEventArgs e)
        {
            contextMenuTest.Show(btnTestAll, btnTestAll.PointToClient(Cursor.Position));
        }

        #endregion

        #region Test ALL Proxies

        /// <summary>
        /// Does nothing unless _AbortTesting is true, which means no session is running. The flag
        /// is then set false before the worker starts so a second click is ignored.
        /// </summary>
        private void TestAllProxies()
        {
            if (ListProxies.Proxies.Count == 0)
            {
                AddStatusText("No proxies to test!");
                // With nothing to test, the initial-scrape phase ends here, since no completion
                // handler will run to end it.
                _initialScrape = false;
                return;
            }

            //if the abort testing switch has not been thrown, do not continue to test the proxies
            if (_AbortTesting == false)
                return;

            //perform these actions
            LoadGeoIp();
            // Has to be set on the UI thread before RunWorkerAsync. Setting it inside the worker
            // would leave a gap where a second start could get through.
            _AbortTesting = false;
            DisableButtons();
            progressBar.Style = ProgressBarStyle.Marquee;

            //create a backgroundworker to test all proxies
            BackgroundWorker bwTest = new BackgroundWorker();
            bwTest.DoWork += new DoWorkEventHandler(bgTestProxies_DoWork);
            bwTest.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgTestProxies_RunWorkerCompleted);
            // No argument is passed, so DoWork tests a snapshot of the whole list.
            bwTest.RunWorkerAsync();
        }

        #endregion

        #region Test All Proxies via Menu

        private void testAllProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (!Settings.Default.HTTP_TestFor && !Settings.Default.SOCKS_TestFor4 && !Settings.Default.SOCKS_TestFor5)
            {
                MessageBox.Show("You are not currently testing for any types of proxies! Please open the settings window and select to test for HTTP, SOCKS4 or SOCKS5.", "No test method selected", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            TestAllProxies();
        }

        #endregion

        /// <summary>
        /// This method perfoms an action when the background test threads are finished testing all proxies
        /// </summary>
        /// <param name="sender">BackGroundWorker</param>        
        private void bgTestProxies_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            //if we didn't actually process testing in the backgroundworker because there are threads still pending
            if (e.Result != null && e.Result.ToString().Equals("wait", StringComparison.OrdinalIgnoreCase))
            {
                AddStatusText("There are still " + Interlocked.Read(ref _numberOfTestingThreads) + " proxy testing threads pending. Wait for the message 'All proxy testing threads finished' to appear here before continuing.");
                EnableButtons();
                return;
            }

            //let the user know that we are finished iff there are no more testing threads open
            notifyIcon.Visible = true;
            notifyIcon.ShowBalloonTip(6500, "Proxy Multiply", "Finished Testing Proxies!", ToolTipIcon.Info);
            tmrHideIcon.Start();

            //remove any remaining items in the testing bag (this shouldn't be the case, but just in case - this is the only place where .TryTake() should be used, so no need to lock)
            Proxy t;
            // Empties leftovers so the next session begins with an empty bag.
            while (ListProxies.ProxiesToTest.Count > 0) { ListProxies.ProxiesToTest.TryTake(out t); }

            // An abort switch that is still false here means the session ended normally. A true
            // value means the user aborted, so the follow-up scrape below is skipped.
            bool wasLastTestingSessionAborted = false;
            //reset the abort testing bool (testing is no longer running), and check to see if the abort testing was already thrown iff it was already true, we need to see if the proxy scraping should be stopped too (i.e. this was the last testing session because testing threads were still running when image was clicked)            
            if (_AbortTesting)
                wasLastTestingSessionAborted = true;
            // true means "not testing". TestAllProxies refuses to start unless this is true.
            _AbortTesting = true;

            AddStatusText("All proxy testing threads finished!");
            progressBar.Style = ProgressBarStyle.Blocks;
            progressBar.Value = progressBar.Maximum;

            //Handle dead proxies before checking to see if we should be doing more things (because if we get to that point in the method, we return before removing the dead proxies)
            if (Settings.Default.SaveDeadProxies)
            {
                // Dead proxies are saved before any branch that can return, so they are never lost
                // on an early exit.
                if (_DeadProxies.Count > 0)
                {
                    //get any already saved dead proxies from the file before re-writing the file
                    List<string> savedProxies = new List<string>();

                    try
                    {
                        // Existing lines are read first so the appended file gets no duplicates.
                        // The Contains check is a linear search per entry.
                        if (File.Exists(Settings.Default.DeadProxyFilePath))
                        {
                            using (StreamReader fs = new StreamReader(Settings.Default.DeadProxyFilePath))
                            {
                                string cur;
                                while ((cur = fs.ReadLine()) != null)
                                    savedProxies.Add(cur);
                            }
                        }

                        //write the dead proxies to a file
                        using (StreamWriter sw = new StreamWriter(Settings.Default.DeadProxyFilePath, true)) //"true" to append to the existing file (so the proxies are added to the bottom)
                        {
                            // Held while enumerating because test threads add to _DeadProxies
                            // under this lock.
                            lock (_DeadProxyLocker)
                            {
                                //write proxies stored while testing, iff they're not already saved in the dead proxy file
                                foreach (string s in _DeadProxies)
                                {
                                    if (!savedProxies.Contains(s))
                                        sw.WriteLine(s);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        AddStatusText("There was an error writing the dead proxies to file:\r\n\r\n" + ex.ToString());
                    }

                    //wipe out the stored dead proxies in the app
                    lock (_DeadProxyLocker)
                    {
                        // Cleared even if writing failed, so those entries are dropped rather than
                        // retried.
                        _DeadProxies.Clear();
                    }
                }
            }

            //check to see if we should write out the proxy list based on the user's command line parameters
            if (_CommandLineOutputToFile)
            {
                try
                {
                    // Overwrites the file. A name ending in "csv" gets a header row. A name ending
                    // in "txt" gets addresses only, and every other extension gets quoted CSV
                    // rows.
                    using (StreamWriter sw = new StreamWriter(_CommandLineOutputFile))
                    {
                        if (_CommandLineOutputFile.EndsWith("csv", StringComparison.OrdinalIgnoreCase))
                            sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Status\",\"Last Checked\"");
                        lock (typeof(ListProxies))
                        {
                            foreach (Proxy p in ListProxies.Proxies)
                            {
                                // Entries with any null field are skipped rather than written
                                // half-filled.
                                if (p != null && p.Address != null && p.Type != null && p.Country != null && p.Status != null && p.LastChecked != null)
                                {
                                    //add lines based on file type
                                    if (_CommandLineOutputFile.EndsWith("txt", StringComparison.OrdinalIgnoreCase))
                                        sw.WriteLine(p.Address);
                                    else
                                        sw.WriteLine("\"" + p.Address + "\",\"" + p.Speed + "\",\"" + p.Type + "\",\"" + p.Country + "\",\"" + p.Status + "\",\"" + p.LastChecked + "\"");
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    AddStatusText("There was an error outputting your proxy list file after testing according to command line parameters: " + ex.ToString());
                }

                //clear any differences if the program is run again from the command line            
                _CommandLineOutputToFile = false;
            }

            //check to see if the user wants to exit the program as the last step in any command line call
            if (_CommandLineExitAfterTesting)
            {
                //write a simple log file to let the user know what happened
                try
                {
                    // Relative path, so the log lands in the current working directory. Failures
                    // are swallowed so the program still closes.
                    using (StreamWriter sw = new StreamWriter("command-line-log.txt", true))
                    {
                        sw.WriteLine("------------------------------------------------");
                        sw.WriteLine("Command Line Execution Log (" + DateTime.Now + ")");
                        sw.WriteLine("Command Line Params Received: " + _CommandLineParams);
                        sw.WriteLine("Status log text:");
                        sw.WriteLine(txtStatusLog.Text);
                        sw.WriteLine("------------------------------------------------");
                        sw.WriteLine();
                    }
                }
                catch { }

                // Returns after Close so the automation and scraping steps below never run in
                // command-line exit mode.
                Close();
                return;
            }

            //if we are aborting the fetching proxy scraper threads and only want to test what we've scraped so far, re-enable the buttons
            if (_AbortFetching == true)
            {
                EnableButtons();
            }

            //if this was the last test initiated (all of the scraping threads have finished, and all testing threads finished in turn), and this is only testing after the initial scrape, let's starting the gathering additional proxies for the first time.  Otherwise, we'll continue on manually as configured
            if (AutomationStatus != AutomationEnum.TestingProxies && _initialScrape == true || (_testingProxiesAfterHarvest == true && Settings.Default.TestProxiesAfterHarvest))
            {
                //make sure that settings are properly set back
                _initialScrape = false;

                // Puts back the auto-delete value that was forced on for the first cleanup test.
                if (Settings.Default.AutoDeleteDeadProxies != _originalDeadProxyDeleteValue)
                {
                    Settings.Default.AutoDeleteDeadProxies = _originalDeadProxyDeleteValue;
                    Settings.Default.Save();
                }

                //check to see if we should exit if that check was last stop in initial scrape?
                if (wasLastTestingSessionAborted)
                {
                    return;
                }

                //check if we should (and can) continue to harvest proxies again
                if (_testingProxiesAfterHarvest == false && !Settings.Default.ScrapeProxiesAfterInitialScrape)
                    return;

                //if we get this far, we're ok to continue scraping proxies (i.e. we got this far because we didn't abort threads via the close button prior)
                _testingProxiesAfterHarvest = false;
                // This must be reset before ListviewExceedsMaxSize is checked, or an aborted first
                // pass would block scraping forever.
                _ListViewFull = false; //reset to false, because scraping doesn't always finish if the user aborted it during the process the first time through - this allows it to continue because the list may not be full now

                if (ListviewExceedsMaxSize())
                {
                    return;
                }

                //Initialize the abort fetching switch, and disable the buttons.
                _AbortFetching = false;
                DisableButtons();

                //Now fetch the proxies since the initial test finished                
                GetMoreProxies();
            }

            //if we started testing manually after the initial scrape, or we are idle in automation in a wait state, and we're testing because automation determined we have a low number of proxies, let's double-check that threshold again to determine if we should scrape, or if automation should stop, etc.
            if ((AutomationStatus == AutomationEnum.TestingProxies))
            {
                //Get number of proxies currently in list
                string numOfProxies = digitsOnly.Replace(lblWorking.Text, "");
                int numOfProxiesInt = int.Parse(numOfProxies, CultureInfo.InvariantCulture);

                //If not enough proxies, need to search for more proxies
                if (numOfProxiesInt < Settings.Default.AutomationThreshold)
                {
                    //In case settings have changed since the last time
                    PerformPostAutomationTasks();

                    //Set status
                    AddStatusText("Automation: Number of proxies is less than threshold; scraping.");
                    // Sets the state before FetchProxies so the timer does not start a second
                    // automation step meanwhile.
                    AutomationStatus = AutomationEnum.Scraping;

                    //Search for proxies
                    FetchProxies();
                    return;
                }
                else
                {
                    AutomationStatus = AutomationEnum.Idle;

                    AddStatusText("Automation: We have enough proxies; no need to re-scan and add more.");

                    //In case the settings have been changed
                    PerformPostAutomationTasks();
                }
            }
        }

        /// <summary>
        /// This is the DoWork method for the testing proxies backgroundworker which will call CheckProxy() iteratively to test each proxy on a separate task/thread
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgTestProxies_DoWork(object sender, DoWorkEventArgs e)
        {
            //make sure old test threads aren't still running before we allow this to proceed
            if (Interlocked.Read(ref _numberOfTestingThreads) != 0)
            {
                // RunWorkerCompleted looks for this exact string, compared ignoring case. With it,
                // that handler only reports the pending count and re-enables the buttons, skipping
                // dead-proxy saving, export and automation.
                e.Result = "wait";
                // Puts the abort switch back to "not testing" so the user can start again once the
                // old threads finish.
                _AbortTesting = true;
                return;
            }

            //because we kept blowing up because we tried to measure our connection speed to the last test IP w/ multiple threads, let's just do 1/thread.
            _doneGettingIP = new ManualResetEvent(false);
            GetMyIpAddress();
            // Waits at most 30000 ms (30 seconds). If the lookup has not signalled by then,
            // testing goes on anyway.
            _doneGettingIP.WaitOne(30000); //hopefully no network delays - we need to prevent circular speed check calculations with the next test

            //backgrounds threads will set this if they're done testing
            _doneTestingProxies = new ManualResetEvent(false);

            //init
            int testCount = 0;
            Proxy item;

            //remove any remaining items in the testing bag (this shouldn't be the case, but just in case - this is the only place where .TryTake() should be used, so no need to lock)
            while (ListProxies.ProxiesToTest.Count > 0) { ListProxies.ProxiesToTest.TryTake(out item); }

            try
            {
                //make sure the TestAllProxies method didn't pass anything
                if (e.Argument == null)
                {
                    // Copies the shared list under the same lock the export uses, so the snapshot
                    // is consistent. Proxies added later are not tested in this session.
                    lock (typeof(ListProxies))
                    {
                        ListProxies.ProxiesToTest = new ConcurrentBag<Proxy>(ListProxies.Proxies);
                    }
                    //Only test the proxies that are currently in the list; afterwards, we will pause.
                    testCount = ListProxies.ProxiesToTest.Count;

                    // Always starts Settings.Default.Threads tasks, even when the bag is empty.
                    // Each one is counted first so the "wait" check sees it. LongRunning gives
                    // each its own thread instead of tying up pool threads.
                    for (int i = 0; i < Settings.Default.Threads; i++)
                    {
                        Interlocked.Add(ref _numberOfTestingThreads, 1);
                        Task.Factory.StartNew(() => CheckProxy(), TaskCreationOptions.LongRunning);
                    }
                }
                else
                {
                    lock (typeof(ListProxies))
                    {
                        // The argument must be a List<Proxy>. The untested-proxies menu passes
                        // one; any other type throws here and lands in the catch below.
                        ListProxies.ProxiesToTest = new ConcurrentBag<Proxy>((List<Proxy>)e.Argument);
                    }

                    //Test different selection
                    testCount = ListProxies.ProxiesToTest.Count;
                    for (int i = 0; i < Settings.Default.Threads; i++)
                    {
                        Interlocked.Add(ref _numberOfTestingThreads, 1);
                        Task.Factory.StartNew(() => CheckProxy(), TaskCreationOptions.LongRunning);
                    }
                }

                //Only wait for thread signal if threads were really spawned
                if (testCount > 0)
                {
                    // The first scrape turns on auto-delete of dead proxies. RunWorkerCompleted
                    // puts back _originalDeadProxyDeleteValue once the initial scrape is finished.
                    if (_initialScrape)
                    {
                        AddStatusText("Cleaning up initial scrape proxy list to improve proxy scraping from search engines (testing " + AddCommas(testCount) + " proxies)");
                        Settings.Default.AutoDeleteDeadProxies = true;
                        Settings.Default.Save();
                    }
                    else
                        AddStatusText("Testing " + AddCommas(testCount) + " proxies");
                    // Blocks until a test thread sets _doneTestingProxies. When testCount is 0 nothing is
                    // awaited and completion runs at once.
                    _doneTestingProxies.WaitOne();
                }
            }
            catch (Exception ex)
            {
                // A MessageBox is shown through BeginInvoke so it appears on the UI thread rather
                // than the worker thread.
                if (this.InvokeRequired)
                {
                    this.BeginInvoke((MethodInvoker)delegate()
                    {
                        MessageBox.Show(ex.ToString(), "Exception in background thread", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    });
                }
                else
                    MessageBox.Show(ex.ToString(), "Exception in background thread", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        #endregion

        #region Test Selected Proxies

        /// <summary>
        /// Test the proxies that are selected in the ListView
        /// </summary>
        private void testSelectedProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            //Run the program
            TestSelectedProxies();
        }
        #endregion

        #region Helpful Methods

        /// <summary>
        /// Adds commas to ints
        /// </summary>
        /// <param name="input"></param>
        /// <returns>The number with commas added</returns>
        private static string AddCommas(int input)
        {
            String output = String.Empty;
            try
            {
                // Group separators follow the current culture. For example, 12345 becomes "12,345"
                // under an English culture.
                output = input.ToString("#,##0"); //no decimal points
            }
            catch
            {
                // This result is thrown away, so output stays empty if formatting ever fails.
                input.ToString();
            }

            return output;
        }
        #endregion

        #region Test Only Untested Proxies

        /// <summary>
        /// Tests only the proxies that are currently list in the application that have not been tested before
        /// </summary>
        private void testUntestedProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {

            //if we're not testing for any proxy types, don't do anything
            if (!Settings.Default.HTTP_TestFor && !Settings.Default.SOCKS_TestFor4 && !Settings.Default.SOCKS_TestFor5)
            {
                MessageBox.Show("You are not currently testing for any types of proxies! Please open the settings window and select to test for HTTP, SOCKS4 or SOCKS5.", "No test method selected", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // Same guard as TestAllProxies, so this does nothing while a session is running.
            if (_AbortTesting == false)
                return;

            //perform these actions
            GetMyIpAddress();
            DisableButtons();
            _AbortTesting = false;

            //Get a list of proxies that needs testing
            List<Proxy> list = new List<Proxy>(ListProxies.GetUntestedProxies());

            //create a backgroundworker to test all proxies
            BackgroundWorker bwTest = new BackgroundWorker();
            bwTest.DoWork += new DoWorkEventHandler(bgTestProxies_DoWork);
            bwTest.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgTestProxies_RunWorkerCompleted);
            bwTest.RunWorkerAsync(list);
        }
        #endregion

        #region Set Active Proxy

        /// <summary>
        /// Shows the active proxy context menu on right click
        /// </summary>
        private void btnUseProxy_MouseDown(object sender, MouseEventArgs e)
        {
            //show the context menu for the active proxy
            contextMenuActiveProxy.Show(btnUseProxy, btnUseProxy.PointToClient(Cursor.Position));
        }

        /// <summary>
        /// Sets the selected proxy in the ListView to be the proxy used by Internet Explorer
        /// </summary>
        private void setSelectedProxyAsTheActiveProxyForInternetExplorerToolStripMenuItem_Click(object sender, EventArgs e)
        {
            //make sure there is proxy selected
            if (lvProxies.SelectedIndices.Count == 0)
            {
                MessageBox.Show("You must select a proxy.", "No proxy selected", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // The selection is read three times. If the list shifts in between, the label and
            // _ActiveProxy can end up pointing at a different entry.
            if (ProxySettings.SetProxy(ListProxies.GetProxyAt(lvProxies.SelectedIndices[0]).Address))
            {
                lblActiveProxy.Text = "Current Internet Explorer proxy: " + ListProxies.GetProxyAt(lvProxies.SelectedIndices[0]).Address;
                _ActiveProxy = ListProxies.GetProxyAt(lvProxies.SelectedIndices[0]).Address;

                _SetActiveProxy = true;
            }
            else
            {
                //alert the user that we had an error trying to set the active proxy
                MessageBox.Show("There was an error attempting to set the selected proxy to the active proxy.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Sets the active proxy to nothing and clears proxy settings in Internet Explorer
        /// </summary>
        private void setTheActiveProxyToNothingclearYourProxySettingsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            _SetActiveProxy = false;
            _ActiveProxy = string.Empty;

            // An empty address is passed to clear the browser proxy. The return value is ignored
            // here.
            ProxySettings.SetProxy(""); //pass nothing

            lblActiveProxy.Text = "No proxy is being used in your Web Browser.";
        }
        #endregion

        #region Threading Debugging Help

        /// <summary>
        /// A method used to print out thread debugging information
        /// </summary>
        private void PrintThreadingDebugInfo()
        {
            //used for helping debug threading issues
            int min, max;
            System.Threading.ThreadPool.GetMinThreads(out min, out max);
            System.Threading.ThreadPool.GetMaxThreads(out min, out max);
            System.Threading.ThreadPool.GetAvailableThreads(out min, out max);
        }
        #endregion

        #region Automation Ticks

        /// <summary>
        /// Since automation is in a threaded class, I had to put the "tick" here.
        /// Basically every time this ticks, the automation check method is called.
        /// </summary>
        private void tmrAutomation_Tick(object sender, EventArgs e)
        {
            #region Check for outputting automation status
            // Two counters share AutomationDelay as their limit. _TickAutomationOutput paces
            // status output, and _TickAutomation paces new checks.
            _TickAutomationOutput++;
            if (_TickAutomationOutput >= Settings.Default.AutomationDelay)
            {
                _TickAutomationOutput = 0; //reset

                //Don't output anything if we are idle (or automation is disabled)
                if (Settings.Default.AutomationEnabled && AutomationStatus != AutomationEnum.Idle)
                    PerformPostAutomationTasks();
            }
            #endregion

            //Do a check only if automation is enabled and we're not busy performing another action.
            if (Settings.Default.AutomationEnabled && AutomationStatus == AutomationEnum.Idle)
            {
                //are we doing something?
                if (_AbortFetching && _AbortTesting)
                {
                    _TickAutomation++;
                    //Only check if we have passed the threshold
                    if (_TickAutomation >= Settings.Default.AutomationDelay)
                    {
                        _TickAutomation = 0; //reset

                        // At or above the threshold it retests to weed out dead entries. Below it,
                        // it scrapes. The completion handler checks again against the working
                        // count.
                        if (ListProxies.Proxies.Count >= Settings.Default.AutomationThreshold)
                        {
                            AutomationStatus = AutomationEnum.TestingProxies;

                            AddStatusText("Automation: Re-testing proxies to see if we have enough to meet threshold.");

                            TestAllProxies();
                            return;
                        }
                        else
                        {
                            AddStatusText("Automation: Not enough proxies in list to meet threshold; scraping anew.");
                            AutomationStatus = AutomationEnum.Scraping;
                            //Not enough proxies, go find some ASAP.
                            FetchProxies();
                            return;
                        }
                    }
                }
            }
            //Automation is disabled - reset settings and continue
            else if (!Settings.Default.AutomationEnabled && AutomationStatus != AutomationEnum.Idle)
            {
                // Turning automation off mid-run only resets the state. Any running scrape or test
                // goes on to completion.
                AutomationStatus = AutomationEnum.Idle;
            }
        }
        #endregion

        #region Virtual List Events

        /// <summary>
        /// Called by the virtual ListView for each visible row. It must always set e.Item, so
        /// failures fall back to a placeholder row.
        /// </summary>
        private void lvProxies_RetrieveVirtualItem(object sender, RetrieveVirtualItemEventArgs e)
        {
            ListViewItem lvi = null;

            //make sure it's updated
            if (lvProxies.VirtualListSize != ListProxies.Proxies.Count)
                lvProxies.SetVirtualListSize(ListProxies.Proxies.Count);

            //Stores the proxy that was returned by GetProxyAt
            Proxy p = null;

            try
            {
                //Get the proxy
                p = ListProxies.GetProxyAt(e.ItemIndex);

                //populate it
                lvi = new ListViewItem(new[] {
                p.Address,
                (p.Speed == 0 ? string.Empty : p.Speed.ToString()),
                p.Type,
                p.Country,
                p.Region,
                p.City,
                p.Status,
                RelativeDate.GetRelativeTime(p.LastChecked) });

                //Color the address column red/green if they're usable.
                if (p.Type.Contains("N/A"))
                {
                    lvi.SubItems[0].ForeColor = Color.Red;
                    lvi.ImageIndex = 1;
                }
                else if (!string.IsNullOrEmpty(p.Type))
                {
                    lvi.SubItems[0].ForeColor = Color.Green;
                    lvi.ImageIndex = 0;
                }

                //Color speed
                if (p.Speed > 0 && p.Speed <= 999)
                {
                    lvi.SubItems[1].Text = "Fast (<1 sec)";
                    lvi.SubItems[1].ForeColor = Color.ForestGreen;
                }
                else if (p.Speed >= 1000 && p.Speed <= 3000)
                {
                    lvi.SubItems[1].Text = "Medium (<3 sec)";
                    lvi.SubItems[1].ForeColor = Color.Goldenrod;
                }
                else if (p.Speed >= 3001 && p.Speed <= 7000)
                {
                    lvi.SubItems[1].Text = "Slow (<7 sec)";
                    lvi.SubItems[1].ForeColor = Color.OrangeRed;
                }
                else if (p.Speed >= 7001)
                {
                    lvi.SubItems[1].Text = "Very slow (>7 sec)";
                    lvi.SubItems[1].ForeColor = Color.Firebrick;
                }

                //for searching purposes
                bool searchFound = false;

                //For searching
                if (!string.IsNullOrWhiteSpace(txtSearch.Text))
                {
                    // SelectedIndex 0 means contains, 1 means starts with and 2 means ends with.
                    // The match is case-sensitive.
                    if (cbSearchType.SelectedIndex == 0 && p.Address.Contains(txtSearch.Text))
                    {
                        //It contains the specified string.
                        lvi.BackColor = Color.LightGreen;
                        lvi.UseItemStyleForSubItems = true;
                        searchFound = true;
                    }
                    else if (cbSearchType.SelectedIndex == 1 && p.Address.StartsWith(txtSearch.Text))
                    {
                        //It starts with the specified string.
                        lvi.BackColor = Color.LightGreen;
                        lvi.UseItemStyleForSubItems = true;
                        searchFound = true;
                    }
                    else if (cbSearchType.SelectedIndex == 2 && p.Address.EndsWith(txtSearch.Text))
                    {
                        //It ends with the specified string.
                        lvi.BackColor = Color.LightGreen;
                        lvi.UseItemStyleForSubItems = true;
                        searchFound = true;
                    }
                    else
                    {
                        //It did not contain the specified string.
                        lvi.UseItemStyleForSubItems = false;
                        lvi.BackColor = Color.Transparent;
                    }
                }
                else
                {
                    lvi.UseItemStyleForSubItems = false;
                    lvi.BackColor = Color.Transparent;
                }

                //Color the proxy that was set active yellow
                if (_ActiveProxy != null && !string.IsNullOrEmpty(_ActiveProxy) && _ActiveProxy.Equals(p.Address, StringComparison.Ordinal))
                {
                    lvi.BackColor = Color.LightGoldenrodYellow;
                    lvi.UseItemStyleForSubItems = true;
                }
                else if (searchFound == false)
                    lvi.UseItemStyleForSubItems = false;

                e.Item = lvi;
            }
            catch (Exception)
            {
                // Eight columns, to match the normal row layout.
                e.Item = new ListViewItem(new string[] {  "?", string.Empty, "N/A", string.Empty, string.Empty, string.Empty, string.Empty, "Never" });
            }
        }
        #endregion

        #region Clear List of Proxies

        private void ResetLabelsAndClearList()
        {
            ListProxies.ClearProxyList();
            UpdateTotalProxyCount();
        }
        #endregion

        #region Copy and Delete

        private void lvContextClear_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure you want to clear the entire list of proxies?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                ResetLabelsAndClearList();
        }
        #endregion

        #region Form Events

        private void frmMain_Shown(object sender, EventArgs e)
        {
            
        }
        #endregion

        #region Keyboard Commands

        /// <summary>
        /// Capture all keypresses when the focus of the program is on the listview so we can act upon key combinations
        /// </summary>
        private void lvProxies_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Control && e.KeyCode == Keys.C)
            {
                CopySelectedProxies();
                // Beeps after copying so the user knows the shortcut worked.
                System.Media.SystemSounds.Beep.Play();
            }
            else if (e.KeyCode == Keys.Delete)
            {
                DeleteSelectedProxies();
            }
        }
        #endregion

        #region Menu for "Delete"

        private void nonGoogleEnabledProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (ListProxies.Proxies.Count == 0)
                return;

            ListProxies.RemoveNonGoogle();
            UpdateTotalProxyCount();
        }
        #endregion

        #region Log by Status

        private void txtStatusLog_TextChanged(object sender, EventArgs e)
        {
            //Don't allow the log to grow too long
            if (txtStatusLog.TextLength >= 10000)
            {
                txtStatusLog.Clear();
            }
        }
       
        #endregion

        #region Help Menu Links

        private void noTimeToFindProxiesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                Process.Start("http://the-proxy-list.com/?pm");
            }
            catch { }
        }
        #endregion

        #region Preset Test Options

        private void tmrUpdate_Tick(object sender, EventArgs e)
        {
            UpdateTotalProxyCount();
        }

        private void eliteProxiesOnly_Click(object sender, EventArgs e)
        {
            //Check HTTP Tests
            Settings.Default.HTTP_AutoDeleteAnon = true;
            Settings.Default.HTTP_AutoDeleteTrans = true;
            Settings.Default.HTTP_CheckAnon = true;
        }

        private void proxiesForAllPurposes_Click(object sender, EventArgs e)
        {
            //Uncheck all HTTP tests
            Settings.Default.HTTP_AutoDeleteAnon = false;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = false;
            Settings.Default.HTTP_AutoDeleteTrans = false;
            Settings.Default.HTTP_CheckAnon = false;
        }

        private void proxiesForScrapebox_Click(object sender, EventArgs e)
        {
            //Searching for anon google proxies
            Settings.Default.HTTP_AutoDeleteAnon = false;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = true;
            Settings.Default.HTTP_AutoDeleteTrans = false;
            Settings.Default.HTTP_CheckGoogle = true;
            Settings.Default.HTTP_CheckAnon = true;
        }

        private void anonProxiesOnly_Click(object sender, EventArgs e)
        {
            Settings.Default.HTTP_AutoDeleteAnon = false;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = false;
            Settings.Default.HTTP_AutoDeleteTrans = true;
            Settings.Default.HTTP_CheckAnon = true;
        }

        private void proxiesForNhSeo_Click(object sender, EventArgs e)
        {
            //Only check for transparent proxies
            Settings.Default.HTTP_AutoDeleteAnon = false;
            Settings.Default.HTTP_AutoDeleteGoogleDisabled = false;
            Settings.Default.HTTP_AutoDeleteTrans = true;
            Settings.Default.HTTP_CheckAnon = true;
        }
        #endregion
    }
}
