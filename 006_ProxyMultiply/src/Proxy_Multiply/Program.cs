using System;
using System.Windows.Forms;
using System.Threading;
using System.Security.Permissions;
using System.Diagnostics;

namespace Proxy_Multiply
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        [SecurityPermissionAttribute(SecurityAction.Demand, Flags = SecurityPermissionFlag.ControlAppDomain)]
        static void Main(string[] args)
        {
                //Set up threading methods
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);

                // Both handlers are attached before Application.Run, so errors raised by the first
                // form are also caught.
                Application.ThreadException += new ThreadExceptionEventHandler(Form_UIThreadException);
                // Sends UI-thread exceptions to ThreadException instead of letting them end the
                // process, which keeps Ignore and Retry possible.
                Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);

                // Add the event handler for exceptions that occur outside the scope of Forms / UI
                AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);

                Application.Run(new frmStartup(args));
        }

        //Event Handler for GUI items
        private static void Form_UIThreadException(object sender, ThreadExceptionEventArgs t)
        {
            // Cancel is the default when no dialog was shown, so only an explicit Abort ends the
            // program on the normal path.
            DialogResult result = DialogResult.Cancel;
            try
            {
                result = ShowThreadExceptionDialog("Windows Forms Error", t.Exception);
            }
            catch
            {
                try
                {
                    MessageBox.Show("Fatal Windows Forms Error",
                        "Fatal Windows Forms Error",
                        MessageBoxButtons.AbortRetryIgnore,
                        MessageBoxIcon.Stop);
                }
                finally
                {
                    // Runs even when the fallback message box throws, so the program still exits
                    // once it can no longer report the error.
                    Application.Exit();
                }
            }

            // Exits the program when the user clicks Abort.
            if (result == DialogResult.Abort)
                Application.Exit();
        }

        //Event Handler for other controls
        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // Declared outside the try so the fallback message can still show whatever text was
            // built before the failure.
            string output = string.Empty;
            try
            {
                Exception ex = (Exception)e.ExceptionObject;
                output = ex.Message + "\n\nStack Trace:\n" + ex.StackTrace;
                string errorMsg = "An application error occurred. Please contact Valdenia Software with the following information:\n\n";

                // Since we can't prevent the app from terminating, log this to the event log.
                if (!EventLog.SourceExists("ThreadException"))
                {
                    // Creating an event source needs administrative rights; when that fails, the
                    // catch below shows the error and exits.
                    EventLog.CreateEventSource("ThreadException", "Application");
                }

                // Create an EventLog instance and assign its source.
                EventLog myLog = new EventLog();
                myLog.Source = "ThreadException";
                myLog.WriteEntry(errorMsg + ex.Message + "\n\nStack Trace:\n" + ex.StackTrace);
            }
            catch (Exception exc)
            {
                try
                {
                    MessageBox.Show("Fatal Non-UI Error\n\n" + output + Environment.NewLine,
                        "Fatal Non-UI Error: Could not write the error to the event log. Reason: "
                        + exc.Message, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                finally
                {
                    Application.Exit();
                }
            }
        }

        //Dialog box invoked by the above Event Handler
        private static DialogResult ShowThreadExceptionDialog(string title, Exception e)
        {
            string errorMsg = "An application error occurred. Please contact Valdenia Software (contact@jrimsoftware.example) with the following information:\n\n";
            errorMsg = errorMsg + e.Message + "\n\nStack Trace:\n" + e.StackTrace;
            // The user's button choice goes back to the handler, where Abort exits and Retry or
            // Ignore carry on.
            return MessageBox.Show(errorMsg, title, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Stop);
        }
    }
}
