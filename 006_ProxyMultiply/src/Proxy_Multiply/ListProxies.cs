/*
 * Keeps the shared proxy list, with a set of addresses beside it so each address is listed once,
 * all under one lock on the class's Type object. TryAddProxy checks the set before appending.
 * RemoveWhere rebuilds the set from what remains after any removal, so the list and the set stay
 * in step. LoadSavedStringLists replaces the filter lists whole from the user settings. Shuffle
 * reorders a given list in place with a Fisher–Yates pass.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Proxy_Multiply.Properties;

namespace Proxy_Multiply
{
    /// <summary>
    /// The proxy list and the string lists the filters read. Callers lock typeof(ListProxies)
    /// around enumerations; every member here takes the same lock.
    /// </summary>
    internal static class ListProxies
    {
        public enum enumSort { Address, Speed, Country, Type, Status, LastTested, City, Region }

        public static enumSort sortBy = enumSort.Address;
        public static int sortOrder = 1;

        public static List<Proxy> Proxies = new List<Proxy>();
        public static ConcurrentBag<Proxy> ProxiesToTest = new ConcurrentBag<Proxy>();
        /// <summary>
        /// Holds the address of each proxy in Proxies; HashSet.Add returning false is what marks a
        /// duplicate in TryAddProxy.
        /// </summary>
        private static readonly HashSet<string> Addresses = new HashSet<string>();

        public static List<string> BlacklistCountries = new List<string>();
        public static List<string> WhitelistCountries = new List<string>();
        public static List<string> UsaFilterStates = new List<string>();
        public static List<string> BlacklistURLs = new List<string>();
        public static List<string> WbUrls = new List<string>();

        public static bool TryAddProxy(string address)
        {
            return TryAddProxy(new Proxy(address));
        }

        /// <summary>
        /// Adds the proxy unless one with the same address is already listed.
        /// </summary>
        public static bool TryAddProxy(Proxy proxy)
        {
            lock (typeof(ListProxies))
            {
                // Null proxies, blank addresses and addresses already listed are refused; Add
                // tests and records the address in one step.
                if (proxy == null || string.IsNullOrWhiteSpace(proxy.Address) || !Addresses.Add(proxy.Address))
                    return false;
                Proxies.Add(proxy);
                return true;
            }
        }

        public static void RemoveProxy(string address)
        {
            RemoveWhere(p => p.Address == address);
        }

        /// <summary>
        /// Removes every proxy that matches; returns how many went.
        /// </summary>
        public static int RemoveWhere(Predicate<Proxy> match)
        {
            lock (typeof(ListProxies))
            {
                // The set is rebuilt from the survivors only when something was removed; with
                // nothing removed it is already in step.
                int removed = Proxies.RemoveAll(match);
                if (removed > 0)
                {
                    Addresses.Clear();
                    Addresses.UnionWith(Proxies.Select(p => p.Address));
                }
                return removed;
            }
        }

        public static Proxy GetProxyAt(int index)
        {
            lock (typeof(ListProxies))
                return Proxies[index];
        }

        public static List<Proxy> GetUntestedProxies()
        {
            // A LastChecked of DateTime.MinValue marks a proxy as untested; the returned copy can
            // be walked without holding the lock.
            lock (typeof(ListProxies))
                return Proxies.Where(p => p.LastChecked == DateTime.MinValue).ToList();
        }

        public static void ClearProxyList()
        {
            lock (typeof(ListProxies))
            {
                Proxies.Clear();
                Addresses.Clear();
            }
        }

        public static void RemoveNonGoogle()
        {
            // String.Contains is case-sensitive, so only a Status holding "Google" in that exact
            // case survives.
            RemoveWhere(p => !p.Status.Contains("Google"));
        }

        /// <summary>
        /// Fills the filter lists from their settings.
        /// </summary>
        public static void LoadSavedStringLists()
        {
            lock (typeof(ListProxies))
            {
                // Cast<string>().ToList() makes a new List, so edits to these lists leave the
                // settings' collections unchanged.
                BlacklistCountries = Settings.Default.CountryBlacklist.Cast<string>().ToList();
                WhitelistCountries = Settings.Default.CountryWhitelist.Cast<string>().ToList();
                UsaFilterStates = Settings.Default.UsaFilterStates.Cast<string>().ToList();
                BlacklistURLs = Settings.Default.BlacklistURLs.Cast<string>().ToList();
                WbUrls = Settings.Default.WbUrls.Cast<string>().ToList();
            }
        }

        public static void Shuffle(List<Proxy> list)
        {
            Random random = new Random();
            lock (typeof(ListProxies))
            {
                for (int i = list.Count - 1; i > 0; i--)
                {
                    // j runs from 0 to i inclusive. With 3 items, i=2 swaps with one of 0..2, then
                    // i=1 swaps with 0 or 1, so every order is equally likely.
                    int j = random.Next(i + 1);
                    Proxy temp = list[i];
                    list[i] = list[j];
                    list[j] = temp;
                }
            }
        }
    }
}
