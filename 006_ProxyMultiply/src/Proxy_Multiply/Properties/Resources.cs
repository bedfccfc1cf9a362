using System.Drawing;
using System.IO;

namespace Proxy_Multiply.Properties
{
    /// <summary>
    /// The program's resources: texts, the check server's addresses and the art (blank
    /// placeholders embedded beside this file).
    /// </summary>
    internal static class Resources
    {
        /// <summary>The address the plain HTTP test fetches through a proxy (the judge of stubs/WebStandIn here).</summary>
        internal static string HTTP_CheckUrl1
        {
            get { return "http://127.0.0.1:8080/"; }
        }

        /// <summary>The proxy judge the anonymity test fetches through a proxy (stubs/WebStandIn here).</summary>
        internal static string HTTP_CheckUrl4
        {
            get { return "http://127.0.0.1:8080/judge"; }
        }

        internal static string No_Proxy_Enabled_In_Browser
        {
            get { return "No proxy is being used in your Web Browser."; }
        }

        internal static Bitmap logo1
        {
            get
            {
                using (Stream stream = Open("logo1.png"))
                    return new Bitmap(new Bitmap(stream));
            }
        }

        internal static Icon AppIcon
        {
            get
            {
                using (Stream stream = Open("AppIcon.ico"))
                    return new Icon(stream);
            }
        }

        private static Stream Open(string name)
        {
            return typeof(Resources).Assembly.GetManifestResourceStream("Proxy_Multiply.Properties." + name);
        }
    }
}
