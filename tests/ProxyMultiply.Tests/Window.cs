using System;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Proxy_Multiply;
using Xunit;

namespace ProxyMultiply.Tests
{
    /// <summary>
    /// Reaches into frmMain as its own events do: its private controls, fields and handlers.
    /// </summary>
    internal static class Window
    {
        private const BindingFlags Members = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        internal static T Field<T>(this frmMain main, string name)
        {
            return (T)typeof(frmMain).GetField(name, Members).GetValue(main);
        }

        internal static object Call(this frmMain main, string name, params object[] args)
        {
            return typeof(frmMain).GetMethod(name, Members).Invoke(main, args);
        }

        /// <summary>Opens the main window shown, with the message-loop context its background workers report to.</summary>
        internal static frmMain OpenShown(params string[] args)
        {
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            frmMain main = new frmMain(new Form(), args);
            main.Show();
            return main;
        }

        /// <summary>Pumps the window's messages until done; fails with the status log after a minute.</summary>
        internal static void Until(this frmMain main, Func<bool> done)
        {
            DateTime end = DateTime.Now.AddSeconds(60);
            while (!done())
            {
                Assert.True(DateTime.Now < end, "timed out; log: " + main.Field<TextBox>("txtStatusLog").Text);
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }
    }
}
