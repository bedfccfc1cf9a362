using System.Text.RegularExpressions;

namespace Proxy_Multiply
{
    /// <summary>
    /// A Regex built from a wildcard pattern: "*" matches any run of characters, "?" exactly one,
    /// everything else itself; the pattern must match the whole text.
    /// </summary>
    public class Wildcard : Regex
    {
        public Wildcard(string pattern, RegexOptions options)
            : base("^" + Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", options)
        {
        }
    }
}
