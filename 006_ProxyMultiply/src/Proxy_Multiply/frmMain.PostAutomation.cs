using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Management;
using System.Media;
using System.Net;
using System.Net.Mail;
using System.Runtime.CompilerServices;
using System.Text;
using System.Timers;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Net.NetworkInformation;
using Proxy_Multiply.Properties;


namespace Proxy_Multiply
{
    public partial class frmMain : Form
    {
        #region "Background Workers"

        void bgPostAutomation_DoWork(object sender, DoWorkEventArgs e)
        {
            // if they want to, the end product can be written to a file
            bool bWroteToFile = false;

            // mark whether or not we just created a temp file
            bool bCreatedNewTempFile = false;

            // Shuffling happens before any output is written, so the file, the e-mail attachment
            // and the FTP upload all list the proxies in the same order.
            if (Settings.Default.AutomationRandomizeProxyListOrder == true)
            {
                // shuffle/randomize the proxy list order
                ListProxies.Shuffle(ListProxies.Proxies);
            }

            if (Settings.Default.AutomationWriteToFile == true)
            {
                try
                {
                    // create a list of existing proxies in the file
                    List<Proxy> existingProxies = new List<Proxy>();

                    // dont do this if Overwrite is selected, obviously
                    if (Settings.Default.AutomationFileOverwrite == false && File.Exists(Settings.Default.AutomationFile) == true)
                    {
                        // read all existing proxies in the file
                        using (var r = new StreamReader(Settings.Default.AutomationFile))
                        {
                            string sRead = null;
                            while ((sRead = r.ReadLine()) != null)
                            {
                                // Every line becomes one entry, including the CSV header and blank
                                // lines; a CSV line gives its first column. A list proxy is skipped
                                // when its address is one of these entries.
                                existingProxies.Add(new Proxy(ProxyOfLine(sRead)));
                            }
                        }
                    }

                    // write it
                    using (var w = new StreamWriter(Settings.Default.AutomationFile, !Settings.Default.AutomationFileOverwrite))
                    {
                        using (TextWriter writer = w)
                        {
                            // write column headers, but only if the export type isn't TXT
                            if (Settings.Default.OutputToTxtFile == false && w.BaseStream.Length == 0)
                            {
                                // Only a new or emptied file gets them; an appended one has them.
                                writer.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Status\",\"Last Checked\"");  
                            }

                            // write each proxy not already in the file (if overwrite option is false)
                            lock (typeof(ListProxies)) // sync locking
                            {
                                foreach (Proxy proxy in ListProxies.Proxies)
                                {
                                    // The same filter is used for all three writers. A proxy needs
                                    // non-null Address, Country and LastChecked, and non-blank
                                    // Type and Status, to be exported.
                                    if (proxy != null &&
                                            proxy.Address != null &&
                                            proxy.Type != null &&
                                            !string.IsNullOrWhiteSpace(proxy.Type) &&
                                            !string.IsNullOrWhiteSpace(proxy.Status) &&
                                            proxy.Country != null &&
                                            proxy.Status != null &&
                                            proxy.LastChecked != null
                                       )
                                    {
                                        // if it's not already written to the file, write it
                                        if (existingProxies.Any(p => p.Address == proxy.Address) == false)
                                        {
                                            // make sense for export type if it's TXT or CSV
                                            if (Settings.Default.OutputToTxtFile == true)
                                            {
                                                writer.WriteLine(proxy.Address);
                                            }
                                            else
                                            {
                                                // Fields are wrapped in quotes but any quotes inside
                                                // a value are written as they are. Speed is meant to
                                                // be in milliseconds, matching the header.
                                                writer.WriteLine("\"" + proxy.Address + "\",\"" + proxy.Speed + "\",\"" + proxy.Type + "\",\"" + proxy.Country + "\",\"" + proxy.Status + "\",\"" + proxy.LastChecked + "\"");
                                            }
                                        }
                                    }
                                }
                            }

                            // This is only reached if the whole loop finished without throwing.
                            // Later steps depend on it to reuse this file.
                            bWroteToFile = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception while reading or writing the automation file leaves
                    // bWroteToFile false. Later steps then fall back to the temp file.
                    AddStatusText("Automation: I/O error; details:" + "\r\n" + "\r\n" + ex.ToString());
                }
            }

            // email it
            if (Settings.Default.AutomationEmailEnabled == true)
            {
                string sProxiesPath = null;

                // The e-mail attaches the automation file as written, so it may be CSV and may
                // hold entries from earlier runs when overwrite is off. Otherwise it gets a fresh
                // plain-text list.
                if (bWroteToFile == true)
                {
                    // we wrote to a file already, so we'll use that for the email
                    sProxiesPath = Settings.Default.AutomationFile;
                }
                else
                {
                    // This is set before the temp file is written. If the write throws, the
                    // handler returns, so FTP never sees a half-written file through this flag.
                    bCreatedNewTempFile = true;

                    // we didn't write to a file earlier, so let's write it now for the email
                    sProxiesPath = Path.Combine(Application.StartupPath + "\\", "Proxies.txt");

                    try
                    {
                        using (var w = new StreamWriter(sProxiesPath, false))
                        {
                            using (TextWriter writer = w)
                            {
                                lock (typeof(ListProxies)) // sync locking
                                {
                                    // write each proxy - we dont need file headers
                                    foreach (Proxy proxy in ListProxies.Proxies)
                                    {
                                        if (proxy != null &&
                                                proxy.Address != null &&
                                                proxy.Type != null &&
                                                !string.IsNullOrWhiteSpace(proxy.Type) &&
                                                !string.IsNullOrWhiteSpace(proxy.Status) &&
                                                proxy.Country != null &&
                                                proxy.Status != null &&
                                                proxy.LastChecked != null
                                           )
                                        {
                                            // The e-mail fallback always writes bare addresses
                                            // with no header, whatever the TXT/CSV setting.
                                            writer.WriteLine(proxy.Address);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        AddStatusText("Automation: I/O error; details:" + "\r\n" + "\r\n" + ex.ToString());
                        // Returning here ends the whole handler, so the FTP and execute-file steps
                        // do not run after this failure.
                        return; // can't send email
                    }
                }

                // send the email!
                try
                {
                    using (MailMessage m = new MailMessage())
                    {
                        using (SmtpClient sc = new SmtpClient("mail.sender.example", 25))
                        {
                            sc.Credentials = new NetworkCredential("no-reply+sender.example", "YOUR_SMTP_PASSWORD");

                            m.From = new MailAddress("no-reply@sender.example");
                            m.To.Add(Settings.Default.AutomationEmail);
                            // The format gives a 12-hour time with an AM/PM designator from the
                            // current culture, followed by the full month name.
                            m.Subject = "Proxy List - Generated " + DateTime.Now.ToString("h:mm:ss tt MMMM dd, yyyy");

                            // set the message
                            StringBuilder sb = new StringBuilder();
                            sb.AppendFormat("Your proxies are attached as a text file.<br /><br />");
                            sb.AppendFormat("This e-mail was automatically generated by <a href=\"http://proxy.sender.example\">Proxy Multiply</a>.");
                            // The body contains a link and a line break, so it must be sent as
                            // HTML.
                            m.IsBodyHtml = true;
                            m.Body = sb.ToString();

                            // The attachment keeps the file open until it is disposed, once the
                            // message is sent (disposing the message alone leaves it open on Mono).
                            using (Attachment attachment = new Attachment(sProxiesPath))
                            {
                                m.Attachments.Add(attachment);

                                // send it to the smtp server
                                sc.Send(m);
                            }
                        }
                    }

                    AddStatusText("Automation: E-mail sent to " + Settings.Default.AutomationEmail + " successfully!");
                }
                catch (Exception ex)
                {
                    AddStatusText("There was an error sending your proxy list e-mail:" + "\r\n" + "\r\n" + ex.ToString());
                }
            }

            // ftp upload
            if (Settings.Default.FtpEnabled == true)
            {
                try
                {
                    string sProxiesPath = null;

                    // Order matters: the user's automation file wins, then the temp file left by
                    // the e-mail step. A new file is written only if neither exists.
                    if (bWroteToFile == true)
                    {
                        // we wrote to a file already, so we'll use that for the FTP upload
                        sProxiesPath = Settings.Default.AutomationFile;
                    }
                    else if (bCreatedNewTempFile == true)
                    {
                        // we've already created the temp file earlier during the email feature, so lets reuse it! :D
                        sProxiesPath = Path.Combine(Application.StartupPath + "\\", "Proxies.txt");
                    }
                    else
                    {
                        // we didn't write to a file earlier, and we didn't create a file yet for emailing - let's write it now for FTP upload
                        sProxiesPath = Path.Combine(Application.StartupPath + "\\", "Proxies.txt");

                        try
                        {
                            using (var w = new StreamWriter(sProxiesPath, false))
                            {
                                using (TextWriter writer = w)
                                {
                                    // write column headers, but only if the export type isn't TXT
                                    if (Settings.Default.OutputToTxtFile == false)
                                    {
                                        // In the FTP fallback the TXT/CSV setting is honoured,
                                        // unlike the e-mail fallback.
                                        writer.WriteLine("\"Proxy\",\"Speed (milliseconds)\",\"Type\",\"Country\",\"Status\",\"Last Checked\"");
                                    }

                                    // write each proxy
                                    lock (typeof(ListProxies)) // sync locking
                                    {
                                        foreach (Proxy proxy in ListProxies.Proxies)
                                        {
                                            if (proxy != null &&
                                                    proxy.Address != null &&
                                                    proxy.Type != null &&
                                                    !string.IsNullOrWhiteSpace(proxy.Type) &&
                                                    !string.IsNullOrWhiteSpace(proxy.Status) &&
                                                    proxy.Country != null &&
                                                    proxy.Status != null &&
                                                    proxy.LastChecked != null
                                               )
                                            {
                                                // make sense for export type if it's TXT or CSV
                                                if (Settings.Default.OutputToTxtFile == true)
                                                {
                                                    writer.WriteLine(proxy.Address);
                                                }
                                                else
                                                {
                                                    writer.WriteLine("\"" + proxy.Address + "\",\"" + proxy.Speed + "\",\"" + proxy.Type + "\",\"" + proxy.Country + "\",\"" + proxy.Status + "\",\"" + proxy.LastChecked + "\"");
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            AddStatusText("Automation: I/O error; details:" + "\r\n" + "\r\n" + ex.ToString());
                            return; // can't do FTP upload
                        }
                    }

                    // get the object used to communicate with the server.
                    FtpWebRequest request = (FtpWebRequest)WebRequest.Create(Settings.Default.FtpServer + ":" + Settings.Default.FtpPort + Settings.Default.FtpDirectory + Path.GetFileName(sProxiesPath));
                    request.Method = WebRequestMethods.Ftp.UploadFile;

                    request.Credentials = new NetworkCredential(Settings.Default.FtpUsername, Settings.Default.FtpPassword);

                    // Copy the contents of the file to the request stream.
                    byte[] b = File.ReadAllBytes(sProxiesPath);

                    // The file is read fully into memory and sent in a single write.
                    using (Stream requestStream = request.GetRequestStream())
                        requestStream.Write(b, 0, b.Length);
                    // The server's answer is fetched, so a failed upload throws and is logged.
                    request.GetResponse().Close();

                    AddStatusText("Proxy list uploaded to FTP successfully!");
                }
                catch (Exception ex)
                {
                    AddStatusText("There was an error connecting to the FTP server:" + "\r\n" + "\r\n" + ex.ToString());
                }
            }

            // execute file
            if (Settings.Default.AutomationExecuteFile == true)
            {
                // The helper returns the literal "success" on success. Any other string is treated
                // as an error message and logged.
                string sResult = ExecuteFileFromAutomationSettings();
                // The comparison is ordinal and case-sensitive, so "Success" would count as an
                // error.
                if (sResult.Equals("success", StringComparison.Ordinal) == true)
                {
                    AddStatusText("File executed post-automation successfully.");
                }
                else
                {
                    AddStatusText("Error executing file post-automation:" + "\r\n" + sResult);
                }
            }
        }

        #endregion
    }
}
