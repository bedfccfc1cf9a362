/*
 * Holds shared helpers for the proxy list. It turns a timestamp into a human-readable age, loads
 * allowed and blocked port numbers from comma-separated settings into static lists, keeps static
 * collections of search URLs, and defines the Proxy record. Proxy.CompareTo reads
 * ListProxies.sortBy and ListProxies.sortOrder on every comparison, so both must be set before a
 * list of proxies is sorted. LoadPorts appends to its lists without clearing them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Net.Sockets;
using System.Timers;
using System.Windows.Forms;
using Proxy_Multiply.Properties;


namespace Proxy_Multiply
{
    internal static class RelativeDate
    {
        private const Int32 SECOND = 1;
        private const Int32 MINUTE = 60;
        private const Int32 HOUR = 3600;
        private const Int32 DAY = 86400;
        private const Int32 MONTH = 2592000;

        public static string GetRelativeTime(DateTime dt)
        {
            // DateTime.MinValue marks a time that was never set, which is the default of
            // Proxy.LastChecked.
            if (dt == DateTime.MinValue) return "never";
            // Math.Abs on the next line makes a future time fall into the same bands as a past
            // one.
            TimeSpan ts = new TimeSpan(DateTime.Now.Ticks - dt.Ticks);
            double delta = Math.Abs(ts.TotalSeconds);

            if (delta < 0) return "never";
            if (delta < 1 * MINUTE) return "under a minute ago";
            if (delta < 2 * MINUTE) return "a minute ago";
            // For example, 600 seconds gives ts.Minutes of 10 and the text "10 minutes ago".
            if (delta < 45 * MINUTE) return ts.Minutes + " minutes ago";
            if (delta < 90 * MINUTE) return "an hour ago";
            // Past 90 minutes the whole-hour part is used, so 5.5 hours reads "5 hours ago".
            if (delta < 24 * HOUR) return ts.Hours + " hours ago";
            if (delta < 48 * HOUR) return "yesterday";
            // Between 48 hours and 30 days only whole days count, so 3.5 days reads "3 days ago".
            if (delta < 30 * DAY) return ts.Days + " days ago";

            if (delta < 12 * MONTH)
            {
                // MONTH is 30 days, so this band covers 30 to 359 days. For example, 75 days gives
                // floor(2.5) = 2 and "2 months ago", while 40 days gives 1 and "one month ago".
                int months = Convert.ToInt32(Math.Floor((double)ts.Days / 30));
                return months <= 1 ? "one month ago" : months + " months ago";
            }
            else
            {
                // From 360 days onward, 360 days gives 0 and 400 days gives 1, and both read "one
                // year ago" because of the <= 1 test.
                int years = Convert.ToInt32(Math.Floor((double)ts.Days / 365));
                return years <= 1 ? "one year ago" : years + " years ago";
            }
        }
    }
    
    public static class ListPorts
    {
        public static List<UInt16> Ports = new List<UInt16>();
        public static List<UInt16> PortsBlacklist = new List<UInt16>();
        public static void LoadPorts()
        {
            // A comma means several ports. Each piece goes through UInt16.Parse, so text that is
            // not a number, a value above 65535 or an empty piece from a stray comma throws. An
            // empty setting adds nothing.
            if (Settings.Default.PortList.Contains(','))
            {
                string[] s = Settings.Default.PortList.Split(',');
                foreach(string si in s)
                Ports.Add(UInt16.Parse(si));
            }
            else
                if (!string.IsNullOrEmpty(Settings.Default.PortList))
                Ports.Add(UInt16.Parse(Settings.Default.PortList));


            // Blacklist

            if (Settings.Default.PortListBlacklist.Contains(','))
            {
                string[] b = Settings.Default.PortListBlacklist.Split(',');
                foreach (string bi in b)
                    PortsBlacklist.Add(UInt16.Parse(bi));
            }
            else
                if (!string.IsNullOrEmpty(Settings.Default.PortListBlacklist))
                PortsBlacklist.Add(UInt16.Parse(Settings.Default.PortListBlacklist));
        }
    }

    public static class ListSearchURLs
    {
        /// <summary>
        /// URLsToCrawl is a ConcurrentBag, which allows adds and takes from several threads but
        /// keeps no order. URLsAlreadyCrawled is a plain HashSet.
        /// </summary>
        public static HashSet<string> URLsAlreadyCrawled = new HashSet<string>();
        public static ConcurrentBag<string> URLsToCrawl = new ConcurrentBag<string>();
    }

    public class Proxy : IComparable<Proxy>
    {
        public string Address = string.Empty;
        public string Type = string.Empty;
        public string Status = string.Empty;
        public string Country = string.Empty;
        public string Country_Code = string.Empty;
        public bool IsBeingUsed = false;
        public bool UsedForSearching = false;
        public string LeechUrl = string.Empty;
        public string LeechUrl_Parent = string.Empty;
        public int Speed = 0;
        /// <summary>
        /// MinValue means the proxy has not been checked. It shows as "never" through RelativeDate
        /// and sorts last under LastTested.
        /// </summary>
        public DateTime LastChecked = DateTime.MinValue;
        public string Region = string.Empty;
        public string City = string.Empty;
        public bool Google_Verified = false;
        public bool SyncdFromServer = false;
        public enHTTPType HTTP_Type;
        public enSOCKSType SOCKS_Type;
      
        public Proxy(string proxy)
        {
            Address = proxy;
        }

        /// <summary>
        /// Compares other against this, not this against other, and multiplies the result by
        /// sortOrder to set the direction. For example, with sortOrder 1, this.Speed 100 and
        /// other.Speed 200, 200.CompareTo(100) is 1, so this proxy sorts after the faster one.
        /// </summary>
        public int CompareTo(Proxy other)
        {
            if (other == null || this == null)
                return 0;

            switch (ListProxies.sortBy)
            {
                case ListProxies.enumSort.Address:
           
                    return ListProxies.sortOrder * ((other.Address).CompareTo(this.Address));

                case ListProxies.enumSort.Speed:
                    
                    // A speed of 0 counts as unmeasured and is placed after any measured speed.
                    // This early return ignores sortOrder, so unmeasured entries stay at the end
                    // in both directions.
                    if (this.Speed > 0 && other.Speed == 0)
                        return -1;
                    else if (other.Speed > 0 && this.Speed == 0)
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.Speed).CompareTo(this.Speed));

                case ListProxies.enumSort.Country:

                    // Proxies with an empty field go after those with a value whatever sortOrder
                    // is. The same pattern repeats for Type, Status, City and Region.
                    if (!string.IsNullOrEmpty(this.Country) && string.IsNullOrEmpty(other.Country))
                        return -1;
                    else if (string.IsNullOrEmpty(this.Country) && !string.IsNullOrEmpty(other.Country))
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.Country).CompareTo(this.Country));

                case ListProxies.enumSort.Type:

                    if (!string.IsNullOrEmpty(this.Type) && string.IsNullOrEmpty(other.Type))
                        return -1;
                    else if (string.IsNullOrEmpty(this.Type) && !string.IsNullOrEmpty(other.Type))
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.Type).CompareTo(this.Type));

                case ListProxies.enumSort.Status:

                    if (!string.IsNullOrEmpty(this.Status) && string.IsNullOrEmpty(other.Status))
                        return -1;
                    else if (string.IsNullOrEmpty(this.Status) && !string.IsNullOrEmpty(other.Status))
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.Status).CompareTo(this.Status));

                case ListProxies.enumSort.LastTested:

                    // Proxies that were never checked go last in both directions, like unmeasured
                    // speeds.
                    if (this.LastChecked != DateTime.MinValue && other.LastChecked == DateTime.MinValue)
                        return -1;
                    else if (this.LastChecked == DateTime.MinValue && other.LastChecked != DateTime.MinValue)
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.LastChecked).CompareTo(this.LastChecked));


                case ListProxies.enumSort.City:

                    if (!string.IsNullOrEmpty(this.City) && string.IsNullOrEmpty(other.City))
                        return -1;
                    else if (string.IsNullOrEmpty(this.City) && !string.IsNullOrEmpty(other.City))
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.City).CompareTo(this.City));

                case ListProxies.enumSort.Region:

                    if (!string.IsNullOrEmpty(this.Region) && string.IsNullOrEmpty(other.Region))
                        return -1;
                    else if (string.IsNullOrEmpty(this.Region) && !string.IsNullOrEmpty(other.Region))
                        return 1;
                    else
                        return ListProxies.sortOrder * ((other.Region).CompareTo(this.Region));


            }


            // Any sort key without a case above makes every pair compare as equal.
            return 0;
        }
    }
}
