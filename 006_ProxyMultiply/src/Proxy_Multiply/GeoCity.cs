/*
 * Keeps a city-level GeoIP database file next to the application executable. One method reports
 * whether the file exists, and another downloads a gzip copy, unpacks it with the private
 * Decompress helper and replaces the current file. The download method reports its outcome as a
 * string: it returns the null _GEOIP_SUCCESS constant when every step worked, and a message with
 * the exception text when a step failed. Each failing step returns at once, so the current
 * database is deleted only after the download and decompression have both succeeded.
 */
using System;
using System.IO;
using System.Net;
using System.Windows.Forms;
using System.IO.Compression;
using Proxy_Multiply.Properties;

namespace Proxy_Multiply
{
    public static class GeoCity
    {
        /// <summary>
        /// Callers compare the result of GetGeoIpFile against this null value, and any non-null
        /// string is an error message.
        /// </summary>
        public const string _GEOIP_SUCCESS = null;

        public static Boolean GeoIpCityFileExists()
        {
            // Resolves the file next to the executable rather than the working directory, which is
            // the same place GetGeoIpFile writes it.
            string strCallingAssemblyPath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string strCityDb = Path.Combine(strCallingAssemblyPath, "GeoIPCity.dat");

            
                    if (File.Exists(strCityDb))
                         return true;


            return false;

        }

        public static string GetGeoIpFile()
        {
            string url = "http://geolite.maxmind.com/download/geoip/database/GeoLiteCity.dat.gz";

            string strCallingAssemblyPath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string strCityDbCompressed = Path.Combine(strCallingAssemblyPath, "GeoIPCity.dat.gz");
            string strCityDb = Path.Combine(strCallingAssemblyPath, "GeoIPCity.dat");

            try
            {
                // Removes an archive left from an earlier run, so File.Create below starts from an
                // empty file.
                if (File.Exists(strCityDbCompressed))
                    File.Delete(strCityDbCompressed);
            }
            catch (Exception ex)
            {
                return "Error deleting old decompressed file: \r\n\r\n" + ex.ToString();
            }

            // The fetch date is stored before the download begins, so it is updated even when a
            // later step returns an error.
            Proxy_Multiply.Properties.Settings.Default.GeoIP_Fetched = DateTime.Now.Date;
            Proxy_Multiply.Properties.Settings.Default.Save();


            // Download 
            int bytesProcessed = 0;
            Stream remoteStream = null;
            Stream localStream = null;
            WebResponse response = null;
            try
            {
                WebRequest request = WebRequest.Create(url);
                // A null Proxy sends the request directly and bypasses any system proxy setting.
                request.Proxy = null;
                if (request != null)
                {
                    response = request.GetResponse();
                    if (response != null)
                    {
                        remoteStream = response.GetResponseStream();

                        localStream = File.Create(strCityDbCompressed);

                        byte[] buffer = new byte[1024];
                        int bytesRead;
                        // Copies in 1024-byte chunks until Read returns 0. For a 2500-byte body
                        // the reads return 1024, 1024, 452 and 0, and the last Write of 0 bytes
                        // adds nothing.
                        do
                        {
                            bytesRead = remoteStream.Read(buffer, 0, buffer.Length);
                            localStream.Write(buffer, 0, bytesRead);
                            bytesProcessed += bytesRead;
                        } while (bytesRead > 0);
                    }
                }

                   
            }
            catch (Exception ex)
            {
                return "Error downloading GeoIP file:\r\n\r\n" + ex.ToString();
            }
            finally
            {
                // Runs on success and on failure, so the connection and both file handles are
                // released before the archive is read back from disk.
                if (response != null) response.Close();
                if (remoteStream != null) remoteStream.Close();
                if (localStream != null) localStream.Close();
            }
            


            // The whole archive is read into memory and then unpacked in memory.
            byte[] compressed = File.ReadAllBytes(strCityDbCompressed);

            byte[] unzipped;
            try
            {
                unzipped = Decompress(compressed);
            }
            catch (Exception ex)
            {
                return "Error decompressing GeoIP file:\r\n\r\n" + ex.ToString();
            }

            // delete current file
            try
            {
                // This point is reached only after decompression succeeded, so a failed download
                // or a corrupt archive leaves the existing database in place.
                frmMain.CountryLookup = null;
                if (File.Exists(strCityDb))
                    File.Delete(strCityDb);
            }
            catch (Exception ex)
            {
                return "Error deleting old decompressed file: \r\n\r\n" + ex.ToString();
            }

            
            try
            {
                File.WriteAllBytes(strCityDb,unzipped);
            }
            catch (Exception ex)
            {
                return "Error decompressing GeoIP file:\r\n\r\n" + ex.ToString();
            }

            return _GEOIP_SUCCESS; // success

        }




        /// <summary>
        /// Unpacks a gzip byte array entirely in memory, reading up to 4096 bytes at a time into a
        /// growing MemoryStream. Input that is not valid gzip throws, and GetGeoIpFile turns that
        /// into an error message.
        /// </summary>
        static private byte[] Decompress(byte[] gzip)
        {
          
            // Create and extract.
            using (GZipStream stream = new GZipStream(new MemoryStream(gzip),
                CompressionMode.Decompress))
            {
                const int size = 4096;
                byte[] buffer = new byte[size];
                using (MemoryStream memory = new MemoryStream())
                {
                    int count = 0;
                    do
                    {
                        count = stream.Read(buffer, 0, size);
                        if (count > 0)
                        {
                            memory.Write(buffer, 0, count);
                        }
                    }
                    while (count > 0);
                    return memory.ToArray();
                }
            }
        }

    }
}
