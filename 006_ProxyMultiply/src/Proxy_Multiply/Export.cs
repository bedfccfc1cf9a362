/*
 * Writes the shared ListProxies.Proxies collection to disk, either as a plain list of addresses
 * (one per line) or as a quoted CSV with a fixed eight-column header. One method writes every
 * proxy and always overwrites the file. Five others keep only proxies whose Status or Type
 * contains a given substring, and can overwrite or append. Every enumeration holds a lock on
 * typeof(ListProxies), so code that changes the list must take the same lock to avoid clashing
 * with an export. AppendToFileName puts a suffix before a .txt or .csv extension, and
 * ExportAllProxiesSeparately uses it to write one fresh file per category.
 */
using System;
using System.Linq;
using System.IO;

namespace Proxy_Multiply
{
    static class Export
    {
        /// <summary>
        /// File.CreateText creates the file or truncates an existing one. With an empty list, a CSV
        /// file gets only its header and a TXT file stays empty.
        /// </summary>
        public static void ExportAllProxies(bool ExportAsTxt, string FileName)
        {
            using (TextWriter sw = File.CreateText(FileName))
            {
                // Only CSV output gets a header; TXT output holds bare addresses with no header
                // line.
                if (!ExportAsTxt)
                {
                    // Write headers into the CSV File
                    sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                }

                // The lock is held for the whole loop, including the file writes, so any code
                // locking the same type object waits until the export ends. Code that touches the
                // list without this lock is not held back.
                lock (typeof(ListProxies))
                {
                    foreach (var proxy in ListProxies.Proxies)
                    {
                        // A proxy with any null text field is skipped without notice, in both
                        // formats. The same check guards every exporter, so a partly filled entry
                        // never reaches any file.
                        if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                        {
                            if (ExportAsTxt)
                            {
                                sw.WriteLine(proxy.Address);
                            }
                            else
                            {
                                // Columns follow the header order: Address, Speed, Type, Country,
                                // Region, City, Status, LastChecked. Every value, including Speed
                                // and LastChecked, is written in its default string form inside
                                // double quotes.
                                sw.WriteLine("\"" + proxy.Address + "\"," +
                                    "\"" + proxy.Speed.ToString() + "\"," +
                                    "\"" + proxy.Type + "\"," +
                                    "\"" + proxy.Country + "\"," +
                                    "\"" + proxy.Region + "\"," +
                                    "\"" + proxy.City + "\"," +
                                    "\"" + proxy.Status + "\"," +
                                    "\"" + proxy.LastChecked + "\""
                                    );
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Selects proxies whose Status contains "anon" but not "elite". The ordinal match is
        /// case-sensitive, so a status like "anonymous" is kept, "elite anonymous" is left out, and
        /// only lowercase text matches either word.
        /// </summary>
        public static void ExportAnon(bool ExportAsTxt, string FileName, bool append = false)
        {
            // A new file is written when append is false, or when the target does not exist yet.
            // In that second case a CSV still gets its header, because this branch writes it
            // unconditionally.
            if (append == false || !File.Exists(FileName)) // Create a new File
            {
                using (TextWriter sw = File.CreateText(FileName))
                {
                    if (!ExportAsTxt)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Same shared lock as the other exporters; the Where filter is evaluated
                    // lazily inside it while foreach iterates.
                    lock (typeof(ListProxies))
                    {
                        // The status test runs in the Where clause, before the null checks on the
                        // next line.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("anon") && p.Status.Contains("elite") == false))
                        {
                            // Null-field entries are dropped after filtering, exactly as in
                            // ExportAllProxies.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Row layout must stay identical to the header and to the
                                    // other exporters so appended files stay consistent.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
            else // Append to File
            {
                // File.AppendText opens an existing file at its end, leaving earlier rows in
                // place.
                using (TextWriter sw = File.AppendText(FileName))
                {
                    // The header goes into an appended CSV only when the file is empty. A file
                    // that already has rows gets new rows but no repeated header, and its existing
                    // first line is not checked against this header. TXT output never gets a
                    // header.
                    if (!ExportAsTxt && new FileInfo(FileName).Length == 0)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Same shared lock as the create branch.
                    lock (typeof(ListProxies))
                    {
                        // Same anonymous-but-not-elite filter as the create branch, so appending
                        // and overwriting select identical proxies.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("anon") && p.Status.Contains("elite") == false))
                        {
                            // Entries with a null field are skipped here as well.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Appended rows use the same column order as the header
                                    // already in the file.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Selects proxies whose Status contains lowercase "elite". A status containing both "anon"
        /// and "elite" lands here and not in ExportAnon, so those two files never share a proxy.
        /// </summary>
        public static void ExportElite(bool ExportAsTxt, string FileName, bool append = false)
        {
            // Overwrite-or-create logic matches ExportAnon: append only takes effect when the file
            // already exists.
            if (append == false || !File.Exists(FileName)) // Create a new File
            {
                using (TextWriter sw = File.CreateText(FileName))
                {
                    if (!ExportAsTxt)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Shared lock around the filtered enumeration.
                    lock (typeof(ListProxies))
                    {
                        // Case-sensitive substring test on Status.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("elite")))
                        {
                            // Rows with a null field are omitted.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Same eight quoted columns as the header.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
            else // Append to File
            {
                // Append branch: existing content is kept and new rows follow it.
                using (TextWriter sw = File.AppendText(FileName))
                {
                    // The header is written only into an empty CSV, so repeated appends do not
                    // stack headers.
                    if (!ExportAsTxt && new FileInfo(FileName).Length == 0)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Shared lock, as in every exporter.
                    lock (typeof(ListProxies))
                    {
                        // Same elite filter as the create branch.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("elite")))
                        {
                            // Null-field entries are skipped.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Row format identical to the create branch.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Filters on Type instead of Status, keeping types that contain uppercase "SOCKS". Because
        /// this test is independent of the status-based ones, a SOCKS proxy can also appear in the
        /// anonymous, elite, transparent or Google file.
        /// </summary>
        public static void ExportSocks(bool ExportAsTxt, string FileName, bool append = false)
        {
            // Create or truncate unless appending to an existing file.
            if (append == false || !File.Exists(FileName)) // Create a new File
            {
                using (TextWriter sw = File.CreateText(FileName))
                {
                    if (!ExportAsTxt)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }

                    // Shared lock around reading the list.
                    lock (typeof(ListProxies))
                    {
                        // Case-sensitive: a type written as "socks" would not match.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Type.Contains("SOCKS")))
                        {
                            // Entries with a null field are skipped.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Eight quoted columns in header order.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
            else // Append to File
            {
                // Appends to the existing file without touching earlier content.
                using (TextWriter sw = File.AppendText(FileName))
                {
                    // Adds the CSV header only if the file is still empty.
                    if (!ExportAsTxt && new FileInfo(FileName).Length == 0)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }

                    // Shared lock, as in the create branch.
                    lock (typeof(ListProxies))
                    {
                        // Same Type filter as the create branch.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Type.Contains("SOCKS")))
                        {
                            // Null-field entries are omitted.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Same row layout as every other exporter.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Selects proxies whose Status contains lowercase "trans", so a status such as
        /// "transparent" is kept. Nothing here excludes the anon or elite statuses; only the status
        /// text decides.
        /// </summary>
        public static void ExportTransparent(bool ExportAsTxt, string FileName, bool append = false)
        {
            // Overwrite-or-create unless appending to a file that exists.
            if (append == false || !File.Exists(FileName)) // Create a new File
            {
                using (TextWriter sw = File.CreateText(FileName))
                {
                    if (!ExportAsTxt)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Shared lock around the enumeration.
                    lock (typeof(ListProxies))
                    {
                        // Case-sensitive substring match on Status.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("trans")))
                        {
                            // Entries with a null field are skipped.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Columns in header order.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
            else // Append to File
            {
                // Append branch keeps the rows already in the file.
                using (TextWriter sw = File.AppendText(FileName))
                {
                    // The header is written only when the existing file has zero length.
                    if (!ExportAsTxt && new FileInfo(FileName).Length == 0)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Shared lock again.
                    lock (typeof(ListProxies))
                    {
                        // Same "trans" filter as the create branch.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("trans")))
                        {
                            // Null-field entries are omitted.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Row format matches the create branch.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Selects proxies whose Status contains "Google" with a capital G. This test is separate
        /// from the anon, elite and trans tests, so a proxy may show up in this file and in one of
        /// those too.
        /// </summary>
        public static void ExportGoogle(bool ExportAsTxt, string FileName, bool append = false)
        {
            // New file unless appending to one that already exists.
            if (append == false || !File.Exists(FileName)) // Create a new File
            {
                using (TextWriter sw = File.CreateText(FileName))
                {
                    if (!ExportAsTxt)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Shared lock around the enumeration.
                    lock (typeof(ListProxies))
                    {
                        // Case-sensitive: lowercase "google" in a status would not match.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("Google")))
                        {
                            // Entries with a null field are skipped.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Same eight quoted columns.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
            else // Append to File
            {
                // Opens the existing file for appending.
                using (TextWriter sw = File.AppendText(FileName))
                {
                    // The header is written only into an empty CSV file.
                    if (!ExportAsTxt && new FileInfo(FileName).Length == 0)
                    {
                        // Write headers into the CSV File
                        sw.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Region\",\"City\",\"Status\",\"Last Checked\"");
                    }
                    // Shared lock as in the create branch.
                    lock (typeof(ListProxies))
                    {
                        // Same "Google" filter as the create branch.
                        foreach (var proxy in ListProxies.Proxies.Where(p => p.Status.Contains("Google")))
                        {
                            // Null-field entries are omitted.
                            if (proxy != null && proxy.Address != null && proxy.Type != null && proxy.City != null && proxy.Region != null && proxy.Country != null && proxy.Status != null && proxy.LastChecked != null)
                            {
                                if (ExportAsTxt)
                                {
                                    sw.WriteLine(proxy.Address);
                                }
                                else
                                {
                                    // Row layout identical to the create branch.
                                    sw.WriteLine("\"" + proxy.Address + "\"," +
                                        "\"" + proxy.Speed.ToString() + "\"," +
                                        "\"" + proxy.Type + "\"," +
                                        "\"" + proxy.Country + "\"," +
                                        "\"" + proxy.Region + "\"," +
                                        "\"" + proxy.City + "\"," +
                                        "\"" + proxy.Status + "\"," +
                                        "\"" + proxy.LastChecked + "\""
                                        );
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Inserts a space and the suffix before a .txt or .csv extension, and otherwise adds them
        /// to the end. For example, ("proxies.csv", "Elite") gives "proxies Elite.csv", while
        /// ("proxies.dat", "Elite") gives "proxies.dat Elite".
        /// </summary>
        public static string AppendToFileName(string FileName, string Append)
        {
            // The extension check ignores case, so "LIST.TXT" is treated as a text file and keeps
            // its uppercase extension.
            if (!FileName.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) && !FileName.EndsWith(".csv", StringComparison.OrdinalIgnoreCase))
            {
                return FileName + " " + Append;
            }

            // Reaching this line means the name ends in ".txt" or ".csv", so a '.' exists and the
            // index is valid.
            int fileExtensionIndex = FileName.LastIndexOf('.'); // Position of the '.' before the File extension
            string nameWithoutExtension = FileName.Substring(0, fileExtensionIndex); // Strip off the File extension
            // The extension keeps its leading dot, so the rebuilt name needs no extra separator.
            string fileExtension = FileName.Substring(fileExtensionIndex);  // Keep the '.' character
            return nameWithoutExtension + " " + Append + fileExtension; // Append Text and add back on the File Extension
        }

        /// <summary>
        /// Writes five category files from one base name, all in the same format and all
        /// overwritten because append stays false. For example, "out.txt" yields "out
        /// Anonymous.txt", "out Elite.txt", "out Google.txt", "out SOCKS.txt" and "out
        /// Transparent.txt". Each call takes the lock separately, so the list can change between
        /// files.
        /// </summary>
        public static void ExportAllProxiesSeparately(bool ExportAsTxt, String FileName)
        {
            // Category order only sets the order files are written; the filters are independent,
            // so one proxy can land in several files.
            ExportAnon(ExportAsTxt, AppendToFileName(FileName, "Anonymous"));
            ExportElite(ExportAsTxt, AppendToFileName(FileName, "Elite"));
            ExportGoogle(ExportAsTxt, AppendToFileName(FileName, "Google"));
            ExportSocks(ExportAsTxt, AppendToFileName(FileName, "SOCKS"));
            ExportTransparent(ExportAsTxt, AppendToFileName(FileName, "Transparent"));
        }
    }
}
