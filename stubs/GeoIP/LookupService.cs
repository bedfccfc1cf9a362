// Stands in for the rest of the outside GeoIP lookup API that Country.cs comes from
// (LookupService and Location, only the members Proxy_Multiply calls). It hands each lookup
// on to Debian's libGeoIP (package libgeoip1) and reads the GeoIP.dat / GeoIPCity.dat files.
using System;
using System.IO;
using System.Runtime.InteropServices;

public class LookupService
{
    public const int GEOIP_MEMORY_CACHE = 1;
    private const string Lib = "libGeoIP.so.1";

    [DllImport(Lib)] private static extern IntPtr GeoIP_open(string filename, int flags);
    [DllImport(Lib)] private static extern void GeoIP_delete(IntPtr gi);
    [DllImport(Lib)] private static extern IntPtr GeoIP_country_code_by_addr(IntPtr gi, string addr);
    [DllImport(Lib)] private static extern IntPtr GeoIP_country_name_by_addr(IntPtr gi, string addr);
    [DllImport(Lib)] private static extern IntPtr GeoIP_record_by_addr(IntPtr gi, string addr);
    [DllImport(Lib)] private static extern void GeoIPRecord_delete(IntPtr record);
    [DllImport(Lib)] private static extern IntPtr GeoIP_region_name_by_code(string countryCode, string regionCode);

    private IntPtr _gi;

    /// <summary>
    /// Opens the database file (or the file of that name beside this program when the path has
    /// none). A file that can't be opened is reported here and makes each lookup throw.
    /// </summary>
    public LookupService(string file, int options)
    {
        string beside = Path.Combine(Path.GetDirectoryName(typeof(LookupService).Assembly.Location), Path.GetFileName(file));
        if (!File.Exists(file) && File.Exists(beside))
            file = beside;
        _gi = GeoIP_open(file, options);
        if (_gi == IntPtr.Zero)
            Console.Error.WriteLine("Unable to open the GeoIP database " + file);
    }

    public Country getCountry(string ip)
    {
        return new Country(Marshal.PtrToStringAnsi(GeoIP_country_code_by_addr(Handle, ip)),
                           Marshal.PtrToStringAnsi(GeoIP_country_name_by_addr(Handle, ip)));
    }

    /// <summary>
    /// The city record of the address (a city database is needed); null when there is none.
    /// </summary>
    public Location getLocation(string ip)
    {
        IntPtr record = GeoIP_record_by_addr(Handle, ip);
        if (record == IntPtr.Zero)
            return null;
        try
        {
            // GeoIPRecord begins with the pointers country_code, country_code3, country_name, region, city.
            Location location = new Location();
            location.countryCode = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(record, 0));
            location.countryName = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(record, 2 * IntPtr.Size));
            string region = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(record, 3 * IntPtr.Size));
            location.city = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(record, 4 * IntPtr.Size));
            if (location.countryCode != null && region != null)
                location.regionName = Marshal.PtrToStringAnsi(GeoIP_region_name_by_code(location.countryCode, region));
            return location;
        }
        finally
        {
            GeoIPRecord_delete(record);
        }
    }

    public void close()
    {
        if (_gi != IntPtr.Zero)
            GeoIP_delete(_gi);
        _gi = IntPtr.Zero;
    }

    private IntPtr Handle
    {
        get
        {
            if (_gi == IntPtr.Zero)
                throw new InvalidOperationException("No GeoIP database is open.");
            return _gi;
        }
    }
}

public class Location
{
    public string countryCode;
    public string countryName;
    public string regionName;
    public string city;
}
