using System;
using Microsoft.Win32;

namespace Proxy_Multiply
{
    /// <summary>
    /// Reads and sets the browser proxy in the current user's Internet Settings registry values.
    /// </summary>
    internal static class ProxySettings
    {
        private const string InternetSettings = @"Software\Microsoft\Windows\CurrentVersion\Internet Settings";

        /// <summary>
        /// The proxy a request to google.com would go through: "http://host:port/" when one is
        /// set, the google.com address itself when none is.
        /// </summary>
        public static string GetIEProxySettings()
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(InternetSettings))
                {
                    if (key != null && Convert.ToInt32(key.GetValue("ProxyEnable", 0)) == 1)
                    {
                        string server = key.GetValue("ProxyServer", string.Empty) as string;
                        if (!string.IsNullOrEmpty(server))
                            return "http://" + server + "/";
                    }
                }
            }
            catch (Exception)
            {
            }
            return "http://www.google.com/";
        }

        /// <summary>
        /// Sets the proxy (host:port), or turns it off when the address is empty.
        /// </summary>
        public static bool SetProxy(string address)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(InternetSettings))
                {
                    key.SetValue("ProxyEnable", string.IsNullOrEmpty(address) ? 0 : 1, RegistryValueKind.DWord);
                    if (!string.IsNullOrEmpty(address))
                        key.SetValue("ProxyServer", address);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
