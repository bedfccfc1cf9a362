using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Proxy_Multiply
{
    /// <summary>
    /// Reads the links of a web page.
    /// </summary>
    public static class LinkFinder
    {
        // The href of an anchor, quoted with " or ' or left unquoted.
        private static readonly Regex HrefRegex = new Regex(@"<a\s[^>]*?href\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        // AOL result links go through a redirect that carries the target, encoded, between /RU= and /RK=.
        private static readonly Regex AolTargetRegex = new Regex(@"/RU=([^/]+)/RK=", RegexOptions.IgnoreCase);

        /// <summary>
        /// Returns every anchor's href in page order. With aol set, only result links are
        /// returned, as the decoded addresses their redirects lead to.
        /// </summary>
        public static List<string> FindLinksFromWebpage(string html, bool aol)
        {
            List<string> links = new List<string>();
            foreach (Match m in HrefRegex.Matches(html))
            {
                string link = (m.Groups[1].Success ? m.Groups[1] : m.Groups[2].Success ? m.Groups[2] : m.Groups[3]).Value.Trim();
                if (aol)
                {
                    Match target = AolTargetRegex.Match(link);
                    if (!target.Success)
                        continue;
                    link = Uri.UnescapeDataString(target.Groups[1].Value);
                }
                links.Add(link);
            }
            return links;
        }
    }
}
