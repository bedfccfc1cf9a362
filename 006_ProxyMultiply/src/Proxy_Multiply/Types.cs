using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Windows.Forms;

namespace Proxy_Multiply
{
    /// <summary>
    /// The anonymity grade the HTTP test gives a proxy.
    /// </summary>
    public enum enHTTPType
    {
        None,
        Transparent,
        Anonymous,
        Elite,
        Unknown
    }

    /// <summary>
    /// The SOCKS versions a proxy answered to.
    /// </summary>
    public enum enSOCKSType
    {
        None,
        SOCKS4,
        SOCKS5,
        SOCKS45
    }

    /// <summary>
    /// A list-view header item, as user32's HDM_GETITEM/HDM_SETITEM read and write it.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    public struct HDITEM
    {
        public int mask;
        public int cxy;
        [MarshalAs(UnmanagedType.LPTStr)]
        public string pszText;
        public IntPtr hbm;
        public int cchTextMax;
        public int fmt;
        public IntPtr lParam;
        public int iImage;
        public int iOrder;
    }
}

namespace Functions
{
    /// <summary>
    /// The key stored in app.dat beside the executable; empty when there is none.
    /// </summary>
    public static class AuthInfo
    {
        public static string Key
        {
            get
            {
                string file = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "app.dat");
                return File.Exists(file) ? File.ReadAllText(file).Trim() : string.Empty;
            }
        }
    }
}

/// <summary>
/// Random passwords of printable ASCII letters and digits.
/// </summary>
public static class RandomPassword
{
    private const string Chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

    public static string Generate(int length)
    {
        byte[] random = new byte[length];
        using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
            rng.GetBytes(random);
        char[] password = new char[length];
        for (int i = 0; i < length; i++)
            password[i] = Chars[random[i] % Chars.Length];
        return new string(password);
    }
}
